Imports System.Web.Services

Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region " Web Services  "

    ''' <summary>
    ''' Posts one online sales invoice into two Access databases. It splits a tilde-delimited
    ''' payload into header and line tables and copies the raw payload to a per-customer store file.
    ''' Then, inside one DAO transaction, it claims the next invoice and batch numbers, builds a
    ''' Pbstrans header, writes a StkTrans row per line, and rolls each line into product, area,
    ''' monthly and customer totals. Lines that point back at an earlier customer order also settle
    ''' that order and any back order in PBO.Mdb. The header record stays pending until every line
    ''' is done and is saved last.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateCustomerInvoiceDX(ByVal ds As String, ByVal DBLocation As String) As String
        ' InvoiceNumber is later filled with the BillTo code, not with an invoice number; the
        ' number itself is kept in InvoiceNo.
        Dim Response, InvoiceNumber, CustCode, RefString As String
        Dim ReceiptBatch As Long
        Dim TaxRate As Single
        Dim VelvatixDate, DueDate As Date
        ' Both databases are opened through this engine, and its BeginTrans, CommitTrans and
        ' Rollback calls cover the writes made to both.
        Dim DAOdbs As New DAO.DBEngineClass
        ' TransStart becomes -1 once the transaction is open, and the Catch rolls back only in
        ' that state. A failure before that point (a bad path, the store write, opening a
        ' database) returns an error with nothing to undo.
        Dim TransStart As Integer

        Dim dbsx, dbss As DAO.Database
        Dim InfoCo, CustomerDet, Prod, VelvatixTrans As DAO.Recordset
        Dim CustGrph, StkTrans, ProdGrph, CsgnGrph, Coinv As DAO.Recordset
        Dim PageHdr, ProdCsgn As DAO.Recordset
        Dim SaleYear, SaleMonth As Integer
        Dim Area As String
        Dim Profit, PftCent As Double
        Dim Qty, PftAmt, PftVal As Double
        Dim BackOrdered, RoundErr As Single
        Dim l As Integer
        Dim InvoiceNo As Long
        Dim Transval, GSTAmt As Double
        Dim TrStatus As String
        Dim CsgnQty As String
        Dim Items As Integer
        Dim PSSlip As Long
        Dim ProductID As String
        Dim BOSystem As Boolean
        Dim INVStkTr As DAO.Recordset
        Dim Tot, TotFreight, TaxA, TaxB, TaxC, TaxD, TaxE, TaxF, TaxG, TaxH As Double
        Dim GSTIncPrice As Short
        Dim TDueDate As Date
        Dim Freight As Double
        Dim Tax As Single
        Dim TaxClass As String

        TransStart = 0
        ' With an empty payload a built-in sample invoice is used instead. In that sample, "~~"
        ' separates the header section from the lines section and "~_" separates fields. Each
        ' section lists its column names, then "~|", then the values.
        If ds = "" Then
            ds = "UID~_CustCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_" + _
                "Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_" + _
                "Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_" + _
                "PayDays~_PayDate~_DeptCode~_GLCode~|0~_" + _
                "PEACH1~_PEACH1~_PEACHTEST~_ ~_ ~_   ~_" + _
                "PEACHTEST~_ ~_ ~_   ~_~_~_10/Oct/2008~_~_~_" + _
                "~_~_~_~_~_2.00~_0~_0.20~_2.20~_VIC~_F~_" + _
                "TST_INT~_0~_9~_0~_0~_~_~_~_0.0~_0.00~_0.0~_" + _
                "0.00~_0~_31/Oct/2008~_~_4.2000~~" + _
                "RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_" + _
                "TEST~_   ~_   ~_0~_1~_1~_2.00  ~_  ~_2.00  ~_2.00  ~_ "
        End If

        Try
            'Do this to encode ansi asci codes into string for header and lines sections 
            'Which allows carriage return or chr(13) sort of data to be passed into the code.

            Dim HdrDelim, LnDelim As String
            Dim Lns() As String
            ' Response keeps the payload exactly as received, before "^" is turned into "&" and
            ' the tilde pairs are replaced; that untouched copy is what StoreOrder receives.
            Response = ds
            ds = ds.Replace("^", "&")

            ' The three marker characters replace the tilde pairs so that Split and
            ' fnCreateDataTable each break on a single character.
            HdrDelim = Chr(149)
            LnDelim = Chr(151)
            Dim EndDelim As String
            EndDelim = Chr(155)

            ' The replacements run in this order, so "~~" is claimed first: a run such as "~~_"
            ' becomes a header break followed by a literal "_".
            ds = ds.Replace("~~", HdrDelim)
            ds = ds.Replace("~_", LnDelim)
            ds = ds.Replace("~|", EndDelim)

            ' Only the first two parts are used. A payload with no "~~" yields one part, so
            ' reading Lns(1) throws and the Catch returns "!" with the message. Any text after a
            ' second "~~" is ignored.
            Lns = ds.Split(HdrDelim)

            Dim DsHeader, DsLines As String
            DsHeader = Lns(0)
            DsLines = Lns(1)


            Dim DtHeader As New DataTable
            Dim DtLines As New DataTable
            ' Columns are read by name below (CustCode, DueDate, Part, Supp and so on), so each
            ' section must carry every column this method reads; a missing column throws when
            ' first accessed. Only row 0 of the header table is ever used.
            DtLines = fnCreateDataTable(DsLines)
            DtHeader = fnCreateDataTable(DsHeader)

            'make dbst location the database location
            If Left(DBLocation, 2) = "./" Then
                ' A location starting with "./" is made relative to the application base
                ' directory, e.g. "./data" becomes the base directory plus "data" with
                ' backslashes. After this step the path contains backslashes, so the dotted rule
                ' below no longer applies.
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, (Len(DBLocation) - 2))
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is treated as dotted: "shop.sub" becomes "shop\sub",
            ' and a plain "shop" with no dot becomes "\shop". A value that already holds a
            ' backslash is used as given.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If (InStr(DBLocation, ".") = 0) Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            'Add this to print invoice from store file 
            Dim StoreDir As String = System.IO.Path.GetFullPath(DBLocation & "\Store\")
            ' StoreDir is resolved to an absolute path first, and the store file's resolved path
            ' must begin with it. A CustCode containing "..\" or a rooted path that lands outside
            ' the Store folder is refused before anything is written. Every order from one
            ' customer uses the same file name, the customer code plus ".XIE".
            Dim StoreFile As String = DBLocation & "\Store\" & DtHeader.Rows(0)("CustCode") & ".XIE"
            If Not System.IO.Path.GetFullPath(StoreFile).StartsWith(StoreDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception("Error - Invalid Customer Code - " & DtHeader.Rows(0)("CustCode"))
            End If
            ' Whatever StoreOrder does happens before and outside the DAO transaction, so it is
            ' not undone when posting later fails and is rolled back.
            StoreOrder(Response, StoreFile)

            ' VELVATIX.Mdb supplies every recordset except INVStkTr. PBO.Mdb supplies INVStkTr,
            ' the StkTrans rows that lines with a UID refer back to, and it is the target of the
            ' clean-up queries at the end. Both databases are opened with the same password.
            dbss = DAOdbs.OpenDatabase(DBLocation + "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            dbsx = DAOdbs.OpenDatabase(DBLocation + "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

            InfoCo = dbss.OpenRecordset("VELVATIXInfo")
            PageHdr = dbss.OpenRecordset("Info")
            CustomerDet = dbss.OpenRecordset("customer")
            Prod = dbss.OpenRecordset("Product")
            VelvatixTrans = dbss.OpenRecordset("Pbstrans")
            StkTrans = dbss.OpenRecordset("StkTrans")
            INVStkTr = dbsx.OpenRecordset("StkTrans")
            CustGrph = dbss.OpenRecordset("CustGrph")
            ProdGrph = dbss.OpenRecordset("ProdGrph")
            CsgnGrph = dbss.OpenRecordset("CsgnGrph")
            Coinv = dbss.OpenRecordset("COInv")
            ProdCsgn = dbss.OpenRecordset("ProdCsgn")

            ' Seek works only on table-type recordsets with an Index set, and each index must
            ' match the key order of the later Seek calls. ProdGrph is sought by Part, Year and
            ' Month, ProdCsgn by Part and Area, and Coinv by customer, slip and part.
            CustomerDet.Index = "CustCode"
            Prod.Index = "Part"
            VelvatixTrans.Index = "ID"
            StkTrans.Index = "UID"
            CustGrph.Index = "CustCode"
            ProdGrph.Index = "Part"
            CsgnGrph.Index = "Part"
            INVStkTr.Index = "UID"
            Coinv.Index = "COPart"
            ProdCsgn.Index = "Part"

            ' From here to CommitTrans everything is one unit. Rollback undoes all of it together:
            ' the counter increments, the new header and lines, the product, area, customer and
            ' graph totals, and the PBO order changes.
            DAOdbs.BeginTrans()
            TransStart = -1

            ' Only the first record of VELVATIXInfo and of Info is used. TaxRate is a percentage,
            ' e.g. 10 for ten percent, and Val with & "" turns a Null field into 0 instead of
            ' raising an error.
            InfoCo.MoveFirst()
            TaxRate = Val(InfoCo.Fields("TaxRateG").Value & "")
            GSTIncPrice = InfoCo.Fields("GSTIncPrice").Value
            PageHdr.MoveFirst()
            VelvatixDate = PageHdr.Fields("VelvatixDate").Value
            ' Both dates are converted from header text here. An empty or unparsable DueDate or
            ' PayDate throws, and the Catch then rolls back and returns "!" with the message.
            DueDate = DtHeader.Rows(0)("DueDate")
            TDueDate = DtHeader.Rows(0)("PayDate")

            ' The next invoice and batch numbers come from incrementing the counters on the Info
            ' row. A stored "1045" gives 1046, written back as "1046" because Trim strips the
            ' leading space Str adds; a blank counter gives 1. This happens inside the
            ' transaction, so a rollback restores the old counter and the number is reused.
            If EditRec(PageHdr) = False Then
                Throw New Exception("Error-Edit " + PageHdr.Name)
            End If
            InvoiceNo = Val(PageHdr.Fields("InvoiceNo").Value & "") + 1
            PageHdr.Fields("InvoiceNo").Value = Trim(Str(InvoiceNo))

            ReceiptBatch = Val(PageHdr.Fields("RecBatchNo").Value & "") + 1
            PageHdr.Fields("RecBatchNo").Value = Trim(Str(ReceiptBatch))

            If UpdateRec(PageHdr) = False Then
                Throw New Exception("Error-Update  " + PageHdr.Name)
            End If
            'If doing only partials slip should be incremented by the app , ie for web shop maybe use Get slipnumber
            CustCode = DtHeader.Rows(0)("CustCode")
            ' The packing slip is taken as sent, not generated. Val turns a blank or non-numeric
            ' slip into 0, and a slip of 0 keeps PackSlip off the lines and disables the
            ' order-settling branch below.
            PSSlip = Val(DtHeader.Rows(0)("PackSlip"))
            TrStatus = DtHeader.Rows(0)("Status")

            Area = DtHeader.Rows(0)("Area")

            ' The header row is opened with AddNew here but saved only after the line loop, so
            ' totals gathered from the lines can be set on it. Its pending fields, such as
            ' subtotal and profit, are also read back before the save.
            If AddNewRec(VelvatixTrans) = False Then
                Throw New Exception("Error-AddNew " + VelvatixTrans.Name & "-" & errorMessage)
            End If
            ' CustomerDet stays positioned on this customer through the whole loop: the customer's
            ' BkOrd flag, the default delivery address and the later statistics all depend on it.
            ' A missing customer rolls back the counter increments and drops the pending header.
            ' It then returns an "Error - ..." text that does not start with "!".
            CustomerDet.Seek("=", CustCode)
            If CustomerDet.NoMatch Then
                DAOdbs.Rollback()
                UpdateCustomerInvoiceDX = "Error - No Matching Customer - " & CustCode

                Exit Function
            End If
            VelvatixTrans.Fields("CustCode").Value = CustCode
            ' Trimming and comparing with " " keeps any non-blank BillTo; a blank one makes the
            ' invoice bill the ordering customer. That BillTo code later decides which account
            ' receives the unpaid amount.
            If Trim(DtHeader.Rows(0)("BillTo")) > " " Then
                VelvatixTrans.Fields("Billto").Value = DtHeader.Rows(0)("BillTo")
            Else
                VelvatixTrans.Fields("Billto").Value = DtHeader.Rows(0)("CustCode")
            End If
            ' Header name and address lines overwrite the new record only when sent non-empty;
            ' otherwise those fields stay as AddNew left them.
            If DtHeader.Rows(0)("Name") > "" Then
                VelvatixTrans.Fields("Name").Value = DtHeader.Rows(0)("Name")
            End If
            If DtHeader.Rows(0)("Address1") > "" Then
                VelvatixTrans.Fields("Address1").Value = DtHeader.Rows(0)("Address1")
            End If
            If DtHeader.Rows(0)("Address2") > "" Then
                VelvatixTrans.Fields("Address2").Value = DtHeader.Rows(0)("Address2")
            End If
            If DtHeader.Rows(0)("Address3") > "" Then
                VelvatixTrans.Fields("Address3").Value = DtHeader.Rows(0)("Address3")
            End If

            ' A sent delivery name wins; otherwise the customer's name is used. The & " " inside
            ' Trim lets a Null name concatenate without error, and Trim removes the space again,
            ' so a blank customer name leaves DelNme unset.
            If DtHeader.Rows(0)("DelName") > "" Then
                VelvatixTrans.Fields("DelNme").Value = DtHeader.Rows(0)("DelName")
            ElseIf Trim(CustomerDet.Fields("Name").Value & " ") > "" Then
                VelvatixTrans.Fields("DelNme").Value = Trim(CustomerDet.Fields("Name").Value & "")
            End If

            ' The whole delivery address follows DelAd1. When DelAd1 is sent, DelAd2 and DelAd3
            ' come only from the header, even if blank. Otherwise the customer's three address
            ' lines are copied, with the postcode appended to the third, e.g. "Hilltown" and
            ' "3000" give "Hilltown 3000".
            If DtHeader.Rows(0)("DelAd1") > "" Then
                If DtHeader.Rows(0)("DelAd1") > "" Then
                    VelvatixTrans.Fields("DelAd1").Value = DtHeader.Rows(0)("DelAd1")
                End If
                If DtHeader.Rows(0)("DelAd2") > "" Then
                    VelvatixTrans.Fields("DelAd2").Value = DtHeader.Rows(0)("DelAd2")
                End If
                If DtHeader.Rows(0)("DelAd3") > "" Then
                    VelvatixTrans.Fields("DelAd3").Value = DtHeader.Rows(0)("DelAd3")
                End If
            Else
                If Trim(CustomerDet.Fields("Address1").Value & "") > "" Then
                    VelvatixTrans.Fields("DelAd1").Value = Trim(CustomerDet.Fields("Address1").Value & "")
                End If
                If Trim(CustomerDet.Fields("Address2").Value & "") > "" Then
                    VelvatixTrans.Fields("DelAd2").Value = Trim(CustomerDet.Fields("Address2").Value & "")
                End If

                If Trim(CustomerDet.Fields("Address3").Value & "") > "" Then
                    VelvatixTrans.Fields("DelAd3").Value = Trim(CustomerDet.Fields("Address3").Value & "") & " " & Trim(CustomerDet.Fields("PCode").Value & " ")
                End If
            End If
            If DtHeader.Rows(0)("OrderNo") > "" Then
                ' Text is cut with Left to the target field's Size, so an over-long value is
                ' truncated rather than failing the write; the same pattern recurs for most text
                ' fields below.
                VelvatixTrans.Fields("OrderNo").Value = Left(DtHeader.Rows(0)("OrderNo"), VelvatixTrans.Fields("OrderNo").Size)
            End If

            VelvatixTrans.Fields("PackSlip").Value = Trim(Str(PSSlip))

            If Trim(CustomerDet.Fields("ABN").Value & "") > "" Then
                VelvatixTrans.Fields("ABN").Value = Left(Trim(CustomerDet.Fields("ABN").Value), CustomerDet.Fields("ABN").Size)
            End If

            ' The header ID is "IE" plus the invoice number, e.g. "IE1046". Every line written
            ' below gets the same ID, InvNo and TrnType, which ties the lines to this header.
            VelvatixTrans.Fields("ID").Value = "IE" & Trim(Str(InvoiceNo))
            VelvatixTrans.Fields("InvNo").Value = Trim(Str(InvoiceNo))
            ' MktCode is compared as text, so only codes sorting after "0" fill EnterBy; a blank
            ' code or a lone "0" leaves it unset.
            If Trim(CustomerDet.Fields("MktCode").Value & "") > "0" Then
                VelvatixTrans.Fields("EnterBy").Value = Left(Trim(CustomerDet.Fields("MktCode").Value), VelvatixTrans.Fields("EnterBy").Size)
            End If
            If Trim(DtHeader.Rows(0)("SalesMan")) > "" Then
                VelvatixTrans.Fields("SalesMan").Value = Left(DtHeader.Rows(0)("SalesMan"), VelvatixTrans.Fields("SalesMan").Size)
            End If
            VelvatixTrans.Fields("TrnType").Value = "IE"
            If IsDate(DtHeader.Rows(0)("DueDate")) Then
                VelvatixTrans.Fields("DueDate").Value = DueDate
            End If
            ' Date records the day of posting, EntryDate the date stored on the Info row, and
            ' DueDate and ShipDate the header's due date, so these can all differ.
            VelvatixTrans.Fields("Date").Value = Format(Now.Date, "dd/MMM/yyyy")
            If IsDate(DtHeader.Rows(0)("DueDate")) Then
                VelvatixTrans.Fields("ShipDate").Value = DueDate
            End If
            VelvatixTrans.Fields("Source").Value = "ONLINE"
            VelvatixTrans.Fields("BatchNo").Value = Trim(Str(ReceiptBatch))
            VelvatixTrans.Fields("VelvatixTime").Value = Now
            VelvatixTrans.Fields("EntryDate").Value = VelvatixDate
            ' UserID and Status are cut to fixed lengths of 10 and 1 rather than to the field
            ' size. Status keeps only its first letter, the same letter every line receives.
            VelvatixTrans.Fields("UserID").Value = Left(DtHeader.Rows(0)("UserID"), 10)
            VelvatixTrans.Fields("Status").Value = Left(DtHeader.Rows(0)("Status"), 1)
            If DtHeader.Rows(0)("Reference") > "" Then
                VelvatixTrans.Fields("Reference").Value = Left(DtHeader.Rows(0)("Reference"), VelvatixTrans.Fields("Reference").Size)
            End If

            If DtHeader.Rows(0)("Area") > "" Then
                VelvatixTrans.Fields("Area").Value = DtHeader.Rows(0)("Area")
            End If
            If DtHeader.Rows(0)("Courier") > "" Then
                VelvatixTrans.Fields("Courier").Value = Left(DtHeader.Rows(0)("Courier"), VelvatixTrans.Fields("Courier").Size)
            End If
            If DtHeader.Rows(0)("ConNote") > "" Then
                VelvatixTrans.Fields("ConNote").Value = Left(DtHeader.Rows(0)("ConNote"), VelvatixTrans.Fields("ConNote").Size)
            End If
            If DtHeader.Rows(0)("Cartons") > "" Then
                VelvatixTrans.Fields("Cartons").Value = Left(DtHeader.Rows(0)("Cartons"), VelvatixTrans.Fields("Cartons").Size)
            End If
            If DtHeader.Rows(0)("Weight") > "" Then
                VelvatixTrans.Fields("Weight").Value = Left(DtHeader.Rows(0)("Weight"), VelvatixTrans.Fields("Weight").Size)
            End If
            If DtHeader.Rows(0)("Message") > "" Then
                VelvatixTrans.Fields("Message").Value = Left(DtHeader.Rows(0)("Message"), VelvatixTrans.Fields("Message").Size)
            End If

            ' Freight is stored on the header as sent and never enters the line totals.
            Freight = Val(DtHeader.Rows(0)("Freight"))

            ' The accumulators start at zero for this call. TaxA to TaxH sum ex-tax line values
            ' per tax code, Tot and Transval both sum all line values, Profit sums line profits,
            ' and Items counts lines not marked "X".
            TotFreight = 0
            Tot = 0
            TaxA = 0
            TaxB = 0
            TaxC = 0
            TaxD = 0
            TaxE = 0
            TaxF = 0
            TaxG = 0
            TaxH = 0
            Transval = 0
            GSTAmt = 0
            Profit = 0
            Items = 0

            ' CsgnQty holds the warehouse code from Info and is blanked when CsgnYN is off. A
            ' non-blank value switches on the per-area ProdCsgn and CsgnGrph updates below, all
            ' keyed by the header's Area.
            CsgnQty = Trim(PageHdr.Fields("CsgnWH").Value & "")
            If PageHdr.Fields("CsgnYN").Value = False Then
                CsgnQty = ""
            End If

            For l = 0 To DtLines.Rows.Count - 1
                ' Lines are processed in table order. A line whose trimmed Status is "X" is
                ' skipped entirely: nothing is written for it and it does not count toward Items.
                If Trim(DtLines.Rows(l)("Status")) <> "X" Then
                    ProductID = Trim(DtLines.Rows(l)("Part"))
                    Items = Items + 1

                    ' A new StkTrans row is started for each line and saved near the end of the
                    ' iteration, once tax, cost and stock fields are known. lne numbers lines from
                    ' 1 by table position, so skipped "X" lines still take up a number.
                    If AddNewRec(StkTrans) = False Then
                        Throw New Exception("Error-AddNew " + StkTrans.Name & "-" & errorMessage)
                    End If

                    If DtHeader.Rows(0)("OrderNo") > "" Then
                        StkTrans.Fields("OrderNo").Value = DtHeader.Rows(0)("OrderNo")
                    End If
                    StkTrans.Fields("Reference").Value = CustCode
                    StkTrans.Fields("Source").Value = "ONLINE"
                    StkTrans.Fields("Status").Value = Left(TrStatus, 1)
                    StkTrans.Fields("lne").Value = l + 1
                    StkTrans.Fields("Part").Value = ProductID

                    StkTrans.Fields("Ord").Value = Val(DtLines.Rows(l)("Ord"))
                    StkTrans.Fields("Supp").Value = Val(DtLines.Rows(l)("Supp"))
                    ' BkOrd starts at 0. It is set to Ord minus Supp only when the Info row has
                    ' BOSystem on and the customer accepts back orders, e.g. Ord 5 and Supp 3 give
                    ' 2; a Supp above Ord gives a negative value here.
                    StkTrans.Fields("BkOrd").Value = 0
                    If PageHdr.Fields("BOSystem").Value = True And CustomerDet.Fields("BkOrd").Value = True Then

                        StkTrans.Fields("BkOrd").Value = Val(DtLines.Rows(l)("Ord")) - Val(DtLines.Rows(l)("Supp"))
                    End If

                    ' Description and RefPart are compared with "0" as text, so blank values and a
                    ' lone "0" are not copied; Disc follows the same rule after trimming.
                    If DtLines.Rows(l)("Description") > "0" Then
                        StkTrans.Fields("Desc").Value = Left(DtLines.Rows(l)("Description"), StkTrans.Fields("Desc").Size)
                    End If
                    If DtLines.Rows(l)("RefPart") > "0" Then
                        StkTrans.Fields("AltPart").Value = Left(DtLines.Rows(l)("RefPart"), StkTrans.Fields("AltPart").Size)

                    End If
                    StkTrans.Fields("Price").Value = Val(DtLines.Rows(l)("Price"))
                    StkTrans.Fields("RefPrice").Value = Val(DtLines.Rows(l)("RefPrice"))

                    If Trim(DtLines.Rows(l)("Disc") & "") > "0" Then
                        StkTrans.Fields("Disc").Value = Trim(DtLines.Rows(l)("Disc") & "")
                    End If

                    ' Both price forms are stored using the company rate. With TaxRate 10, an
                    ' ex-tax Price of 10 gives TaxPrice 11, and a tax-inclusive Price of 11 gives
                    ' PreTaxPrice 10. The tax and profit figures further down use the per-line Tax
                    ' instead, which differs when the product's code is F.
                    If InfoCo.Fields("GSTIncPrice").Value = False Then
                        StkTrans.Fields("TaxPrice").Value = Val(DtLines.Rows(l)("Price")) * ((100 + TaxRate) / 100)
                        StkTrans.Fields("PreTaxPrice").Value = Val(DtLines.Rows(l)("Price"))
                    Else 'prices including GST
                        StkTrans.Fields("TaxPrice").Value = Val(DtLines.Rows(l)("Price"))
                        StkTrans.Fields("PreTaxPrice").Value = Val(DtLines.Rows(l)("Price")) / ((100 + TaxRate) / 100)

                    End If
                    StkTrans.Fields("DueDate").Value = DueDate
                    StkTrans.Fields("ShipDate").Value = DueDate

                    StkTrans.Fields("BatchNo").Value = Trim(Str(ReceiptBatch))

                    ' Nett is Supp times Price, e.g. 3 at 2.00 gives 6.00, so an ordered but
                    ' unsupplied quantity adds nothing. The line starts with tax code G at the
                    ' company rate, and the product record can override both below.
                    StkTrans.Fields("Nett").Value = Val(DtLines.Rows(l)("Supp")) * Val(DtLines.Rows(l)("Price"))
                    StkTrans.Fields("TaxCode").Value = "G"
                    Tax = TaxRate

                    StkTrans.Fields("TaxRate").Value = Tax

                    ' Qty and BackOrdered are reset for each line. When the part is blank or not
                    ' on file they stay 0, so the line adds nothing to the tax buckets, Tot or
                    ' Transval, and SalesTax and Profit stay unset on it.
                    BackOrdered = 0
                    Qty = 0

                    ' ProductID is compared with "0" as text, so a blank part code skips every
                    ' product, area, graph and kit update, while the line itself is still written.
                    If Trim(ProductID) > "0" Then
                        Prod.Seek("=", ProductID)

                        If Not Prod.NoMatch Then
                            ' Prod enters edit mode before its tax code is read and stays there
                            ' until UpdateRec after the stock figures, so all of this line's
                            ' product changes are saved together. A product tax code of F switches
                            ' the rate to TaxRateF; any other code keeps the company rate.
                            If EditRec(Prod) = False Then
                                Throw New Exception("Error-Edit " + Prod.Name & "-" & errorMessage)
                            End If

                            'check here taxcode and select correct tax


                            If Prod.Fields("TaxCode").Value > "" Then
                                StkTrans.Fields("TaxCode").Value = Trim(Prod.Fields("TaxCode").Value & "")
                            End If
                            If StkTrans.Fields("TaxCode").Value = "F" Then
                                Tax = Val(InfoCo.Fields("TaxRateF").Value & "")
                            End If
                            StkTrans.Fields("Cost").Value = Val(Prod.Fields("AveCost").Value & "")

                            If Trim(Prod.Fields("Location").Value & "") > "" Then
                                StkTrans.Fields("Location").Value = Left(Prod.Fields("Location").Value & "", StkTrans.Fields("Location").Size)
                            End If


                            If Trim(Prod.Fields("GrpCode").Value & "") > "" Then
                                StkTrans.Fields("GrpCode").Value = Left(Prod.Fields("GrpCode").Value & "", StkTrans.Fields("GrpCode").Size)
                            End If

                            If Trim(Prod.Fields("SubGroup").Value & "") > "" Then
                                StkTrans.Fields("SubGroup").Value = Left(Prod.Fields("SubGroup").Value & "", StkTrans.Fields("SubGroup").Size)
                            End If

                            ' GSTIncPrice 0 means prices exclude tax: Nett 20 at Tax 10 gives
                            ' SalesTax 2 and Qty 20. Otherwise prices include tax: Nett 22 at Tax
                            ' 10 gives an ex-tax value of 20, SalesTax 2 and Qty 20, and the 2 of
                            ' tax is taken off the profit. Either way Qty ends up as the ex-tax
                            ' line value that feeds every sales-value total below.
                            If GSTIncPrice = 0 Then
                                StkTrans.Fields("SalesTax").Value = (StkTrans.Fields("Nett").Value * (Tax)) / 100
                                StkTrans.Fields("Profit").Value = StkTrans.Fields("Supp").Value * (StkTrans.Fields("Price").Value - StkTrans.Fields("Cost").Value)
                                Qty = StkTrans.Fields("Nett").Value
                            Else
                                StkTrans.Fields("SalesTax").Value = ((StkTrans.Fields("Nett").Value / ((100 + Tax) / 100)) * Tax) / 100
                                StkTrans.Fields("Profit").Value = StkTrans.Fields("Supp").Value * (StkTrans.Fields("Price").Value - StkTrans.Fields("Cost").Value) - StkTrans.Fields("SalesTax").Value
                                Qty = StkTrans.Fields("Nett").Value / ((100 + Tax) / 100)

                            End If

                            StkTrans.Fields("GST").Value = StkTrans.Fields("SalesTax").Value
                            ' Month-to-date and year-to-date quantity, value and profit move
                            ' together. Profit is the ex-tax value less AveCost times the supplied
                            ' quantity, e.g. 20 less 4 times 3 gives 8.
                            Prod.Fields("SalQtyMtd").Value = Val(Prod.Fields("SalQtyMtd").Value & "") + Val(DtLines.Rows(l)("Supp"))
                            Prod.Fields("SalQtyYtd").Value = Val(Prod.Fields("SalQtyYtd").Value & "") + Val(DtLines.Rows(l)("Supp"))
                            Prod.Fields("SalValMtd").Value = Val(Prod.Fields("SalValMtd").Value & "") + Qty
                            Prod.Fields("SalValYtd").Value = Val(Prod.Fields("SalValYtd").Value & "") + Qty
                            Prod.Fields("PftValMtd").Value = Val(Prod.Fields("PftValMtd").Value & "") + Qty - (Val(Prod.Fields("AveCost").Value & "")) * Val(DtLines.Rows(l)("Supp"))
                            Prod.Fields("PftValYtd").Value = Val(Prod.Fields("PftValYtd").Value & "") + Qty - (Val(Prod.Fields("AveCost").Value & "")) * Val(DtLines.Rows(l)("Supp"))

                            ' Profit percentages are recomputed from the running totals, not from
                            ' this line alone: 30 profit on 120 sales gives 25. A zero sales total
                            ' gives 0 instead of a division by zero.
                            PftVal = Val(Prod.Fields("SalValMtd").Value & "")
                            PftAmt = Val(Prod.Fields("PftValMtd").Value & "")
                            PftCent = 0
                            If PftVal <> 0 Then
                                PftCent = (PftAmt * 100) / PftVal
                            End If
                            Prod.Fields("PftPcMtd").Value = PftCent

                            PftVal = Val(Prod.Fields("SalValYtd").Value & "")
                            PftAmt = Val(Prod.Fields("PftValYtd").Value & "")
                            PftCent = 0
                            If PftVal <> 0 Then
                                PftCent = (PftAmt * 100) / PftVal
                            End If
                            Prod.Fields("PftPcYtd").Value = PftCent
                            ' LSaleDate follows the due date on every sale. FSaleDate is filled
                            ' only when it does not yet hold a date, so it keeps the first sale.
                            If IsDate(DtHeader.Rows(0)("duedate")) = True Then
                                Prod.Fields("LSaleDate").Value = DueDate
                            End If

                            If IsDate(Prod.Fields("FSaleDate").Value & "") = False And IsDate(DtHeader.Rows(0)("duedate")) = True Then
                                Prod.Fields("FSaleDate").Value = DueDate
                            End If


                            Prod.Fields("LastModified").Value = VelvatixDate

                            ' With areas on, the sale is also posted to the ProdCsgn row for this
                            ' part and area, which is created with its key fields when missing.
                            ' Zero area costs are seeded from the product so that the stock values
                            ' computed next are not zero.
                            If CsgnQty > "" Then
                                ProdCsgn.Seek("=", ProductID, Area)
                                If ProdCsgn.NoMatch = False Then
                                    If EditRec(ProdCsgn) = False Then
                                        Throw New Exception("Error-Edit " + ProdCsgn.Name & "-" & errorMessage)

                                    End If
                                Else
                                    If AddNewRec(ProdCsgn) = False Then
                                        Throw New Exception("Error-AddNew " + ProdCsgn.Name & "-" & errorMessage)
                                    End If
                                    ProdCsgn.Fields("Part").Value = ProductID
                                    ProdCsgn.Fields("Area").Value = Area

                                End If
                                If Val(ProdCsgn.Fields("AveCost").Value & "") = 0 And Val(Prod.Fields("AveCost").Value & "") > 0 Then
                                    ProdCsgn.Fields("AveCost").Value = Val(Prod.Fields("AveCost").Value & "")
                                End If

                                If Val(ProdCsgn.Fields("LastCost").Value & "") = 0 And Val(Prod.Fields("LastCost").Value & "") > 0 Then
                                    ProdCsgn.Fields("LastCost").Value = Val(Prod.Fields("LastCost").Value & "")
                                End If

                                ProdCsgn.Fields("SalQtyMtd").Value = Val(ProdCsgn.Fields("SalQtyMtd").Value & "") + Val(DtLines.Rows(l)("Supp"))
                                ProdCsgn.Fields("SalQtyYtd").Value = Val(ProdCsgn.Fields("SalQtyYtd").Value & "") + Val(DtLines.Rows(l)("Supp"))
                                ProdCsgn.Fields("SalValMtd").Value = Val(ProdCsgn.Fields("SalValMtd").Value & "") + Qty
                                ProdCsgn.Fields("SalValYtd").Value = Val(ProdCsgn.Fields("SalValYtd").Value & "") + Qty
                                ProdCsgn.Fields("PftValMtd").Value = Val(ProdCsgn.Fields("PftValMtd").Value & "") + Qty - (Val(Prod.Fields("AveCost").Value & "")) * Val(DtLines.Rows(l)("Supp"))
                                ProdCsgn.Fields("PftValYtd").Value = Val(ProdCsgn.Fields("PftValYtd").Value & "") + Qty - (Val(Prod.Fields("AveCost").Value & "")) * Val(DtLines.Rows(l)("Supp"))
                                ' Area stock falls by the supplied quantity and the derived
                                ' figures follow. InStkQty 10 less 3 gives 7, LocalQty is 7 less a
                                ' CustOrdQty of 2, that is 5, and at AveCost 4 LocalVal is 20.
                                ProdCsgn.Fields("InStkQty").Value = Val(ProdCsgn.Fields("InStkQty").Value & "") - Val(DtLines.Rows(l)("Supp"))

                                ProdCsgn.Fields("InStkVal").Value = Val(ProdCsgn.Fields("InStkQty").Value & "") * Val(ProdCsgn.Fields("AveCost").Value & "")
                                ProdCsgn.Fields("LocalQty").Value = Val(ProdCsgn.Fields("InStkQty").Value & "") - Val(ProdCsgn.Fields("CustOrdQty").Value & "")
                                ProdCsgn.Fields("LocalVal").Value = Val(ProdCsgn.Fields("LocalQty").Value & "") * Val(ProdCsgn.Fields("AveCost").Value & "")
                                ProdCsgn.Fields("LSaleDate").Value = VelvatixDate
                                If IsDate(ProdCsgn.Fields("FSaleDate").Value) = False Then
                                    ProdCsgn.Fields("FSaleDate").Value = VelvatixDate
                                End If
                                If UpdateRec(ProdCsgn) = False Then
                                    Throw New Exception("Error-Update " + ProdCsgn.Name & "-" & errorMessage)
                                End If

                                ' These two helpers are called only after the area row has been
                                ' saved. The product's local and in-stock quantities are then
                                ' taken from their results, rather than reduced directly as in the
                                ' Else branch.
                                Prod.Fields("LocalQty").Value = calcLocalQty(ProductID, Prod, PageHdr, ProdCsgn) - Val(Prod.Fields("CustOrdQty").Value & "")
                                Prod.Fields("InStkQty").Value = addCsgn(ProductID, dbss)
                            Else
                                ' Without areas, the product's own stock drops by Supp and
                                ' LocalQty is recomputed as stock less the quantity on customer
                                ' order.
                                Prod.Fields("InStkQty").Value = Val(Prod.Fields("InStkQty").Value & "") - Val(DtLines.Rows(l)("Supp"))

                                Prod.Fields("LocalQty").Value = Val(Prod.Fields("InStkQty").Value & "") - Val(Prod.Fields("CustOrdQty").Value & "")

                            End If
                            ' The line records the product's LocalQty after this sale. BackOrdered
                            ' takes the product's InStkQty after the sale and is later written to
                            ' the line's InStkQty field.
                            StkTrans.Fields("WHQty").Value = Val(Prod.Fields("LocalQty").Value & "")
                            Prod.Fields("LocalVal").Value = Val(Prod.Fields("LocalQty").Value & "") * Val(Prod.Fields("AveCost").Value & "")
                            Prod.Fields("InStkVal").Value = Val(Prod.Fields("InStkQty").Value & "") * Val(Prod.Fields("AveCost").Value & "")

                            BackOrdered = Val(Prod.Fields("InStkQty").Value & "")

                            If UpdateRec(Prod) = False Then
                                Throw New Exception("Error-Update " + Prod.Name & "-" & errorMessage)
                            End If

                            'update in prodgrph
                            SaleYear = Year(DueDate)
                            ' Monthly product history is bucketed by the year and month of the
                            ' header's due date, not the day of posting, and a missing month row
                            ' is created with its key. CsgnGrph does the same per area.
                            SaleMonth = Month(DueDate)
                            ProdGrph.Seek("=", ProductID, SaleYear, SaleMonth)
                            If Not ProdGrph.NoMatch Then
                                If EditRec(ProdGrph) = False Then
                                    Throw New Exception("Error-Edit " + ProdGrph.Name & "-" & errorMessage)
                                End If
                            Else
                                If AddNewRec(ProdGrph) = False Then
                                    Throw New Exception("Error-Edit " + ProdGrph.Name & "-" & errorMessage)
                                End If
                                ProdGrph.Fields("Part").Value = ProductID
                                ProdGrph.Fields("Year").Value = SaleYear
                                ProdGrph.Fields("Month").Value = SaleMonth
                            End If
                            ProdGrph.Fields("SalesQty").Value = Val(ProdGrph.Fields("SalesQty").Value & "") + Val(DtLines.Rows(l)("Supp"))
                            ProdGrph.Fields("SalesVal").Value = Val(ProdGrph.Fields("SalesVal").Value & "") + Qty
                            ProdGrph.Fields("ProfitVal").Value = Val(ProdGrph.Fields("ProfitVal").Value & "") + Qty - (Val(Prod.Fields("AveCost").Value & "")) * Val(DtLines.Rows(l)("Supp"))
                            If UpdateRec(ProdGrph) = False Then
                                Throw New Exception("Error-Edit " + ProdGrph.Name & "-" & errorMessage)
                            End If

                            'Update ProdCsgnGrph

                            If CsgnQty > "" Then
                                ' The area graph repeats the product graph's monthly bucketing
                                ' with Area added to the key, and it runs only when areas are on.
                                SaleYear = Year(DueDate)
                                SaleMonth = Month(DueDate)

                                CsgnGrph.Seek("=", ProductID, Area, SaleYear, SaleMonth)

                                If CsgnGrph.NoMatch = False Then
                                    If EditRec(CsgnGrph) = False Then
                                        Throw New Exception("Error-Edit " + CsgnGrph.Name & "-" & errorMessage)
                                    End If
                                Else
                                    If AddNewRec(CsgnGrph) = False Then
                                        Throw New Exception("Error-Edit " + CsgnGrph.Name & "-" & errorMessage)
                                    End If
                                    CsgnGrph.Fields("Part").Value = ProductID
                                    CsgnGrph.Fields("Area").Value = Area
                                    CsgnGrph.Fields("Year").Value = SaleYear
                                    CsgnGrph.Fields("Month").Value = SaleMonth
                                End If

                                CsgnGrph.Fields("SalesQty").Value = Val(CsgnGrph.Fields("SalesQty").Value & "") + Val(DtLines.Rows(l)("Supp"))
                                CsgnGrph.Fields("SalesVal").Value = Val(CsgnGrph.Fields("SalesVal").Value & "") + Qty
                                CsgnGrph.Fields("ProfitVal").Value = Val(CsgnGrph.Fields("ProfitVal").Value & "") + Qty - (Val(Prod.Fields("AveCost").Value & "")) * Val(DtLines.Rows(l)("Supp"))
                                If UpdateRec(CsgnGrph) = False Then
                                    Throw New Exception("Error-Edit " + CsgnGrph.Name & "-" & errorMessage)
                                End If

                            End If
                            ' UpdateProductKits receives StkTrans while this line is still
                            ' pending, before its UpdateRec below. Any result other than "Success"
                            ' aborts the whole invoice through the Catch.
                            If UpdateProductKits(Area, dbss, StkTrans) <> "Success" Then
                                Throw New Exception("Error in Product Kits Update")
                            End If
                        End If

                    End If
                    ' TaxCode is folded into one of eight buckets, and a code outside A to H, such
                    ' as "Z" or blank, counts as G. A multi-letter code sorting between A and H,
                    ' such as "AB", is kept as it is: it matches no bucket but still reaches Tot.
                    TaxClass = Trim(StkTrans.Fields("TaxCode").Value)
                    If TaxClass < "A" Or TaxClass > "H" Then
                        TaxClass = "G"
                    End If
                    If TaxClass = "A" Then
                        TaxA = TaxA + Qty
                    End If
                    If TaxClass = "B" Then
                        TaxB = TaxB + Qty
                    End If
                    If TaxClass = "C" Then
                        TaxC = TaxC + Qty
                    End If
                    If TaxClass = "D" Then
                        TaxD = TaxD + Qty
                    End If
                    If TaxClass = "E" Then
                        TaxE = TaxE + Qty
                    End If
                    If TaxClass = "F" Then
                        TaxF = TaxF + Qty
                    End If
                    If TaxClass = "G" Then
                        TaxG = TaxG + Qty
                    End If
                    If TaxClass = "H" Then
                        TaxH = TaxH + Qty
                    End If

                    Tot = Tot + Qty

                    ' Hour first receives BackOrdered and is overwritten with the current hour a
                    ' few statements later, so the saved value is the hour.
                    StkTrans.Fields("PartsLabour").Value = "P"
                    StkTrans.Fields("InStkQty").Value = BackOrdered
                    StkTrans.Fields("Hour").Value = BackOrdered

                    Transval = Transval + Qty

                    ' Profit, TotFreight and GSTAmt add up the line fields through Val, so a line
                    ' without a product contributes 0 to each.
                    Profit = Profit + Val(StkTrans.Fields("Profit").Value & "")
                    'use nett price here as price can be -ve for discount
                    TotFreight = TotFreight + Val(StkTrans.Fields("nett").Value & "")
                    GSTAmt = GSTAmt + Val(StkTrans.Fields("SalesTax").Value & "")

                    StkTrans.Fields("ID").Value = "IE" & Trim(Str(InvoiceNo))

                    StkTrans.Fields("InvNo").Value = Trim(Str(InvoiceNo))

                    StkTrans.Fields("TrnType").Value = "IE"
                    StkTrans.Fields("Hour").Value = Hour(Now)

                    If DtHeader.Rows(0)("UserID") > "" Then
                        StkTrans.Fields("UserID").Value = Left(DtHeader.Rows(0)("UserID"), StkTrans.Fields("UserID").Size)
                    End If
                    If Trim(DtHeader.Rows(0)("SalesMan")) > "" Then
                        StkTrans.Fields("Salesman").Value = Left(DtHeader.Rows(0)("Salesman"), 10)
                    End If

                    ' A packing slip of 0 leaves PackSlip off the line, and FromArea carries the
                    ' header's Area cut to the field size.
                    If PSSlip > 0 Then
                        StkTrans.Fields("PackSlip").Value = Trim(Str(PSSlip))
                    End If
                    StkTrans.Fields("EnteredFrom").Value = "IE"
                    If DtHeader.Rows(0)("Area") > "" Then
                        StkTrans.Fields("FromArea").Value = Left(DtHeader.Rows(0)("Area"), StkTrans.Fields("FromArea").Size)
                    End If
                    ' StkTrans is saved here, after UpdateProductKits has seen it and before the
                    ' order-settling code below, which works only on other recordsets.
                    If UpdateRec(StkTrans) = False Then
                        Throw New Exception("Error-Update " + StkTrans.Name & "-" & errorMessage)
                    End If

                    ' BOSystem is reset for each kept line, so after the loop it holds whatever
                    ' the last non-"X" line set, and that value alone decides whether the clean-up
                    ' queries run. A line settles an earlier order when it carries a UID and the
                    ' header has a packing slip.
                    BOSystem = False
                    If Val(DtLines.Rows(l)("UID")) > 0 And Val(DtHeader.Rows(0)("PackSlip")) > 0 Then

                        BOSystem = True
                        ' INVStkTr is positioned on the earlier order line by UID, and Coinv on
                        ' the customer-order row by customer, slip and part. If either lookup
                        ' fails a new Coinv row is added; otherwise the existing one is edited.
                        ' QtyOrdered and PriceOrdered come from the order line, QtySupplied and
                        ' PriceSupplied from this invoice, and the description gets a trailing
                        ' "*".
                        INVStkTr.Seek("=", Val(DtLines.Rows(l)("UID")))
                        Coinv.Seek("=", DtHeader.Rows(0)("CustCode"), Trim(DtHeader.Rows(0)("PackSlip")), Trim(DtLines.Rows(l)("Part")))
                        If INVStkTr.NoMatch Or Coinv.NoMatch Then
                            AddNewRec(Coinv)
                        Else
                            EditRec(Coinv)
                        End If
                        If DtHeader.Rows(0)("CustCode") > "" Then Coinv.Fields("CustCode").Value = DtHeader.Rows(0)("CustCode")
                        If DtHeader.Rows(0)("PackSlip") > "" Then Coinv.Fields("PackSlip").Value = DtHeader.Rows(0)("PackSlip")
                        If DtHeader.Rows(0)("OrderNo") > "" Then Coinv.Fields("OrderNumber").Value = DtHeader.Rows(0)("OrderNo")

                        If Trim(Str(InvoiceNo)) > "" Then Coinv.Fields("InvoiceNumber").Value = Trim(Str(InvoiceNo))
                        If DtLines.Rows(l)("Part") > "" Then Coinv.Fields("Part").Value = Trim(DtLines.Rows(l)("Part"))

                        If DtLines.Rows(l)("Description") > "" Then
                            Coinv.Fields("Description").Value = Left(Trim(DtLines.Rows(l)("Description")) + "*", Coinv.Fields("Description").Size)
                        End If

                        If DtLines.Rows(l)("RefPart") > "" Then Coinv.Fields("CustomerPart").Value = DtLines.Rows(l)("RefPart")
                        If IsDate(DueDate) Then Coinv.Fields("DateOrdered").Value = DueDate

                        Coinv.Fields("QtyOrdered").Value = Val(INVStkTr.Fields("Ord").Value & "")
                        Coinv.Fields("QtySupplied").Value = Val(DtLines.Rows(l)("Supp") & "")
                        Coinv.Fields("PriceOrdered").Value = Val(INVStkTr.Fields("Price").Value & "")
                        Coinv.Fields("PriceSupplied").Value = Val(DtLines.Rows(l)("Price") & "")
                        ' Lne here is the zero-based index l, while the StkTrans lne above is l +
                        ' 1.
                        Coinv.Fields("Lne").Value = l

                        UpdateRec(Coinv)

                        Prod.Seek("=", ProductID)
                        If Not Prod.NoMatch Then
                            Dim Set01 As Single
                            ' Set01 is the quantity taken off the product's outstanding customer
                            ' orders. It is Supp by default, or the whole ordered quantity from
                            ' the order line when the customer does not take back orders or the
                            ' back-order system is on. Ord 5 and Supp 3 give 3 with the system off
                            ' and a back-order customer, or 5 with the system on. A negative value
                            ' becomes 0.
                            Set01 = Val(DtLines.Rows(l)("Supp"))
                            If CustomerDet.Fields("BkOrd").Value = False Or PageHdr.Fields("BOSystem").Value = True Then
                                Set01 = Val(INVStkTr.Fields("Ord").Value & "")
                            End If
                            If Set01 < 0 Then
                                Set01 = 0
                            End If

                            EditRec(Prod)
                            ' CustOrdVal drops by Set01 at this invoice's price, and LocalQty and
                            ' LocalVal are recomputed from the lower customer-order quantity. The
                            ' area row gets the same reduction when areas are on.
                            Prod.Fields("CustOrdQty").Value = Val(Prod.Fields("CustOrdQty").Value & "") - Set01
                            Prod.Fields("CustOrdVal").Value = Val(Prod.Fields("CustOrdVal").Value & "") - ((Set01) * Val(DtLines.Rows(l)("Price")))

                            Prod.Fields("LocalQty").Value = (calcLocalQty(ProductID, Prod, PageHdr, ProdCsgn) - Val(Prod.Fields("CustOrdQty").Value & ""))
                            Prod.Fields("LocalVal").Value = Prod.Fields("LocalQty").Value * Val(Prod.Fields("AveCost").Value & "")


                            UpdateRec(Prod)
                            If CsgnQty > "" Then
                                ProdCsgn.Seek("=", ProductID, Area)
                                If ProdCsgn.NoMatch = False Then
                                    If EditRec(ProdCsgn) = False Then
                                        Throw New Exception("Error-Edit " + ProdCsgn.Name & "-" & errorMessage)
                                    End If

                                Else
                                    If AddNewRec(ProdCsgn) = False Then
                                        Throw New Exception("Error-AddNew " + ProdCsgn.Name & "-" & errorMessage)
                                    End If
                                    ProdCsgn.Fields("Part").Value = ProductID
                                    ProdCsgn.Fields("Area").Value = Area

                                End If

                                ProdCsgn.Fields("CustOrdQty").Value = Val(ProdCsgn.Fields("CustOrdQty").Value & "") - Set01
                                ProdCsgn.Fields("CustOrdVal").Value = Val(ProdCsgn.Fields("CustOrdVal").Value & "") - ((Set01) * Val(DtLines.Rows(l)("Price")))

                                ProdCsgn.Fields("LocalQty").Value = Val(ProdCsgn.Fields("InStkQty").Value & "") - Val(ProdCsgn.Fields("CustOrdQty").Value & "")
                                ProdCsgn.Fields("LocalVal").Value = Val(ProdCsgn.Fields("LocalQty").Value & "") * Val(ProdCsgn.Fields("AveCost").Value & "")
                                UpdateRec(ProdCsgn)
                            End If

                            ' With the back-order system off, the order line stays open for
                            ' whatever remains: Ord 5 less a Set01 of 3 leaves 2, never below 0,
                            ' and Supp and Nett are reset to match.
                            If PageHdr.Fields("BOSystem").Value = False Then
                                EditRec(INVStkTr)
                                INVStkTr.Fields("Ord").Value = Val(INVStkTr.Fields("Ord").Value & "") - Set01
                                If INVStkTr.Fields("Ord").Value < 0 Then
                                    INVStkTr.Fields("Ord").Value = 0
                                End If

                                INVStkTr.Fields("Supp").Value = INVStkTr.Fields("Ord").Value
                                INVStkTr.Fields("Nett").Value = INVStkTr.Fields("Supp").Value * INVStkTr.Fields("Price").Value

                                UpdateRec(INVStkTr)
                            Else
                                ' With the system on, this invoice's shortfall, Ord less Supp,
                                ' decides the order line's fate. A positive shortfall turns it
                                ' into a back order: TrnType and ID become "BO" plus the invoice
                                ' number, Ord and Supp become 0, BkOrd holds the shortfall, and
                                ' product and area back-order totals grow by it at this invoice's
                                ' price. With no shortfall the line is zeroed, so the Ord = 0
                                ' delete below can remove it when its ID is the CO reference.
                                RoundErr = Val(DtLines.Rows(l)("Ord")) - Val(DtLines.Rows(l)("Supp"))
                                If RoundErr < 0 Then
                                    RoundErr = 0
                                End If

                                If RoundErr > 0 Then
                                    EditRec(INVStkTr)
                                    INVStkTr.Fields("TrnType").Value = "BO"
                                    INVStkTr.Fields("ID").Value = "BO" + Trim(Str(InvoiceNo))
                                    INVStkTr.Fields("Ord").Value = 0
                                    INVStkTr.Fields("Supp").Value = 0
                                    INVStkTr.Fields("BkOrd").Value = RoundErr
                                    INVStkTr.Fields("Nett").Value = INVStkTr.Fields("BkOrd").Value * INVStkTr.Fields("Price").Value

                                    EditRec(Prod)
                                    Prod.Fields("BkOrdQty").Value = Val(Prod.Fields("BkOrdQty").Value & "") + RoundErr
                                    Prod.Fields("BkOrdVal").Value = Val(Prod.Fields("BkOrdVal").Value & "") + RoundErr * Val(DtLines.Rows(l)("Price"))
                                    UpdateRec(Prod)
                                    'prod csgn

                                    If CsgnQty > "" Then
                                        ProdCsgn.Seek("=", ProductID, Area)
                                        If Not ProdCsgn.NoMatch Then
                                            If EditRec(ProdCsgn) = False Then
                                                Throw New Exception("Error-Edit " + ProdCsgn.Name & "-" & errorMessage)
                                            End If
                                        Else
                                            If AddNewRec(ProdCsgn) = False Then
                                                Throw New Exception("Error-AddNew " + ProdCsgn.Name & "-" & errorMessage)
                                            End If
                                            ProdCsgn.Fields("Part").Value = ProductID
                                            ProdCsgn.Fields("Area").Value = Area
                                        End If
                                        ProdCsgn.Fields("BkOrdQty").Value = Val(ProdCsgn.Fields("BkOrdQty").Value & "") + RoundErr
                                        ProdCsgn.Fields("BkOrdVal").Value = Val(ProdCsgn.Fields("BkOrdVal").Value & "") + RoundErr * Val(DtLines.Rows(l)("Price"))
                                        If UpdateRec(ProdCsgn) = False Then
                                            Throw New Exception("Error-Update " + ProdCsgn.Name & "-" & errorMessage)

                                        End If
                                    End If
                                    UpdateRec(INVStkTr)
                                Else
                                    EditRec(INVStkTr)
                                    INVStkTr.Fields("Ord").Value = 0
                                    INVStkTr.Fields("Supp").Value = 0
                                    INVStkTr.Fields("BkOrd").Value = 0
                                    INVStkTr.Fields("Nett").Value = 0

                                    UpdateRec(INVStkTr)
                                End If
                            End If
                        End If

                    ElseIf PageHdr.Fields("BOSystem").Value = True And CustomerDet.Fields("BkOrd").Value = True Then
                        ' A line with no earlier order still creates a back order when the system
                        ' is on and the customer accepts them. A new INVStkTr row gets TrnType and
                        ' ID "BO" plus the invoice number, the shortfall as BkOrd, and Nett equal
                        ' to shortfall times price, e.g. Ord 5 and Supp 3 at 2.00 give BkOrd 2 and
                        ' Nett 4.00.
                        RoundErr = Val(DtLines.Rows(l)("Ord")) - Val(DtLines.Rows(l)("Supp"))
                        If RoundErr < 0 Then
                            RoundErr = 0
                        End If
                        If RoundErr > 0 Then
                            AddNewRec(INVStkTr)
                            INVStkTr.Fields("TrnType").Value = "BO"
                            INVStkTr.Fields("ID").Value = "BO" + Trim(Str(InvoiceNo))
                            INVStkTr.Fields("Reference").Value = CustCode
                            If DtLines.Rows(l)("Part") > "0" Then
                                INVStkTr.Fields("Part").Value = Trim(Left(DtLines.Rows(l)("Part"), INVStkTr.Fields("Part").Size))
                            End If
                            If DtHeader.Rows(0)("OrderNo") > "" Then
                                INVStkTr.Fields("OrderNo").Value = DtHeader.Rows(0)("OrderNo")
                            End If
                            INVStkTr.Fields("InvNo").Value = Trim(Str(InvoiceNo))
                            INVStkTr.Fields("Hour").Value = Hour(Now)
                            INVStkTr.Fields("Source").Value = "ONLINE"
                            INVStkTr.Fields("Status").Value = Left(TrStatus, 1)
                            INVStkTr.Fields("Supp").Value = Val(DtLines.Rows(l)("Supp"))
                            If DtLines.Rows(l)("Description") > "0" Then
                                INVStkTr.Fields("Desc").Value = Left(DtLines.Rows(l)("Description"), INVStkTr.Fields("Desc").Size)
                            End If
                            If DtLines.Rows(l)("RefPart") > "0" Then
                                INVStkTr.Fields("AltPart").Value = Left(DtLines.Rows(l)("RefPart"), INVStkTr.Fields("AltPart").Size)

                            End If
                            INVStkTr.Fields("DueDate").Value = DueDate
                            INVStkTr.Fields("ShipDate").Value = DueDate
                            INVStkTr.Fields("BatchNo").Value = Trim(Str(ReceiptBatch))
                            INVStkTr.Fields("KitUpdated").Value = True
                            INVStkTr.Fields("lne").Value = l + 1
                            If DtHeader.Rows(0)("UserID") > "" Then
                                INVStkTr.Fields("UserID").Value = Left(DtHeader.Rows(0)("UserID"), INVStkTr.Fields("UserID").Size)
                            End If

                            If Trim(DtHeader.Rows(0)("SalesMan")) > "" Then
                                INVStkTr.Fields("Salesman").Value = Left(DtHeader.Rows(0)("Salesman"), 10)
                            End If

                            If PSSlip > 0 Then
                                INVStkTr.Fields("PackSlip").Value = Trim(Str(PSSlip))
                            End If
                            INVStkTr.Fields("EnteredFrom").Value = "IE"
                            If DtHeader.Rows(0)("Area") > "" Then
                                INVStkTr.Fields("FromArea").Value = Left(DtHeader.Rows(0)("Area"), INVStkTr.Fields("FromArea").Size)
                            End If
                            ' Supp was set from the line above and is reset to 0 here, so the
                            ' back-order row carries only BkOrd.
                            INVStkTr.Fields("Ord").Value = 0
                            INVStkTr.Fields("Supp").Value = 0
                            INVStkTr.Fields("BkOrd").Value = RoundErr


                            INVStkTr.Fields("Price").Value = Val(DtLines.Rows(l)("Price"))

                            INVStkTr.Fields("RefPrice").Value = Val(DtLines.Rows(l)("RefPrice"))
                            INVStkTr.Fields("Nett").Value = RoundErr * INVStkTr.Fields("Price").Value

                            ' EditRec(Prod) acts on whatever record the earlier Seek left current,
                            ' which is this line's part when that part was found.
                            EditRec(Prod)

                            Prod.Fields("BkOrdQty").Value = Val(Prod.Fields("BkOrdQty").Value & "") + RoundErr
                            Prod.Fields("BkOrdVal").Value = Val(Prod.Fields("BkOrdVal").Value & "") + RoundErr * Val(DtLines.Rows(l)("Price"))
                            UpdateRec(Prod)
                            If CsgnQty > "" Then
                                ProdCsgn.Seek("=", ProductID, Area)
                                If ProdCsgn.NoMatch = False Then
                                    If EditRec(ProdCsgn) = False Then
                                        Throw New Exception("Error-Edit " + ProdCsgn.Name & "-" & errorMessage)

                                    End If
                                Else
                                    If AddNewRec(ProdCsgn) = False Then
                                        Throw New Exception("Error-AddNew " + ProdCsgn.Name & "-" & errorMessage)

                                    End If
                                    ProdCsgn.Fields("Part").Value = ProductID
                                    ProdCsgn.Fields("Area").Value = Area

                                End If

                                ProdCsgn.Fields("BkOrdQty").Value = Val(ProdCsgn.Fields("BkOrdQty").Value & "") + RoundErr
                                ProdCsgn.Fields("BkOrdVal").Value = Val(ProdCsgn.Fields("BkOrdVal").Value & "") + RoundErr * Val(DtLines.Rows(l)("Price"))
                                If UpdateRec(ProdCsgn) = False Then
                                    Throw New Exception("Error-Update " + ProdCsgn.Name & "-" & errorMessage)

                                End If
                            End If

                            UpdateRec(INVStkTr)
                        End If
                    End If
                End If
            Next
            ' After the loop, the pending header gets the period and year from Info plus the loop
            ' totals. Parts is the ex-tax sum, Items the count of kept lines, and COGS is value
            ' less profit, e.g. 100 less 30 gives 70. SubTotal, GST, Total and the payment fields
            ' are taken as sent, not from the line sums.
            VelvatixTrans.Fields("Period").Value = Val(PageHdr.Fields("PeriodNo").Value & "")
            VelvatixTrans.Fields("Year").Value = Val(PageHdr.Fields("YearNo").Value & "")
            VelvatixTrans.Fields("EnteredFrom").Value = "IE"
            VelvatixTrans.Fields("TaxA").Value = TaxA
            VelvatixTrans.Fields("TaxB").Value = TaxB
            VelvatixTrans.Fields("TaxC").Value = TaxC
            VelvatixTrans.Fields("TaxD").Value = TaxD
            VelvatixTrans.Fields("TaxE").Value = TaxE
            VelvatixTrans.Fields("TaxF").Value = TaxF
            VelvatixTrans.Fields("TaxG").Value = TaxG
            VelvatixTrans.Fields("TaxH").Value = TaxH
            VelvatixTrans.Fields("Parts").Value = Tot
            VelvatixTrans.Fields("Labour").Value = 0
            VelvatixTrans.Fields("Items").Value = Items
            VelvatixTrans.Fields("Profit").Value = Profit
            VelvatixTrans.Fields("Received").Value = Val(DtHeader.Rows(0)("Paid"))
            VelvatixTrans.Fields("SubTotal").Value = Val(DtHeader.Rows(0)("SubTotal"))
            VelvatixTrans.Fields("COGS").Value = Transval - Profit
            VelvatixTrans.Fields("NSCOGS").Value = 0

            VelvatixTrans.Fields("Freight").Value = Freight
            VelvatixTrans.Fields("GST").Value = Val(DtHeader.Rows(0)("GST"))
            VelvatixTrans.Fields("SalesTax").Value = Val(DtHeader.Rows(0)("GST"))


            VelvatixTrans.Fields("Total").Value = Val(DtHeader.Rows(0)("Total"))
            VelvatixTrans.Fields("Paid").Value = Val(DtHeader.Rows(0)("Paid"))
            VelvatixTrans.Fields("Tendered").Value = Val(DtHeader.Rows(0)("Tendered"))
            VelvatixTrans.Fields("Change").Value = Val(DtHeader.Rows(0)("Change"))
            ' Unpaid is Total less Paid, e.g. 110 less 50 gives 60. A non-zero result is later
            ' added to the BillTo customer's balance, and an overpayment gives a negative amount
            ' that lowers it.
            VelvatixTrans.Fields("Unpaid").Value = VelvatixTrans.Fields("Total").Value - VelvatixTrans.Fields("Paid").Value

            If Trim(DtHeader.Rows(0)("InvoicedBy")) > "" Then
                VelvatixTrans.Fields("InvoicedBy").Value = Left(DtHeader.Rows(0)("InvoicedBy"), VelvatixTrans.Fields("InvoicedBy").Size)
            End If
            If Trim(DtHeader.Rows(0)("PackedBy")) > "" Then
                VelvatixTrans.Fields("PackedBy").Value = Left(DtHeader.Rows(0)("PackedBy"), VelvatixTrans.Fields("PackedBy").Size)
            End If
            If Trim(DtHeader.Rows(0)("CheckedBy")) > "" Then
                VelvatixTrans.Fields("CheckedBy").Value = Left(DtHeader.Rows(0)("CheckedBy"), VelvatixTrans.Fields("CheckedBy").Size)
            End If
            If Trim(DtHeader.Rows(0)("GLCode")) > "" Then
                VelvatixTrans.Fields("GLCode").Value = DtHeader.Rows(0)("GLCode")
            End If
            If Trim(DtHeader.Rows(0)("DeptCode")) > "" Then
                VelvatixTrans.Fields("DeptCode").Value = DtHeader.Rows(0)("DeptCode")
            End If
            ' These optional terms are copied only when sent with a positive value or, for
            ' PayDate, a valid date.
            If Val(DtHeader.Rows(0)("PayDays")) > 0 Then
                VelvatixTrans.Fields("PayDays").Value = DtHeader.Rows(0)("PayDays")
            End If
            If IsDate(DtHeader.Rows(0)("PayDate")) Then
                VelvatixTrans.Fields("PayDate").Value = DtHeader.Rows(0)("PayDate")
            End If
            If Val(DtHeader.Rows(0)("CommRate")) > 0 Then
                VelvatixTrans.Fields("CommRate").Value = DtHeader.Rows(0)("CommRate")
            End If

            If Val(DtHeader.Rows(0)("CommAmount")) > 0 Then
                VelvatixTrans.Fields("CommAmount").Value = DtHeader.Rows(0)("CommAmount")
            End If
            If Val(DtHeader.Rows(0)("CashDiscRate")) > 0 Then
                VelvatixTrans.Fields("CashDiscRate").Value = DtHeader.Rows(0)("CashDiscRate")
            End If
            If Val(DtHeader.Rows(0)("CashDiscAmount")) > 0 Then
                VelvatixTrans.Fields("CashDiscAmount").Value = DtHeader.Rows(0)("CashDiscAmount")
            End If

            ' The discount notes need both a positive rate and positive PayDays. The GST figure is
            ' the tax contained in the discount amount at the company rate: 11.00 at 10 percent
            ' gives 1.00. Currency formatting with {0:c} follows the server's current culture, and
            ' Note4 is cut to its field size.
            If Val(DtHeader.Rows(0)("CashDiscRate")) > 0 And Val(DtHeader.Rows(0)("PayDays")) > 0 Then
                Dim Note As String
                Note = "A "
                Note += Trim(Val(DtHeader.Rows(0)("CashDiscRate")))
                Note += "% discount of "
                Note += String.Format("{0:c}", Val(DtHeader.Rows(0)("CashDiscAmount")))
                Note += " "
                Note += "applies if paid in"
                Note += Str(Val(DtHeader.Rows(0)("PayDays")))
                Note += " days."
                Note += "Includes GST of "
                Note += String.Format("{0:c}", ((Val(DtHeader.Rows(0)("CashDiscAmount")) / ((100 + TaxRate) / 100)) * TaxRate) / 100)
                Note += "."
                VelvatixTrans.Fields("Note4").Value = Left(Note, VelvatixTrans.Fields("Note4").Size)

                VelvatixTrans.Fields("Note3").Value = Trim(Val(DtHeader.Rows(0)("CashDiscRate"))) & "% disc-" & String.Format("{0:c}", Val(DtHeader.Rows(0)("CashDiscAmount"))) & "-" & _
                Trim(DtHeader.Rows(0)("PayDays")) & " days."
            End If

            If InfoCo.Fields("GLSalesYN").Value = True Then
                VelvatixTrans.Fields("GLStatus").Value = "VELVATIX"
            End If

            If Trim(CustomerDet.Fields("Terms").Value & "") > "" Then
                VelvatixTrans.Fields("Terms").Value = Trim(CustomerDet.Fields("Terms").Value & "")
            End If

            ' CustomerDet is still on the ordering customer found before the loop, so sales,
            ' profit and transaction counts go to that customer even when BillTo names another.
            ' Subtotal and profit are read back from the header before it is saved.
            If EditRec(CustomerDet) = False Then
                Throw New Exception("Error-Edit " + CustomerDet.Name & "-" & errorMessage)

            End If

            CustomerDet.Fields("SalValMtd").Value = Val(CustomerDet.Fields("SalValMtd").Value & "") + Val(VelvatixTrans.Fields("subtotal").Value & "")
            CustomerDet.Fields("SalValYtd").Value = Val(CustomerDet.Fields("SalValYtd").Value & "") + Val(VelvatixTrans.Fields("subtotal").Value & "")
            CustomerDet.Fields("PftValMtd").Value = Val(CustomerDet.Fields("PftValMtd").Value & "") + Val(VelvatixTrans.Fields("profit").Value & "")
            CustomerDet.Fields("PftValYtd").Value = Val(CustomerDet.Fields("PftValYtd").Value & "") + Val(VelvatixTrans.Fields("profit").Value & "")

            CustomerDet.Fields("TransMtd").Value = Val(CustomerDet.Fields("TransMtd").Value & "") + 1
            CustomerDet.Fields("TransYtd").Value = Val(CustomerDet.Fields("TransYtd").Value & "") + 1
            ' As for products, the percentages come from the running totals, and a zero sales
            ' total gives 0.
            PftVal = Val(CustomerDet.Fields("SalValMtd").Value & "")
            PftAmt = Val(CustomerDet.Fields("PftValMtd").Value & "")
            PftCent = 0
            If PftVal <> 0 Then
                PftCent = (PftAmt * 100) / PftVal
            End If
            CustomerDet.Fields("PftPcMtd").Value = PftCent

            PftVal = Val(CustomerDet.Fields("SalValYtd").Value & "")
            PftAmt = Val(CustomerDet.Fields("PftValYtd").Value & "")
            PftCent = 0
            If PftVal <> 0 Then
                PftCent = (PftAmt * 100) / PftVal
            End If
            CustomerDet.Fields("PftPcYtd").Value = PftCent

            CustomerDet.Fields("LSale").Value = VelvatixDate
            ' FSale is set only while it is empty, so it keeps the first sale; LSale always moves
            ' to the Info row's date.
            If Trim(CustomerDet.Fields("FSale").Value & "") = "" Then
                CustomerDet.Fields("Fsale").Value = VelvatixDate
            End If

            CustomerDet.Fields("LastModified").Value = VelvatixDate
            If UpdateRec(CustomerDet) = False Then
                Throw New Exception("Error-Update " + CustomerDet.Name & "-" & errorMessage)
            End If
            ' Monthly customer history uses the due date's year and month, and the subtotal is
            ' added both to SalesVal and to Balance.
            SaleYear = Year(DueDate)
            SaleMonth = Month(DueDate)
            CustGrph.Seek("=", CustCode, SaleYear, SaleMonth)
            If CustGrph.NoMatch = False Then
                If EditRec(CustGrph) = False Then
                    Throw New Exception("Error-Edit" & CustGrph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(CustGrph) = False Then
                    Throw New Exception("Error-Edit " & CustGrph.Name & "-" & errorMessage)
                End If
                CustGrph.Fields("CustCode").Value = CustCode
                CustGrph.Fields("Year").Value = SaleYear
                CustGrph.Fields("Month").Value = SaleMonth

            End If
            CustGrph.Fields("SalesVal").Value = Val(CustGrph.Fields("SalesVal").Value & "") + Val(VelvatixTrans.Fields("subtotal").Value & "")
            CustGrph.Fields("ProfitVal").Value = Val(CustGrph.Fields("ProfitVal").Value & "") + Val(VelvatixTrans.Fields("profit").Value & "")
            CustGrph.Fields("Balance").Value = Val(CustGrph.Fields("Balance").Value & "") + Val(VelvatixTrans.Fields("subtotal").Value & "")
            CustGrph.Fields("Trans").Value = Val(CustGrph.Fields("Trans").Value & "") + 1
            If UpdateRec(CustGrph) = False Then
                Throw New Exception("Error-Edit " + CustGrph.Name & "-" & errorMessage)

            End If

            ' InvoiceNumber now holds the BillTo code, which selects the account charged below.
            InvoiceNumber = Trim(VelvatixTrans.Fields("Billto").Value & "")


            VelvatixTrans.Fields("PmtMethod").Value = Val(DtHeader.Rows(0)("PmtMethod"))
            ' Only a non-zero unpaid amount touches an account balance. This Seek moves
            ' CustomerDet to the BillTo customer; if none is found, no balance changes and the
            ' invoice still posts.
            If Val(VelvatixTrans.Fields("UnPaid").Value & "") <> 0 Then
                CustomerDet.Seek("=", InvoiceNumber)

                If CustomerDet.NoMatch = False Then
                    If EditRec(CustomerDet) = False Then
                        Throw New Exception("Error-Edit " + CustomerDet.Name & "-" & errorMessage)

                    End If
                    CustomerDet.Fields("Current").Value = Val(CustomerDet.Fields("Current").Value & "") + Val(VelvatixTrans.Fields("UnPaid").Value & "")
                    CustomerDet.Fields("Total").Value = Val(CustomerDet.Fields("Total").Value & "") + Val(VelvatixTrans.Fields("UnPaid").Value & "")
                    CustomerDet.Fields("LastModified").Value = Now()
                    If UpdateRec(CustomerDet) = False Then
                        Throw New Exception("Error-Edit " + CustomerDet.Name & "-" & errorMessage)
                    End If
                End If
            End If
            ' The header is saved last, after all lines and totals, so a committed invoice always
            ' has its lines with it.
            If UpdateRec(VelvatixTrans) = False Then
                Throw New Exception("Error-Update " + VelvatixTrans.Name & "-" & errorMessage)
            End If
            ' Clean-up of the earlier order in PBO.Mdb is keyed by "CO" plus the packing slip,
            ' e.g. slip 123 gives "CO123". If no line of that order still has Ord above 0, its
            ' Pbstrans rows are deleted, and then its lines with Ord 0 are deleted. Lines already
            ' turned into back orders carry a "BO" ID by now and are kept. The reference is passed
            ' as a query parameter, not spliced into the SQL text.
            If BOSystem Then
                RefString = "CO" & DtHeader.Rows(0)("PackSlip")
                Dim cax As String
                Dim Tstkrd As DAO.Recordset
                Dim RefQuery As DAO.QueryDef
                cax = "PARAMETERS pRef Text ( 255 ); SELECT * FROM stktrans WHERE ID = pRef and Ord > 0 "
                RefQuery = dbsx.CreateQueryDef("", cax)
                RefQuery.Parameters("pRef").Value = RefString
                Tstkrd = RefQuery.OpenRecordset()
                If Tstkrd.RecordCount = 0 Then
                    cax = "PARAMETERS pRef Text ( 255 ); Delete * FROM Pbstrans WHERE ID = pRef"
                    RefQuery = dbsx.CreateQueryDef("", cax)
                    RefQuery.Parameters("pRef").Value = RefString
                    RefQuery.Execute()
                End If
                cax = "PARAMETERS pRef Text ( 255 ); Delete * FROM stktrans WHERE ID = pRef and Ord = 0 "
                RefQuery = dbsx.CreateQueryDef("", cax)
                RefQuery.Parameters("pRef").Value = RefString
                RefQuery.Execute()
            End If

            ' Commit makes the changes in both databases permanent together; the recordsets and
            ' databases are closed only on this path.
            DAOdbs.CommitTrans()

            InfoCo.Close()
            PageHdr.Close()

            CustomerDet.Close()
            Prod.Close()

            VelvatixTrans.Close()
            StkTrans.Close()

            CustGrph.Close()
            CsgnGrph.Close()
            ProdCsgn.Close()
            ProdGrph.Close()
            dbss.Close()
            dbsx.Close()

            ' Success returns the invoice number as plain digits. Failures inside the Try return
            ' "!" followed by the message, so callers can tell the two apart by the first
            ' character.
            UpdateCustomerInvoiceDX = Trim(Str(InvoiceNo))
            Exit Function
        Catch ex As Exception
            If TransStart = -1 Then DAOdbs.Rollback()
            UpdateCustomerInvoiceDX = "!" & ex.Message
        End Try
    End Function


#End Region

End Class

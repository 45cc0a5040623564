Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.Services
Imports System.IO
Imports DAO
Imports System.Data
Imports PeachT
Imports System.Web.Mail
Imports System.Math
Imports System.Web.Security
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Data.SqlServerCe
Imports System.Data.OleDb
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Microsoft.Reporting.WebForms
Imports GARNOLIX

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves one customer order sent in as a DataSet: the first row of the "Pbstrans" table is the
    ''' header and each "Stktrans" row is an order line. It resolves the database folder, opens
    ''' VELVATIX.Mdb, PBO.Mdb and Online.Mdb, and does all its edits inside one DBEngine
    ''' transaction. It assigns a new packing slip number or reuses the one given, and backs out the
    ''' committed-stock effect of any lines already stored for that slip. Each line is then written
    ''' to StkTrans, added to product and consignment committed quantities, copied to COInv and,
    ''' unless the status is "open", to Orders, while tax buckets and totals build up for the
    ''' header. Old lines that were not rewritten are deleted, the header is saved last, and the
    ''' method returns the slip number or a message starting with "!".
    ''' </summary>
    Public Function UpdateCustomerOrder(ByVal ds As DataSet, ByVal DBLocation As String) As String
        'this takes a completed customer order and saves it to the PBO db and posts to VELVATIX
        'same as above, but all codes/values on the entry screen have arrived already populated

        Dim DBE = New DAO.DBEngine
        ' ErrNo is 0 until the transaction starts and -1 after it. The Catch block rolls back only
        ' when BeginTrans has run, so a failure while opening a database returns its message
        ' without a rollback.
        Dim ErrNo As Integer = 0
        Dim DbVelvatix As Database
        Dim DbPbo As Database
        Dim PakFreight, AveDiscount, PakTax As Double
        ' BatchNo is either a fresh value from the Info row's RecBatchNo counter or, for an
        ' existing slip, copied from the stored header, and every line saved in this call is
        ' stamped with it. InvoiceNo is not assigned anywhere in this method, so the header's
        ' InvNo is written from its default of 0.
        Dim BatchNo, Surcharge, InvoiceNo As Long
        Dim GrandTotal As Double
        Dim CoLoc, ProdPath, DocPath, cs As String
        Dim I As Integer
        Dim SSiRs, VelvatixRs, StkRs, CustRs, ProdRs, PrCsgnRs, CsgnRs As DAO.Recordset
        Dim CustCode, Area, AREA1, Path, BillTo, PackSlip, Status, DateString As String
        Dim DueDate As Date
        Dim PackSlipNo As Long
        Dim ImageLocation As String
        Dim IRs As DAO.Recordset
        Dim MxRs As DAO.Recordset
        Dim VELVATIX As DAO.Database
        Dim Reference, PayRef As String
        Dim VelvatixDate As Date
        Dim Nett, TaxRateG As Double
        Dim GSTRate As Single
        Dim Tax As Double
        Dim TaxCode As Short
        Dim Good, Msg As String
        ' StkRs2 is the StkTrans table recordset that order lines are written through, looked up
        ' by UID.
        Dim StkRs2, VelvatixRs2, StkRs3 As DAO.Recordset
        Dim Items As Integer
        Dim Ord As Single
        Dim Part As Double
        Dim Pts As Single
        Dim pbo As DAO.Database
        Dim CoRs As DAO.Recordset
        Dim Pid, Pidx, VelvatixYN As String
        Dim UID As Long
        Dim DealerCode As String
        Dim Price As Double
        Dim PBSb As Database
        Dim velvatixDateB As Date
        Dim pbib As Database
        Dim VelvatixRsB, SsiRsb As Recordset
        Dim MxRsb As Recordset
        Dim Gst As Double
        Dim CustImage, ProdImage As String
        Dim ProdRec As Boolean
        Dim ProdRs2 As Recordset
        Dim TaxRateF As Single
        Dim StkRs4 As Recordset
        Dim TaxCd As Single
        Dim FreightNett, FreightTax, TotalNett As Double
        ' PartsA to PartsH add up the pre-tax Nett of the lines by tax code letter and become the
        ' header's TaxA to TaxH totals.
        Dim PartsA, PartsB, PartsC, PartsD, PartsE, PartsF, PartsG, PartsH As Double
        Dim Paid, Unpaid, Tendered, Chge As String
        Dim PartsLabour As String
        ' DeliveryCharge holds the running order total (pre-tax subtotal plus tax plus freight),
        ' recomputed after each saved line. Its value after the loop is written as the header
        ' Total.
        Dim DeliveryCharge As Double
        Dim BinNumber As String
        Dim OrderNo, X, EnteredFrom As String
        Dim Lne As Integer
        Dim ReturnStatus As String
        ' StkRs5 is a second recordset on StkTrans. It is used only to check whether an incoming
        ' line UID still exists when deciding whether to edit or add a COInv row.
        Dim StkRs5 As DAO.Recordset
        Dim GrossMargin, Profit, ItemNett, ItemTot As Double
        Dim CoRs1 As DAO.Recordset
        Dim StkRs1 As DAO.Recordset
        Dim i1, Cnt, batchNos As String
        Dim OrdDate As Date
        Dim Surcharge1, Temp As Double
        Dim Commrate As Single
        Dim GST1 As Single
        Dim VelvatixRs3 As Recordset
        Dim ProdCsgnRs As DAO.Recordset
        Dim CustOrdRs As DAO.Recordset
        Dim part1 As String
        Dim StsRs As Recordset
        Dim DueDateOrig As Date
        Dim Invrec As Boolean
        Dim oldDueDate As Date
        Dim Name, Add1, Add2, Add3, PCode As String
        Dim wsStrKs13 As Recordset
        Dim override As String

        Try
            ' A location starting with "./" is taken relative to the application's base directory,
            ' and forward slashes become backslashes. For example, "./data/co1" becomes the base
            ' directory followed by "data\co1".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A non-empty location with no backslash is read as a dotted path: each dot becomes a
            ' backslash, and a name with no dot gets a leading backslash. So "c.pbsvb" becomes
            ' "c\pbsvb" and "pbsvb" becomes "\pbsvb".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For I = 1 To Len(DBLocation)
                    If Mid(DBLocation, I, 1) = "." Then
                        Mid(DBLocation, I, 1) = "\"
                    End If
                Next
            End If

            ' An empty location falls back to the fixed folder c:\pbsvb. All three .Mdb files and
            ' the Store subfolder are looked for under whichever folder results.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            Dim stockDs As New DataTable
            ' The caller's DataSet must hold a "Stktrans" table with one row per order line.
            stockDs = ds.Tables("Stktrans")

            Dim velvatixDs As New DataTable
            ' Only the first row of "Pbstrans" is read. If that table is empty, the first Rows(0)
            ' access throws after BeginTrans, which the Catch block turns into a rollback and a
            ' "!" message.
            velvatixDs = ds.Tables("Pbstrans")

            ' Each .Mdb is opened shared and writable with the password in dbPwd. VELVATIX.Mdb
            ' supplies settings, customers, products, consignment stock and COInv, while PBO.Mdb
            ' holds the Pbstrans headers and StkTrans lines.
            VELVATIX = DBE.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            pbo = DBE.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
            VelvatixRs = VELVATIX.OpenRecordset("VELVATIXInfo")
            SSiRs = VELVATIX.OpenRecordset("Info")
            CustRs = VELVATIX.OpenRecordset("customer")
            ProdRs = VELVATIX.OpenRecordset("Product")
            VelvatixRs3 = pbo.OpenRecordset("Pbstrans")
            StkRs2 = pbo.OpenRecordset("StkTrans")
            CoRs = VELVATIX.OpenRecordset("CustGrph")
            ProdCsgnRs = VELVATIX.OpenRecordset("ProdGrph")
            CsgnRs = VELVATIX.OpenRecordset("ProdCsgn")
            IRs = VELVATIX.OpenRecordset("COInv")
            StkRs5 = pbo.OpenRecordset("StkTrans")

            ' DAO Seek works only on a table-type recordset after an Index is chosen, so every
            ' index is set here before any lookup. CsgnRs and IRs are searched with two and three
            ' keys below, so their indexes must span those fields.
            CsgnRs.Index = "Part"
            IRs.Index = "COPart"
            CustRs.Index = "CustCode"
            ProdRs.Index = "Part"
            VelvatixRs3.Index = "ID"
            StkRs2.Index = "UID"
            StkRs5.Index = "UID"
            CoRs.Index = "CustCode"
            ProdCsgnRs.Index = "Part"

            ' The Orders table of Online.Mdb receives a flat copy of each line of a non-open order
            ' further down.
            pbib = DBE.OpenDatabase(DBLocation & "\Online.Mdb", False, False, ";pwd=" & dbPwd)
            CoRs1 = pbib.OpenRecordset("Orders")

            ' The transaction is begun on the DBEngine itself, so edits to all three databases
            ' opened through it commit or roll back together.
            DBE.BeginTrans()
            ErrNo = -1

            ' The first row of VELVATIXInfo holds the tax settings. TaxRateG is the standard rate
            ' as a percentage, and GSTIncPrice says whether entered prices already include tax.
            ' TaxCode keeps that flag, and 0 means tax-exclusive pricing for the per-line SalesTax
            ' calculation.
            VelvatixRs.MoveFirst()

            'same as in initialisestock overload module
            GSTRate = Val(VelvatixRs.Fields("TaxRateG").Value & "")
            TaxCode = VelvatixRs.Fields("GSTIncPrice").Value
            'get data from order grid

            CustCode = velvatixDs.Rows(0)("CustCode")
            ' Header values are read once from row 0. PackSlip decides, for the rest of the
            ' method, between creating a new slip and rewriting an existing one.
            Pid = velvatixDs.Rows(0)("OrderNo")
            PackSlip = velvatixDs.Rows(0)("PackSlip")
            Status = velvatixDs.Rows(0)("Status")
            DueDate = velvatixDs.Rows(0)("DueDate")
            Area = velvatixDs.Rows(0)("Area")
            'if this pack slip does not exist - get a new one


            SSiRs.MoveFirst()
            ' The header date comes from the Info row's VelvatixDate, not the clock. Consignment
            ' tracking is on only when CsgnYN is set: AREA1 then names the default warehouse for
            ' orders with no Area, and an empty AREA1 skips every consignment update below.
            velvatixDateB = SSiRs.Fields("VelvatixDate").Value
            AREA1 = Trim(SSiRs.Fields("CsgnWH").Value & "")
            If SSiRs.Fields("CsgnYN").Value = False Then
                AREA1 = ""
            End If
            ' A PackSlip of zero or non-numeric text means a new order. The Info row's PackSlipNo
            ' and RecBatchNo counters are each incremented and saved inside the transaction, so a
            ' later rollback also undoes the numbers. For example, a stored PackSlipNo of 1041
            ' gives slip 1042.
            If Val(PackSlip) = 0 Then
                ' EditRec, AddNewRec and UpdateRec report failure by returning False. Each such
                ' failure is raised as an exception carrying the table name and errorMessage, and
                ' it ends in the Catch block's rollback.
                If EditRec(SSiRs) = False Then
                    Throw New System.Exception("Error-Edit " & SSiRs.Name & "-" & errorMessage)
                End If
                PackSlipNo = Val(SSiRs.Fields("PackSlipNo").Value & "") + 1
                SSiRs.Fields("PackSlipNo").Value = Trim(Str(PackSlipNo))
                BatchNo = Val(SSiRs.Fields("RecBatchNo").Value & "") + 1
                SSiRs.Fields("RecBatchNo").Value = Trim(Str(BatchNo))
                If UpdateRec(SSiRs) = False Then
                    Throw New System.Exception("Error-Update" & SSiRs.Name & "-" & errorMessage)
                End If
            Else
                ' An existing slip keeps its number, and its batch number is taken from the stored
                ' header further down.
                PackSlipNo = Val(PackSlip)
            End If

            ' DateString receives the XML of the whole DataSet. It is handed to StoreOrder with
            ' the path Store\<slip number>.XCO before the customer is checked.
            DateString = ds.GetXml()
            StoreOrder(DateString, DBLocation & "\Store\" & Trim(Str(PackSlipNo)) & ".XCO")

            ' The customer must exist in the customer table. Otherwise the transaction, including
            ' any counter increment, is rolled back and a "!" message is returned.
            CustRs.Seek("=", CustCode)
            If CustRs.NoMatch Then
                DBE.Rollback()
                Return "!Error - No Matching Customer - " & CustCode
            End If

            ' Headers are keyed by "CO" plus the slip number, so slip 1042 has ID "CO1042". An
            ' existing header is opened for edit and its BatchNo reused; a new slip gets a fresh
            ' header through AddNew. The header stays in edit or add mode until UpdateRec near the
            ' end, and all its fields are assigned in between.
            If Val(PackSlip) > 0 Then
                PayRef = "CO" & Trim(PackSlip)
                VelvatixRs3.Seek("=", PayRef)
                If VelvatixRs3.NoMatch Then
                    DBE.Rollback()
                    Return "!Error - No Matching Packing Slip - " & Trim(PackSlip)
                End If

                BatchNo = Val(VelvatixRs3.Fields("BatchNo").Value & "")

                If EditRec(VelvatixRs3) = False Then
                    Throw New System.Exception("Error-Edit " & VelvatixRs3.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(VelvatixRs3) = False Then

                    Throw New System.Exception("Error-AddNew " & VelvatixRs3.Name & "-" & errorMessage)
                End If
            End If


            'reverse the stock effect of this order if it already exists in the detail file
            'this is different from the total edit function because it exists in the comm file
            'only when it is payment in full - transactions DO however exist in the detail
            If Val(PackSlip) > 0 Then
                ' Before an existing slip is rewritten, every stored line with its ID is read back
                ' and its quantities are subtracted. The loop below can then add the new
                ' quantities without counting the old ones twice. Single quotes in the slip number
                ' are doubled to keep the SQL literal intact.
                Dim sql1 As String = "Select * from Stktrans where  ID='CO" & Replace(Trim(PackSlip), "'", "''") & "'"
                Dim stkrs1b = pbo.OpenRecordset(sql1)
                If StkRs1b.RecordCount > 0 Then
                    StkRs1b.MoveFirst()


                    While StkRs1b.EOF = False
                        part1 = Trim(StkRs1b.Fields("Part").Value & "")
                        ' The reversal uses the stored Supp quantity and Price, the same figures
                        ' the line loop adds. For a stored line of Supp 5 at Price 10, the product
                        ' loses 5 from CustOrdQty and 50 from CustOrdVal.
                        Ord = Val(StkRs1b.Fields("Supp").Value & "")

                        If part1 > "" Then
                            ProdRs.Seek("=", part1)
                            If ProdRs.NoMatch = False Then
                                If EditRec(ProdRs) = False Then
                                    Throw New System.Exception("Error-Edit " & ProdRs.Name & "-" & errorMessage)
                                End If
                                ProdRs.Fields("CustOrdQty").Value = Val(ProdRs.Fields("CustOrdQty").Value & "") - Ord
                                ProdRs.Fields("CustOrdVal").Value = Val(ProdRs.Fields("CustOrdVal").Value & "") - (Ord * Val(StkRs1b.Fields("Price").Value & ""))
                                ' LocalQty is recomputed as calcLocalQty less the updated
                                ' committed quantity. LocalVal is on-hand quantity times average
                                ' cost, so it does not move with committed orders.
                                ProdRs.Fields("LocalQty").Value = calcLocalQty(part1, ProdRs, SSiRs, CsgnRs) - (Val(ProdRs.Fields("CustOrdQty").Value & ""))
                                ProdRs.Fields("LocalVal").Value = Val(ProdRs.Fields("InStkQty").Value & "") * Val(ProdRs.Fields("AveCost").Value & "")


                                If UpdateRec(prodRs) = False Then
                                    Throw New System.Exception("Error-Update " & ProdRs.Name & "-" & errorMessage)
                                End If

                                ' With consignment on, the ProdCsgn row for the part and area is
                                ' adjusted the same way. An order with no Area is given the
                                ' default warehouse AREA1, and Area keeps that value for later
                                ' consignment lookups. A missing row is created with the part and
                                ' area so the adjustment has a record to land on.
                                If AREA1 > "" Then
                                    If Not Trim(Area) > "" Then
                                        Area = AREA1
                                    End If
                                    CsgnRs.Seek("=", part1, Area)
                                    If CsgnRs.NoMatch = False Then
                                        If EditRec(CsgnRs) = False Then
                                            Throw New System.Exception("Error-Edit " & CsgnRs.Name & "-" & errorMessage)
                                        End If
                                    Else
                                        If AddNewRec(CsgnRs) = False Then
                                            Throw New System.Exception("Error-AddNew " & CsgnRs.Name & "-" & errorMessage)
                                        End If
                                        CsgnRs.Fields("Part").Value = part1
                                        CsgnRs.Fields("Area").Value = Area
                                    End If
                                    If CsgnRs.NoMatch = False AndAlso EditRec(CsgnRs) = False Then
                                        Throw New System.Exception("Error-Edit " & CsgnRs.Name & "-" & errorMessage)
                                    End If
                                    ' A consignment row with no cost yet inherits the product's
                                    ' average and last cost, so its LocalVal is not computed from
                                    ' zero.
                                    If Val(CsgnRs.Fields("AveCost").Value & "") = 0 And Val(ProdRs.Fields("AveCost").Value & "") > 0 Then
                                        CsgnRs.Fields("AveCost").Value = Val(ProdRs.Fields("AveCost").Value & "")
                                    End If
                                    If Val(CsgnRs.Fields("LastCost").Value & "") = 0 And Val(ProdRs.Fields("LastCost").Value & "") > 0 Then
                                        CsgnRs.Fields("LastCost").Value = Val(ProdRs.Fields("LastCost").Value & "")
                                    End If
                                    CsgnRs.Fields("CustOrdQty").Value = Val(CsgnRs.Fields("CustOrdQty").Value & "") - Ord
                                    CsgnRs.Fields("CustOrdVal").Value = Val(CsgnRs.Fields("CustOrdVal").Value & "") - (Ord * Val(StkRs1b.Fields("Price").Value & ""))
                                    ' Consignment LocalQty is simply its own on-hand less
                                    ' committed quantity, unlike the product figure, which goes
                                    ' through calcLocalQty.
                                    CsgnRs.Fields("LocalQty").Value = Val(CsgnRs.Fields("InStkQty").Value & "") - Val(CsgnRs.Fields("CustOrdQty").Value & "")
                                    CsgnRs.Fields("LocalVal").Value = Val(CsgnRs.Fields("InStkQty").Value & "") * Val(CsgnRs.Fields("AveCost").Value & "")

                                    If UpdateRec(CsgnRs) = False Then
                                        Throw New System.Exception("Error-Update " & CsgnRs.Name & "-" & errorMessage)
                                    End If
                                End If
                            End If
                        End If
                        ' Each old line is marked with BatchNo 0. Lines rewritten by the loop
                        ' below get the current BatchNo again, and any still at 0 afterwards are
                        ' deleted; this is how lines dropped from the order disappear.
                        EditRec(StkRs1B)
                        StkRs1B.Fields("BatchNo").Value = 0
                        UpdateRec(StkRs1B)
                        StkRs1B.MoveNext()
                    End While
                End If
                StkRs1b.Close()
            End If


            ' Bill-to defaults to the ordering customer's code when the order leaves it blank.
            VelvatixRs3.Fields("CustCode").Value = CustCode

            If Trim(velvatixDs.Rows(0)("BillTo")) > "" Then
                VelvatixRs3.Fields("Billto").Value = velvatixDs.Rows(0)("BillTo")
            Else
                VelvatixRs3.Fields("Billto").Value = velvatixDs.Rows(0)("CustCode")
            End If


            ' Name and postal address lines overwrite the header only when supplied. On an
            ' existing slip, blank incoming values keep what was stored before.
            If velvatixDs.Rows(0)("Name") > "" Then
                VelvatixRs3.Fields("Name").Value = velvatixDs.Rows(0)("Name")
            End If

            If velvatixDs.Rows(0)("Address1") > "" Then
                VelvatixRs3.Fields("Address1").Value = velvatixDs.Rows(0)("Address1")
            End If

            If velvatixDs.Rows(0)("Address2") > "" Then
                VelvatixRs3.Fields("Address2").Value = velvatixDs.Rows(0)("Address2")
            End If

            If velvatixDs.Rows(0)("Address3") > "" Then
                VelvatixRs3.Fields("Address3").Value = velvatixDs.Rows(0)("Address3")
            End If

            ' The delivery name falls back to the customer's own name. Delivery address lines come
            ' from the order only when DelAd1 is filled; otherwise all three come from the
            ' customer record, with the postcode added to the third line.
            If velvatixDs.Rows(0)("DelName") > "" Then
                VelvatixRs3.Fields("DelNme").Value = velvatixDs.Rows(0)("DelName")
            Else
                If Trim(CustRs.Fields("Name").Value & " ") > "" Then
                    VelvatixRs3.Fields("DelNme").Value = Trim(CustRs.Fields("Name").Value & "")
                End If
            End If

            If velvatixDs.Rows(0)("DelAd1") > "" Then
                If velvatixDs.Rows(0)("DelAd1") > "" Then
                    VelvatixRs3.Fields("DelAd1").Value = velvatixDs.Rows(0)("DelAd1")
                End If
                If velvatixDs.Rows(0)("DelAd2") > "" Then
                    VelvatixRs3.Fields("DelAd2").Value = velvatixDs.Rows(0)("DelAd2")
                End If
                If velvatixDs.Rows(0)("DelAd3") > "" Then
                    VelvatixRs3.Fields("DelAd3").Value = velvatixDs.Rows(0)("DelAd3")
                End If
            Else
                If Trim(CustRs.Fields("Address1").Value & "") > "" Then
                    VelvatixRs3.Fields("DelAd1").Value = Trim(CustRs.Fields("Address1").Value & "")
                End If
                If Trim(CustRs.Fields("Address2").Value & "") > "" Then
                    VelvatixRs3.Fields("DelAd2").Value = Trim(CustRs.Fields("Address2").Value & "")
                End If
                If Trim(CustRs.Fields("Address3").Value & "") > "" Then
                    VelvatixRs3.Fields("DelAd3").Value = Trim(CustRs.Fields("Address3").Value & "") & " " & Trim(CustRs.Fields("PCode").Value & " ")
                End If
            End If


            ' Text values are cut with Left to the target field's Size so they fit the column.
            If velvatixDs.Rows(0)("OrderNo") > "" Then
                VelvatixRs3.Fields("OrderNo").Value = Left(velvatixDs.Rows(0)("OrderNo"), VelvatixRs3.Fields("OrderNo").Size)
            End If

            If Trim(CustRs.Fields("ABN").Value & "") > "" Then
                VelvatixRs3.Fields("ABN").Value = Left(Trim(CustRs.Fields("ABN").Value), CustRs.Fields("ABN").Size)
            End If
            VelvatixRs3.Fields("PackSlip").Value = Trim(Str(PackSlipNo))
            ' The ID with TrnType "CO" is the key that later edits, the reversal query and the
            ' stale-line delete all use to find this order.
            VelvatixRs3.Fields("ID").Value = "CO" & Trim(Str(PackSlipNo))
            VelvatixRs3.Fields("TrnType").Value = "CO"
            VelvatixRs3.Fields("InvNo").Value = Trim(Str(InvoiceNo))
            ' The marketing code is copied as EnterBy only when it sorts above "0" as text, so
            ' blank and "0" codes are skipped.
            If Trim(CustRs.Fields("MktCode").Value & "") > "0" Then
                VelvatixRs3.Fields("EnterBy").Value = Left(Trim(CustRs.Fields("MktCode").Value), VelvatixRs3.Fields("EnterBy").Size)
            End If

            If Trim(velvatixDs.Rows(0)("SalesMan")) > "" Then
                VelvatixRs3.Fields("SalesMan").Value = Left(velvatixDs.Rows(0)("SalesMan"), VelvatixRs3.Fields("SalesMan").Size)
            End If

            If IsDate(velvatixDs.Rows(0)("DueDate")) Then
                VelvatixRs3.Fields("DueDate").Value = velvatixDs.Rows(0)("DueDate")
            End If

            ' Date takes the working date read from Info, while VelvatixTime takes the actual
            ' clock time.
            VelvatixRs3.Fields("Date").Value = velvatixDateB

            If velvatixDs.Rows(0)("DueDate") > "" Then
                VelvatixRs3.Fields("ShipDate").Value = velvatixDs.Rows(0)("DueDate")
            End If
            VelvatixRs3.Fields("Source").Value = "ONLINE"
            VelvatixRs3.Fields("BatchNo").Value = Trim(Str(BatchNo))
            VelvatixRs3.Fields("VelvatixTime").Value = Now
            ' UserID is cut to 10 characters here, and Status keeps only its first letter.
            VelvatixRs3.Fields("UserID").Value = Left(velvatixDs.Rows(0)("UserID"), 10)        'security stuff/auditing & allocating a default area
            VelvatixRs3.Fields("Status").Value = Left(velvatixDs.Rows(0)("Status"), 1)

            ' Any status whose first letter is "O" marks the header reference OPEN. Every other
            ' status, including a blank one, marks it FINAL.
            If Left(Status, 1) = "O" Then
                VelvatixRs3.Fields("Reference").Value = "OPEN"
            Else
                VelvatixRs3.Fields("Reference").Value = "FINAL"
            End If


            If velvatixDs.Rows(0)("Area") > "" Then
                VelvatixRs3.Fields("Area").Value = velvatixDs.Rows(0)("Area")
            End If
            If velvatixDs.Rows(0)("Courier") > "" Then
                VelvatixRs3.Fields("Courier").Value = Left(velvatixDs.Rows(0)("Courier"), VelvatixRs3.Fields("Courier").Size)
            End If
            If velvatixDs.Rows(0)("ConNote") > "" Then
                VelvatixRs3.Fields("ConNote").Value = Left(velvatixDs.Rows(0)("ConNote"), VelvatixRs3.Fields("ConNote").Size)
            End If
            If velvatixDs.Rows(0)("Cartons") > "" Then
                VelvatixRs3.Fields("Cartons").Value = Left(velvatixDs.Rows(0)("Cartons"), VelvatixRs3.Fields("Cartons").Size)
            End If
            If velvatixDs.Rows(0)("Weight") > "" Then
                VelvatixRs3.Fields("Weight").Value = Left(velvatixDs.Rows(0)("Weight"), VelvatixRs3.Fields("Weight").Size)
            End If
            If velvatixDs.Rows(0)("Message") > "" Then
                VelvatixRs3.Fields("Message").Value = Left(velvatixDs.Rows(0)("Message"), VelvatixRs3.Fields("Message").Size)
            End If

            ' Freight arrives as one amount, and its tax seeds PakTax before the lines add theirs.
            ' With a 10% rate and freight of 20, the tax is 2 when prices exclude tax, or 20 / 1.1
            ' × 10 / 100 ≈ 1.82 when they include it.
            PakFreight = Val(velvatixDs.Rows(0)("Freight"))
            PartsA = 0
            PartsB = 0
            PartsC = 0
            PartsD = 0
            PartsE = 0
            PartsF = 0
            PartsG = 0
            PartsH = 0
            TotalNett = 0
            Part = 0
            PakTax = If(VelvatixRs.Fields("GSTIncPrice").Value = False, (PakFreight * GSTRate) / 100, (PakFreight / ((100 + GSTRate) / 100) * GSTRate) / 100)
            DeliveryCharge = 0

            Profit = 0

            Items = 0
            For PtsCount = 0 To stockDs.Rows.Count - 1
                'deal with parts
                part1 = Trim(stockDs.Rows(ptsCount)("Part"))
                ' A row is saved only when it has a non-zero Ord or Supp and its status is neither
                ' "DTS" nor "X". Skipped rows of an existing slip keep BatchNo 0 and are deleted
                ' after the loop. Items counts only the saved lines.
                If (Val(stockDs.Rows(ptsCount)("Ord")) <> 0 Or Val(stockDs.Rows(ptsCount)("Supp")) <> 0) And
                   (stockDs.Rows(ptsCount)("Status") <> "DTS" And stockDs.Rows(ptsCount)("Status") <> "X") Then
                    Items = Items + 1
                    ' A UID of 0 marks a line new to this slip, which gets a fresh StkTrans
                    ' record. Any other UID must still exist; if it does not, everything is rolled
                    ' back and the UID is reported.
                    If Val(stockDs.Rows(ptsCount)("UID")) = 0 Then    'new record
                        If AddNewRec(StkRs2) = False Then
                            Throw New System.Exception("Error-AddNew " & StkRs2.Name & "-" & errorMessage)
                        End If
                    Else
                        StkRs2.Seek("=", Val(stockDs.Rows(ptsCount)("UID")))
                        If StkRs2.NoMatch = True Then
                            DBE.Rollback()
                            Return "!Error - No Matching Packing Slip UID - " & Trim(Val(stockDs.Rows(ptsCount)("UID")))
                        End If

                        If EditRec(StkRs2) = False Then
                            Throw New System.Exception("Error-EditRec " & StkRs2.Name & "-" & errorMessage)
                        End If
                    End If
                    If velvatixDs.Rows(0)("OrderNo") > "" Then
                        StkRs2.Fields("OrderNo").Value = velvatixDs.Rows(0)("OrderNo")
                    End If

                    StkRs2.Fields("Reference").Value = CustCode
                    StkRs2.Fields("Source").Value = "ONLINE"
                    StkRs2.Fields("Status").Value = Left(Status, 1) 'have added 1st letter of type of order "Q" or "I" or "C" etc
                    ' lne stores the 1-based position in the incoming table, so skipped rows leave
                    ' gaps. COInv's Lne below stores the 0-based index instead.
                    StkRs2.Fields("lne").Value = ptsCount + 1

                    StkRs2.Fields("Part").Value = part1
                    StkRs2.Fields("Ord").Value = Val(stockDs.Rows(ptsCount)("Ord"))

                    StkRs2.Fields("Supp").Value = Val(stockDs.Rows(ptsCount)("Supp"))

                    If stockDs.Rows(ptsCount)("Description") > "0" Then
                        StkRs2.Fields("Desc").Value = Left(stockDs.Rows(ptsCount)("Description"), StkRs2.Fields("Desc").Size)
                    End If

                    If stockDs.Rows(ptsCount)("RefPart") > "0" Then
                        StkRs2.Fields("AltPart").Value = Left(stockDs.Rows(ptsCount)("RefPart"), StkRs2.Fields("AltPart").Size)
                    End If

                    StkRs2.Fields("Price").Value = Val(stockDs.Rows(ptsCount)("Price"))
                    StkRs2.Fields("RefPrice").Value = Val(stockDs.Rows(ptsCount)("RefPrice"))

                    ' Nett is the supplied quantity times the entered price; Ord is stored but not
                    ' priced. Supp 3 at 12.50 gives 37.50.
                    StkRs2.Fields("Nett").Value = Val(stockDs.Rows(ptsCount)("Supp")) * Val(stockDs.Rows(ptsCount)("Price"))

                    If Trim(stockDs.Rows(ptsCount)("Disc") & "") > "0" Then
                        StkRs2.Fields("Disc").Value = Trim(stockDs.Rows(ptsCount)("Disc") & "")
                    End If

                    ' TaxCd starts at the standard rate and is swapped for the F rate only for
                    ' F-coded products. Prices are stored in both tax-inclusive and pre-tax forms:
                    ' with a 10% rate, an exclusive price of 10 stores TaxPrice 11, and an
                    ' inclusive price of 11 stores PreTaxPrice 10. Nett is pre-tax in both modes,
                    ' so TotalNett is a pre-tax subtotal.
                    TaxCd = GSTRate
                    If VelvatixRs.Fields("GSTIncPrice").Value = False Then
                        StkRs2.Fields("TaxPrice").Value = Val(stockDs.Rows(ptsCount)("Price")) * ((100 + GSTRate) / 100)
                        StkRs2.Fields("PreTaxPrice").Value = Val(stockDs.Rows(ptsCount)("Price"))
                        Nett = StkRs2.Fields("Nett").Value
                        TotalNett = TotalNett + Val(StkRs2.Fields("Nett").Value & "")
                    Else    'amount includes tax
                        StkRs2.Fields("TaxPrice").Value = Val(stockDs.Rows(ptsCount)("Price"))
                        StkRs2.Fields("PreTaxPrice").Value = Val(stockDs.Rows(ptsCount)("Price")) / ((100 + GSTRate) / 100)
                        Nett = StkRs2.Fields("Nett").Value / ((100 + GSTRate) / 100)
                        TotalNett = TotalNett + StkRs2.Fields("Nett").Value / ((100 + GSTRate) / 100)
                    End If
                    StkRs2.Fields("DueDate").Value = velvatixDs.Rows(0)("DueDate")
                    StkRs2.Fields("ShipDate").Value = velvatixDs.Rows(0)("DueDate")
                    ' The current BatchNo is what keeps a rewritten line from being removed by the
                    ' BatchNo 0 delete after the loop. For that, the stored header's BatchNo must
                    ' not be 0.
                    StkRs2.Fields("BatchNo").Value = Trim(Str(BatchNo))

                    ' Lines default to tax code G, a product with its own TaxCode replaces it, and
                    ' F selects TaxRateF for this line. A part not found in Product keeps G, gets
                    ' no new Cost, SalesTax or Profit, and leaves product and consignment
                    ' quantities unchanged.
                    StkRs2.Fields("TaxCode").Value = "G"

                    If part1 > "" Then
                        ProdRs.Seek("=", part1)
                        If ProdRs.NoMatch = False Then

                            If ProdRs.Fields("TaxCode").Value > "" Then
                                StkRs2.Fields("TaxCode").Value = Trim(ProdRs.Fields("TaxCode").Value & "")
                            End If

                            'use the output tax rate by default - adjust later for input tax code
                            If StkRs2.Fields("TaxCode").Value = "F" Then
                                TaxCd = Val(VelvatixRs.Fields("TaxRateF").Value & "")
                            End If

                            StkRs2.Fields("Cost").Value = Val(ProdRs.Fields("AveCost").Value & "")

                            If Trim(ProdRs.Fields("Location").Value & "") > "" Then
                                StkRs2.Fields("Location").Value = Left(ProdRs.Fields("Location").Value & "", StkRs2.Fields("Location").Size)
                            End If
                            If Trim(ProdRs.Fields("GrpCode").Value & "") > "" Then
                                StkRs2.Fields("GrpCode").Value = Left(ProdRs.Fields("GrpCode").Value & "", StkRs2.Fields("GrpCode").Size)
                            End If
                            If Trim(ProdRs.Fields("SubGroup").Value & "") > "" Then
                                StkRs2.Fields("SubGroup").Value = Left(ProdRs.Fields("SubGroup").Value & "", StkRs2.Fields("SubGroup").Size)
                            End If
                            ' SalesTax is worked out from the line's stored Nett. It is added on
                            ' top when prices exclude tax, or taken out when they include it, and
                            ' in that case Profit also has the tax removed. With TaxCd 10 and an
                            ' inclusive Nett of 110, SalesTax is 110 / 1.1 × 10 / 100 = 10.
                            If TaxCode = 0 Then
                                StkRs2.Fields("SalesTax").Value = (StkRs2.Fields("Nett").Value * TaxCd) / 100
                                StkRs2.Fields("Profit").Value = StkRs2.Fields("Supp").Value * (StkRs2.Fields("Price").Value - StkRs2.Fields("Cost").Value)
                            Else
                                StkRs2.Fields("SalesTax").Value = ((StkRs2.Fields("Nett").Value / ((100 + TaxCd) / 100)) * TaxCd) / 100
                                StkRs2.Fields("Profit").Value = (StkRs2.Fields("Supp").Value * (StkRs2.Fields("Price").Value - StkRs2.Fields("Cost").Value)) - StkRs2.Fields("SalesTax").Value
                            End If
                            If EditRec(ProdRs) = False Then
                                Throw New System.Exception("Error-Edi " & ProdRs.Name & "-" & errorMessage)
                            End If
                            ' The line's supplied quantity and value are added to the product's
                            ' committed totals, mirroring the reversal above. The resulting free
                            ' quantity is copied onto the line as InStkQty.
                            ProdRs.Fields("CustOrdQty").Value = Val(ProdRs.Fields("CustOrdQty").Value & "") + Val(StkRs2.Fields("supp").Value & "")
                            ProdRs.Fields("CustOrdVal").Value = Val(ProdRs.Fields("CustOrdVal").Value & "") + (Val(StkRs2.Fields("Supp").Value & "") * Val(StkRs2.Fields("Price").Value & ""))
                            ProdRs.Fields("LocalQty").Value = calcLocalQty(part1, ProdRs, SSiRs, CsgnRs) - (Val(ProdRs.Fields("CustOrdQty").Value & ""))
                            ProdRs.Fields("LocalVal").Value = Val(ProdRs.Fields("InStkQty").Value & "") * Val(ProdRs.Fields("AveCost").Value & "")
                            StkRs2.Fields("InStkQty").Value = Val(ProdRs.Fields("LocalQty").Value & "")

                            If UpdateRec(ProdRs) = False Then
                                Throw New System.Exception("Error-Update " & ProdRs.Name & "-" & errorMessage)
                            End If

                            ' Consignment rows for the part and area get the same additions, and a
                            ' row is created when missing.
                            If AREA1 > "" Then
                                If Not Trim(Area) > "" Then
                                    Area = AREA1
                                End If
                                CsgnRs.Seek("=", part1, Area)
                                If CsgnRs.NoMatch = False Then
                                    If EditRec(CsgnRs) = False Then
                                        Throw New System.Exception("Error-Edit " & CsgnRs.Name & "-" & errorMessage)
                                    End If
                                Else
                                    If AddNewRec(CsgnRs) = False Then
                                        Throw New System.Exception("Error-AddNew " & CsgnRs.Name & "-" & errorMessage)
                                    End If
                                    CsgnRs.Fields("Part").Value = part1
                                    CsgnRs.Fields("Area").Value = Area
                                End If

                                If Val(CsgnRs.Fields("AveCost").Value & "") = 0 And Val(ProdRs.Fields("AveCost").Value & "") > 0 Then
                                    CsgnRs.Fields("AveCost").Value = Val(ProdRs.Fields("AveCost").Value & "")
                                End If
                                If Val(CsgnRs.Fields("LastCost").Value & "") = 0 And Val(ProdRs.Fields("LastCost").Value & "") > 0 Then
                                    CsgnRs.Fields("LastCost").Value = Val(ProdRs.Fields("LastCost").Value & "")
                                End If
                                CsgnRs.Fields("CustOrdQty").Value = Val(CsgnRs.Fields("CustOrdQty").Value & "") + Val(StkRs2.Fields("supp").Value & "")
                                CsgnRs.Fields("CustOrdVal").Value = Val(CsgnRs.Fields("CustOrdVal").Value & "") + (Val(StkRs2.Fields("Supp").Value & "") * Val(StkRs2.Fields("Price").Value & ""))
                                CsgnRs.Fields("LocalQty").Value = Val(CsgnRs.Fields("InStkQty").Value & "") - Val(CsgnRs.Fields("CustOrdQty").Value & "")
                                CsgnRs.Fields("LocalVal").Value = Val(CsgnRs.Fields("InStkQty").Value & "") * Val(CsgnRs.Fields("AveCost").Value & "")

                                If UpdateRec(CsgnRs) = False Then
                                    Throw New System.Exception("Error-Update" & CsgnRs.Name & "-" & errorMessage)
                                End If
                            End If
                        End If
                    End If
                    ' The line's final tax code chooses which of the eight buckets receives its
                    ' pre-tax Nett, and Part collects the same amount across all buckets.
                    PartsLabour = Trim(StkRs2.Fields("TaxCode").Value)

                    ' Codes that sort outside "A" to "H", including an empty code, are counted as
                    ' G.
                    If PartsLabour < "A" Or PartsLabour > "H" Then
                        PartsLabour = "G"
                    End If

                    If PartsLabour = "A" Then
                        PartsA = PartsA + Nett
                    End If
                    If PartsLabour = "B" Then
                        PartsB = PartsB + Nett
                    End If
                    If PartsLabour = "C" Then
                        PartsC = PartsC + Nett
                    End If
                    If PartsLabour = "D" Then
                        PartsD = PartsD + Nett
                    End If
                    If PartsLabour = "E" Then
                        PartsE = PartsE + Nett
                    End If
                    If PartsLabour = "F" Then
                        PartsF = PartsF + Nett
                    End If
                    If PartsLabour = "G" Then
                        PartsG = PartsG + Nett
                    End If
                    If PartsLabour = "H" Then
                        PartsH = PartsH + Nett
                    End If
                    'part part code
                    Part = Part + Nett
                    ' PartsLabour "P" marks every saved order line as a part line.
                    StkRs2.Fields("PartsLabour").Value = "P"
                    'get the totals and update the final record
                    Profit = Profit + Val(StkRs2.Fields("Profit").Value & "")
                    ' Each line's tax is added to PakTax with the same exclusive or inclusive
                    ' formula as freight, but using the line's TaxCd, so F-coded lines add tax at
                    ' the F rate.
                    If VelvatixRs.Fields("GSTIncPrice").Value = False Then
                        PakTax = PakTax + ((StkRs2.Fields("Nett").Value * TaxCd) / 100)
                    Else
                        PakTax = PakTax + ((StkRs2.Fields("Nett").Value / ((100 + TaxCd) / 100)) * TaxCd) / 100
                    End If

                    ' The total is refreshed after each line: a pre-tax subtotal of 100, tax of 12
                    ' and freight of 20 give 132. If no line is saved it stays 0, so the header
                    ' Total then leaves out the freight.
                    DeliveryCharge = TotalNett + PakTax + PakFreight

                    ' The line is tied to its header by the same "CO" ID and slip number, which
                    ' the reversal and delete queries match on.
                    StkRs2.Fields("ID").Value = "CO" & Trim(Str(PackSlipNo))
                    StkRs2.Fields("PackSlip").Value = Trim(Str(PackSlipNo))
                    StkRs2.Fields("TrnType").Value = "CO"
                    ' Hour records only the hour of the clock time when the line is saved.
                    StkRs2.Fields("Hour").Value = Hour(Now)

                    If Trim(velvatixDs.Rows(0)("UserID")) > "" Then
                        StkRs2.Fields("UserID").Value = Left(velvatixDs.Rows(0)("UserID"), StkRs2.Fields("UserID").Size)
                    End If

                    If Trim(velvatixDs.Rows(0)("SalesMan")) > "" Then
                        StkRs2.Fields("Salesman").Value = Left(velvatixDs.Rows(0)("Salesman"), 10)
                    End If

                    StkRs2.Fields("EnteredFrom").Value = "CO"

                    If velvatixDs.Rows(0)("Area") > "" Then
                        StkRs2.Fields("FromArea").Value = Left(velvatixDs.Rows(0)("Area"), StkRs2.Fields("FromArea").Size)
                    End If

                    ' For any status other than "open" (ignoring case), a flat copy of the line is
                    ' added to Orders each time the order is saved; this method never edits or
                    ' removes those rows. A status of just "O" is labelled OPEN on the header but
                    ' still writes these rows, since only the full word is compared here.
                    If LCase(Status) <> "open" Then
                        If AddNewRec(CoRs1) = False Then
                            Throw New System.Exception("Error-Update " & CoRs1.Name & "-" & errorMessage)
                        End If
                        CoRs1.Fields("CustCode").Value = CustCode
                        If Pid > "" Then
                            CoRs1.Fields("OrderNo").Value = Trim(Pid)
                        End If
                        Dim thePackslip = Trim(Str(PackSlipNo))
                        CoRs1.Fields("PackSlip").Value = thePackSlip
                        CoRs1.Fields("Date").Value = Now.Date
                        If part1 > "" Then
                            CoRs1.Fields("Part").Value = part1
                        End If

                        ' A description that is blank after trimming sorts below "!" and is left
                        ' unset. Other descriptions are cut to 120 characters.
                        If Trim(StkRs2.Fields("Desc").Value & " ") < "!" Then
                        Else
                            CoRs1.Fields("Description").Value =
                            Left(Trim(StkRs2.Fields("Desc").Value & " "), 120)
                        End If
                        CoRs1.Fields("Ord").Value = Val(StkRs2.Fields("Ord").Value & "")
                        CoRs1.Fields("Price").Value = Val(StkRs2.Fields("Price").Value & "")
                        CoRs1.Fields("Nett").Value = Val(StkRs2.Fields("Nett").Value & "")
                        If UpdateRec(CoRs1) = False Then
                            Throw New System.Exception("Error-Update " & CoRs1.Name & "-" & errorMessage)
                        End If
                    End If

                    If UpdateRec(StkRs2) = False Then
                        Throw New System.Exception("Error-Update " & StkRs2.Name & "-" & errorMessage)
                    End If
                    ' COInv rows are looked up by customer, slip and part. When a slip is
                    ' rewritten and the line has a UID, the row is edited if both the StkTrans
                    ' record and the COInv row are found. Otherwise, and always for new lines or
                    ' new slips, a new row is added.
                    If (Val(stockDs.Rows(ptsCount)("UID")) > 0 And Val(velvatixDs.Rows(0)("PackSlip")) > 0) Then
                        StkRs5.Seek("=", Val(stockDs.Rows(ptsCount)("UID")))
                        IRs.Seek("=", CustCode, Trim(Str(PackSlipNo)), Trim(stockDs.Rows(ptsCount)("Part")))
                        If StkRs5.NoMatch = True Or IRs.NoMatch Then
                            AddNewRec(IRs)
                        Else
                            EditRec(IRs)
                        End If
                    Else
                        AddNewRec(IRs)
                    End If
                    If velvatixDs.Rows(0)("CustCode") > "" Then
                        IRs.Fields("CustCode").Value = velvatixDs.Rows(0)("CustCode")
                    End If

                    ' PackSlip is written from the resolved slip number only when the incoming
                    ' header's PackSlip text is non-empty.
                    If velvatixDs.Rows(0)("PackSlip") > "" Then
                        IRs.Fields("PackSlip").Value = Trim(Str(PackSlipNo))
                    End If
                    If velvatixDs.Rows(0)("OrderNo") > "" Then
                        IRs.Fields("OrderNumber").Value = velvatixDs.Rows(0)("OrderNo")
                    End If
                    If stockDs.Rows(ptsCount)("Part") > "" Then
                        IRs.Fields("Part").Value = Trim(stockDs.Rows(ptsCount)("Part"))
                    End If
                    If stockDs.Rows(ptsCount)("Description") > "" Then
                        ' An asterisk is added to the description before it is cut to the field
                        ' size, so the asterisk survives only when the text is shorter than the
                        ' field.
                        IRs.Fields("Description").Value = Left(Trim(stockDs.Rows(ptsCount)("Description")) & "*", IRs.Fields("Description").Size)
                    End If
                    If stockDs.Rows(ptsCount)("RefPart") > "" Then
                        IRs.Fields("CustomerPart").Value = stockDs.Rows(ptsCount)("RefPart")
                    End If

                    ' DateOrdered takes the header's due date, read as a Date at the start.
                    If IsDate(DueDate) Then
                        IRs.Fields("DateOrdered").Value = DueDate
                    End If

                    ' COInv's quantity ordered is the supplied quantity Supp, the same figure that
                    ' was priced and committed above.
                    IRs.Fields("QtyOrdered").Value = Val(stockDs.Rows(ptsCount)("Supp") & "")
                    IRs.Fields("PriceOrdered").Value = Val(stockDs.Rows(ptsCount)("Price") & "")
                    IRs.Fields("Lne").Value = ptsCount
                    UpdateRec(IRs)

                End If
            Next

            ' After the loop, old lines of this slip still carrying BatchNo 0 were not rewritten,
            ' because they were removed from the order, zeroed, or marked DTS or X. They are
            ' deleted, so StkTrans keeps only the current lines.
            If Val(PackSlip) > 0 Then

                Dim sql1 As String = "Select * from Stktrans where  ID='CO" & Replace(Trim(PackSlip), "'", "''") & "' and BatchNo=0 "
                Dim stkrsBlank = pbo.OpenRecordset(sql1)
                If stkrsBlank.RecordCount > 0 Then
                    stkrsBlank.MoveFirst()


                    While stkrsBlank.EOF = False


                        DeleteRec(stkrsBlank)
                        stkrsBlank.MoveNext()
                    End While

                End If

                stkrsBlank.Close()

            End If
            ' Period and year come from the Info row's PeriodNo and YearNo.
            VelvatixRs3.Fields("Period").Value = Val(SSiRs.Fields("PeriodNo").Value & "")
            VelvatixRs3.Fields("Year").Value = Val(SSiRs.Fields("YearNo").Value & "")
            VelvatixRs3.Fields("EnteredFrom").Value = "CO"
            ' The header receives the totals built up in the loop. SubTotal is the pre-tax total,
            ' and COGS is SubTotal less Profit; for example, 100 less 30 gives 70.
            VelvatixRs3.Fields("TaxA").Value = PartsA
            VelvatixRs3.Fields("TaxB").Value = PartsB
            VelvatixRs3.Fields("TaxC").Value = PartsC
            VelvatixRs3.Fields("TaxD").Value = PartsD
            VelvatixRs3.Fields("TaxE").Value = PartsE
            VelvatixRs3.Fields("TaxF").Value = PartsF
            VelvatixRs3.Fields("TaxG").Value = PartsG
            VelvatixRs3.Fields("TaxH").Value = PartsH
            VelvatixRs3.Fields("Parts").Value = Part
            VelvatixRs3.Fields("Items").Value = Items
            VelvatixRs3.Fields("Profit").Value = Profit
            VelvatixRs3.Fields("SubTotal").Value = TotalNett
            VelvatixRs3.Fields("COGS").Value = TotalNett - Profit
            VelvatixRs3.Fields("Freight").Value = PakFreight
            ' GST and SalesTax both hold the same combined freight and line tax.
            VelvatixRs3.Fields("GST").Value = PakTax
            VelvatixRs3.Fields("SalesTax").Value = PakTax
            VelvatixRs3.Fields("Total").Value = DeliveryCharge
            VelvatixRs3.Fields("Paid").Value = Val(velvatixDs.Rows(0)("Paid"))
            VelvatixRs3.Fields("Tendered").Value = Val(velvatixDs.Rows(0)("Tendered"))
            VelvatixRs3.Fields("Change").Value = Val(velvatixDs.Rows(0)("Change"))
            ' Unpaid is Total less Paid, so with a Total of 132 and Paid of 50 it is 82. Tendered
            ' and Change are stored as given.
            VelvatixRs3.Fields("Unpaid").Value = VelvatixRs3.Fields("Total").Value - VelvatixRs3.Fields("Paid").Value
            If velvatixDs.Rows(0)("InvoicedBy") > "" Then
                VelvatixRs3.Fields("InvoicedBy").Value = Left(velvatixDs.Rows(0)("InvoicedBy"), VelvatixRs3.Fields("InvoicedBy").Size)
            End If
            If velvatixDs.Rows(0)("PackedBy") > "" Then
                VelvatixRs3.Fields("PackedBy").Value = Left(velvatixDs.Rows(0)("PackedBy"), VelvatixRs3.Fields("PackedBy").Size)
            End If
            If velvatixDs.Rows(0)("CheckedBy") > "" Then
                VelvatixRs3.Fields("CheckedBy").Value = Left(velvatixDs.Rows(0)("CheckedBy"), VelvatixRs3.Fields("CheckedBy").Size)
            End If
            If velvatixDs.Rows(0)("GLCode") > "" Then
                VelvatixRs3.Fields("GLCode").Value = velvatixDs.Rows(0)("GLCode")
            End If
            If velvatixDs.Rows(0)("DeptCode") > "" Then
                VelvatixRs3.Fields("DeptCode").Value = velvatixDs.Rows(0)("DeptCode")
            End If
            If velvatixDs.Rows(0)("PayDays") > "" Then
                VelvatixRs3.Fields("PayDays").Value = velvatixDs.Rows(0)("PayDays")
            End If

            If IsDate(velvatixDs.Rows(0)("PayDate")) Then
                VelvatixRs3.Fields("PayDate").Value = velvatixDs.Rows(0)("PayDate")
            End If

            ' Commission and cash-discount figures are copied only when positive, so zero or
            ' negative values leave any stored ones unchanged.
            If Val(velvatixDs.Rows(0)("CommRate")) > 0 Then
                VelvatixRs3.Fields("CommRate").Value = velvatixDs.Rows(0)("CommRate")
            End If

            If Val(velvatixDs.Rows(0)("CommAmount")) > 0 Then
                VelvatixRs3.Fields("CommAmount").Value = velvatixDs.Rows(0)("CommAmount")
            End If

            If Val(velvatixDs.Rows(0)("CashDiscRate")) > 0 Then
                VelvatixRs3.Fields("CashDiscRate").Value = velvatixDs.Rows(0)("CashDiscRate")
            End If

            If Val(velvatixDs.Rows(0)("CashDiscAmount")) > 0 Then
                VelvatixRs3.Fields("CashDiscAmount").Value = velvatixDs.Rows(0)("CashDiscAmount")
            End If

            ' The header is saved last, after every line, so all the line totals are in place when
            ' it is written.
            If UpdateRec(VelvatixRs3) = False Then
                Throw New System.Exception("Error-Update " & VelvatixRs3.Name & "-" & errorMessage)
            End If

            ' The commit makes the changes in all three databases permanent at once. The
            ' recordsets and databases are closed only on this success path.
            DBE.CommitTrans()

            VelvatixRs.Close()
            SSiRs.Close()
            CustRs.Close()
            ProdRs.Close()
            VelvatixRs3.Close()
            StkRs2.Close()
            CoRs.Close()
            ProdCsgnRs.Close()
            CsgnRs.Close()
            IRs.Close()
            StkRs5.Close()
            VELVATIX.Close()
            pbo.Close()
            CoRs1.Close()
            pbib.Close()

            ' Success returns the slip number as plain text, while every failure string starts
            ' with "!", so a leading "!" marks a failure.
            Return Trim(Str(PackSlipNo))

        Catch ex As Exception
            ' The rollback runs only after BeginTrans has happened. Any exception, including the
            ' EditRec, AddNewRec and UpdateRec failures raised above, ends here and returns its
            ' message prefixed with "!".
            If ErrNo = -1 Then
                DBE.Rollback()
            End If
            Return "!" & ex.Message
        End Try

    End Function
End Class

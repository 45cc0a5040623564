Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports System.Math


Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region "SUPPLIER ORDER"

    ''' <summary>
    ''' Records a supplier order sent as delimited text. The order header is added to or rewritten
    ''' in Pbstrans of PBO.Mdb, and its lines go to StkTrans. On-order quantity and value are moved
    ''' on Product, and on the area's ProdCsgn row when consignment is on, both in VELVATIX.Mdb.
    ''' Each line is also logged in SOInv. All writes share one DAO transaction on DBS. The result
    ''' is the order number as text, an "Error - ..." message after a rollback when a supplier,
    ''' order or line UID is not found, or "!" and the exception message.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateSupplierOrderDX(ByVal ds As String, ByVal DBLocation As String) As String
        Dim BatchNo, NewInvNumber As Long
        Dim HaveBegun As Integer
        Dim DBS As New DAO.DBEngine
        ' HaveBegun becomes -1 only once BeginTrans has run, so the Catch rolls back only a
        ' transaction that exists.
        HaveBegun = 0

        ' With an empty payload, a built-in sample order and a fixed folder are used instead of
        ' the caller's values.
        If ds = "" Then
            ds = "UID~_SuppCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode~|0~_517~_517 ~_Test Company~_12 Example Street~_Sampletown~_VIC 3999~_Test Company~_SAMPLE AVENUE SAMPLETOWN~_ .~_ .  ~_.~_TEST~_24/Aug/2007~_.~_SM~_.~_.~_.~_.~_.~_6.90~_12.90~_1.98~_21.78~_.~_Final~_USR~EXT~_0~_.~_0~_0~_.~_.~_.~_.~_.~_.~_.~_.~_.~_.~_~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_A1001~_ ~_Cut Off Disc For Ar2300 {5}  ~_0~_1~_1~_6.90  ~_. ~_6.90  ~_6.90  ~_ "
            DBLocation = "d:\freetime"
        End If

        Dim strResult, Area As String
        Dim Jhj As Integer
        Dim rsProdC As DAO.Recordset
        Dim Doubt, LanE, KDataSet As String
        Dim StrArraySY() As String
        Dim FromDate As Date
        Dim KTerms As String
        Dim Freight, SalesTax As Double
        Dim TaxStatus As Short
        Dim RInvNumber As String
        Dim Pbsinfo As DAO.Recordset
        Dim CritTotal As Integer
        Dim NetPrice As Double
        Dim OldPart As String
        Dim RecAlloted As Single
        Dim ROrdNumber As Long
        Dim velvatixCode, Part As String
        Dim ExGstTotal As Double
        Dim DaOffice As DAO.Database
        Dim VelvatixDate As Date
        Dim FromData As DAO.Database
        Dim rsFrCode, rsVelvatix As DAO.Recordset
        Dim PGraf As DAO.Recordset
        Dim Gst As Single
        Dim Prod As DAO.Recordset
        Dim GrossProfit As Double
        Dim Jpat As Integer
        Dim rsPsupp, rsUs, RtnStk As DAO.Recordset
        Dim OwnLine As Boolean
        Dim FieldSep, RowSep, TableSep, TaxCd As String
        Dim Stt As DAO.Recordset
        Dim NSaleSG As Double
        Dim SuppCode As String
        Dim OnLineDataset As DataSet
        Dim Supplier As DAO.Recordset
        Dim Taxa, Taxb, Taxc, Taxd, Taxe, Taxf, Taxg, Taxh As Double
        Dim PrimePrice As Single
        Dim ExGstPrice As Double
        Dim TaxCode As String

        Try
            KDataSet = ds
            ' A location starting with "./" is resolved under the application's base directory,
            ' with "/" turned into "\". For example, "./data/shop" becomes BaseDirectory &
            ' "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location with no backslash is read as a dotted path, and each "." is replaced in
            ' place by "\". For example, "c.pbs" gives "c\pbs". A name with no dot gets a leading
            ' "\", so "shop" gives "\shop".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For Jhj = 1 To Len(DBLocation)
                    If Mid$(DBLocation, Jhj, 1) = "." Then Mid(DBLocation, Jhj, 1) = "\"
                Next Jhj
            End If

            ' An empty location defaults to c:\pbsvb, where VELVATIX.Mdb and PBO.Mdb are opened.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Every "^" in the payload becomes "&" before parsing. KDataSet keeps the text as
            ' received, and that is what gets saved to the .XSO file.
            ds = ds.Replace("^", "&")

            ' The two-character markers become single characters, because String.Split is given
            ' one Char. "~~" is replaced first, so a run like "~~_" splits as a table break
            ' followed by "_" rather than as "~" and a field break.
            TableSep = Chr(149)
            FieldSep = Chr(151)
            RowSep = Chr(155)
            ds = ds.Replace("~~", TableSep)
            ds = ds.Replace("~_", FieldSep)
            ds = ds.Replace("~|", RowSep)

            ' Table 0 holds the header and table 1 the lines. A payload with fewer than two tables
            ' makes the indexing throw, and that ends in the "!" result.
            StrArraySY = ds.Split(CChar(TableSep))
            LanE = StrArraySY(0)
            KTerms = StrArraySY(1)

            'Sets up a dataset for the order, if the field is added in table then also add that field here
            Dim dtOrderHeader As New DataTable
            ''Sets up a dataset for the item details or line
            ''Here all the fields of stkTrans table is used
            Dim dtOrderDetail As New DataTable

            dtOrderDetail = fnCreateDataTable(KTerms)
            dtOrderDetail.TableName = "Stktrans"

            dtOrderHeader = fnCreateDataTable(LanE)
            dtOrderHeader.TableName = "Pbstrans"

            'To debug, save the incoming stream of data to the file
            Dim storeOrderPath As String = DBLocation & "\Store\" & dtOrderHeader.Rows(0).Item("SuppCode") & ".XSO"
            ' The raw order is saved as Store\<SuppCode>.XSO only when the resolved path stays
            ' inside the Store folder. A SuppCode that resolves outside that folder, for example
            ' through "..\", skips the save.
            If IsPathWithinFolder(storeOrderPath, DBLocation & "\Store\") Then
                StoreOrder(KDataSet, storeOrderPath)
            End If

            OnLineDataset = New DataSet("SupplierOrder")

            OnLineDataset.Tables.Add(dtOrderHeader)
            OnLineDataset.Tables.Add(dtOrderDetail)

            ' Both databases are opened through the default workspace of DBS with the shared
            ' password. The single BeginTrans on DBS therefore spans writes to both files.
            FromData = DBS.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            DaOffice = DBS.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

            rsFrCode = FromData.OpenRecordset("VELVATIXInfo")
            Pbsinfo = FromData.OpenRecordset("Info")
            Supplier = FromData.OpenRecordset("Supplier")
            Prod = FromData.OpenRecordset("Product")

            rsVelvatix = DaOffice.OpenRecordset("Pbstrans")
            Stt = DaOffice.OpenRecordset("StkTrans")
            rsPsupp = FromData.OpenRecordset("SupptGrph")
            PGraf = FromData.OpenRecordset("ProdGrph")
            rsProdC = FromData.OpenRecordset("ProdCsgn")
            rsUs = FromData.OpenRecordset("SOInv")
            ' RtnStk is a second cursor on StkTrans. It looks up a line by UID without moving Stt,
            ' which holds the line being edited.
            RtnStk = DaOffice.OpenRecordset("StkTrans")
            ' Seek on these table recordsets needs an index. ProdCsgn is sought by part and area,
            ' SOInv by supplier, order number and part, and Pbstrans by ID.
            rsProdC.Index = "Part"
            Supplier.Index = "SuppCode"
            Prod.Index = "Part"
            rsVelvatix.Index = "ID"
            Stt.Index = "UID"
            RtnStk.Index = "UID"
            rsPsupp.Index = "SuppCode"
            PGraf.Index = "Part"
            rsUs.Index = "SOPart"

            DBS.BeginTrans()
            HaveBegun = -1

            rsFrCode.MoveFirst()
            ' TaxRateG is a percentage, so a rate of 10 gives the factor (100 + 10) / 100 = 1.1
            ' used in the line price conversions.
            Gst = Val(rsFrCode.Fields("TaxRateG").Value & "")
            TaxStatus = rsFrCode.Fields("GSTIncPrice").Value

            SuppCode = dtOrderHeader.Rows(0).Item("SuppCode")
            ROrdNumber = Val(dtOrderHeader.Rows(0).Item("OrderNo"))
            velvatixCode = dtOrderHeader.Rows(0).Item("OrderNo")
            TaxCd = dtOrderHeader.Rows(0).Item("Status")

            ' A DueDate that cannot convert to Date throws here and ends in the "!" result.
            FromDate = dtOrderHeader.Rows(0).Item("DueDate")

            Area = dtOrderHeader.Rows(0).Item("Area")

            Pbsinfo.MoveFirst()
            VelvatixDate = Pbsinfo.Fields("VelvatixDate").Value

            ' Doubt holds the consignment warehouse code, and it is blank when consignment is off.
            ' It decides whether the per-area ProdCsgn rows are updated along with Product.
            Doubt = Trim$(Pbsinfo.Fields("CsgnWH").Value & "")
            If Pbsinfo.Fields("CsgnYN").Value = False Then Doubt = ""

            ' An order number of 0 means a new order. The next number is Info.OrderNo + 1 and
            ' RecBatchNo is bumped; both are written back inside the transaction. For example, an
            ' OrderNo of "41" gives order 42.
            If ROrdNumber = 0 Then          'added for issue 0000539
                If EditRec(Pbsinfo) = False Then
                    Throw New Exception("Error-Edit " + Pbsinfo.Name + "-" + errorMessage)
                End If
                ROrdNumber = Val(Pbsinfo.Fields("OrderNo").Value & "") + 1
                Pbsinfo.Fields("OrderNo").Value = Trim$(Str$(ROrdNumber))
                BatchNo = Val(Pbsinfo.Fields("RecBatchNo").Value & "") + 1
                Pbsinfo.Fields("RecBatchNo").Value = Trim$(Str$(BatchNo))
                If UpdateRec(Pbsinfo) = False Then
                    Throw New Exception("Error-Update " + Pbsinfo.Name + "-" + errorMessage)
                End If
            Else
                ROrdNumber = Val(velvatixCode)
            End If
            ' End issue 0000539 
            Supplier.Seek("=", SuppCode)
            If Supplier.NoMatch Then
                DBS.Rollback()
                strResult = "Error - No Matching Supplier - " & SuppCode
                ' Exit Try leaves the block without reaching the Catch, so the rollback is done
                ' just before it, and strResult carries the message to the Return.
                Exit Try
            End If

            ' A nonzero sent order number must match an existing "SO" header, which is then edited
            ' in place and keeps its BatchNo. New orders, whose velvatixCode is still "0", get a
            ' fresh header row.
            If Val(velvatixCode) > 0 Then
                RInvNumber = "SO" & Trim(velvatixCode)
                rsVelvatix.Seek("=", RInvNumber)
                If rsVelvatix.NoMatch Then                               'Issue 0000597
                    DBS.Rollback()
                    strResult = "Error - No Matching OrderNumber Slip - " & Trim(velvatixCode)
                    Exit Try
                End If
                BatchNo = Val(rsVelvatix.Fields("BatchNo").Value & "")

                If EditRec(rsVelvatix) = False Then
                    Throw New Exception("Error-Edit " + rsVelvatix.Name + "-" + errorMessage)
                End If
            Else
                If AddNewRec(rsVelvatix) = False Then
                    Throw New Exception("Error-AddNew " + rsVelvatix.Name + "-" + errorMessage)
                End If
            End If

            ' Before the sent lines are applied, every stored line of the order has its Supp taken
            ' back off the on-order totals, and its BatchNo is set to 0. For example, 3 at 6.90
            ' removes 3 units and 20.70 of value. Lines written by the loop below carry the
            ' header's BatchNo. Rows still at 0 afterwards are deleted, so the totals end up
            ' reflecting only the lines sent this time.
            If Val(velvatixCode) > 0 Then
                'Issue 0000904: all lines of the order, whatever their TrnType
                Dim stkOrderQuery As String = "PARAMETERS pOrderID Text; Select * from Stktrans where  ID=[pOrderID]"
                Dim qdStk As DAO.QueryDef = DaOffice.CreateQueryDef("", stkOrderQuery)
                qdStk.Parameters("pOrderID").Value = "SO" & Trim$(velvatixCode)
                Dim rsStk As DAO.Recordset = qdStk.OpenRecordset()

                If rsStk.RecordCount > 0 Then
                    rsStk.MoveFirst()
                    While rsStk.EOF = False
                        OldPart = Trim$(rsStk.Fields("Part").Value & "")
                        RecAlloted = Val(rsStk.Fields("Supp").Value & "")
                        If OldPart > "" Then
                            Prod.Seek("=", OldPart)
                            If Prod.NoMatch = False Then
                                If EditRec(Prod) = False Then
                                    Throw New Exception("Error-Edit " + Prod.Name + "-" + errorMessage)
                                End If

                                Prod.Fields("SuppOrdQty").Value = Val(Prod.Fields("SuppOrdQty").Value & "") - RecAlloted
                                Prod.Fields("SuppOrdVal").Value = Val(Prod.Fields("SuppOrdVal").Value & "") - (RecAlloted * Val(rsStk.Fields("Price").Value & ""))
                                If UpdateRec(Prod) = False Then
                                    Throw New Exception("Error-Update " + Prod.Name + "-" + errorMessage)
                                End If
                                If Doubt > "" Then
                                    rsProdC.Seek("=", OldPart, Area)
                                    If rsProdC.NoMatch = False Then
                                        If EditRec(rsProdC) = False Then
                                            Throw New Exception("Error-Edit " + rsProdC.Name + "-" + errorMessage)
                                        End If
                                    Else
                                        If AddNewRec(rsProdC) = False Then
                                            Throw New Exception("Error-AddNew " + rsProdC.Name + "-" + errorMessage)
                                        End If
                                        rsProdC.Fields("Part").Value = OldPart
                                        rsProdC.Fields("Area").Value = Area
                                    End If
                                    ' A newly added area row starts without costs, so it takes
                                    ' AveCost and LastCost from Product when it has none and
                                    ' Product has a positive one.
                                    If Val(rsProdC.Fields("AveCost").Value & "") = 0 And Val(Prod.Fields("AveCost").Value & "") > 0 Then
                                        rsProdC.Fields("AveCost").Value = Val(Prod.Fields("AveCost").Value & "")
                                    End If
                                    If Val(rsProdC.Fields("LastCost").Value & "") = 0 And Val(Prod.Fields("LastCost").Value & "") > 0 Then
                                        rsProdC.Fields("LastCost").Value = Val(Prod.Fields("LastCost").Value & "")
                                    End If
                                    rsProdC.Fields("SuppOrdQty").Value = Val(rsProdC.Fields("SuppOrdQty").Value & "") - RecAlloted
                                    rsProdC.Fields("SuppOrdVal").Value = Val(rsProdC.Fields("SuppOrdVal").Value & "") - (RecAlloted * Val(rsStk.Fields("Price").Value & ""))

                                    If UpdateRec(rsProdC) = False Then
                                        Throw New Exception("Error-Update " + rsProdC.Name + "-" + errorMessage)
                                    End If
                                End If
                            End If
                        End If

                        ' The results of EditRec and UpdateRec are not checked here, unlike the
                        ' other writes.
                        EditRec(rsStk)
                        rsStk.Fields("BatchNo").Value = 0
                        UpdateRec(rsStk)

                        rsStk.MoveNext()
                    End While
                End If
                rsStk.Close()
                qdStk.Close()

            End If


            rsVelvatix.Fields("SuppCode").Value = SuppCode

            ' A blank BillTo falls back to the supplier code.
            If Trim$(dtOrderHeader.Rows(0).Item("BillTo")) > "" Then
                rsVelvatix.Fields("Billto").Value = dtOrderHeader.Rows(0).Item("BillTo")
            Else
                rsVelvatix.Fields("Billto").Value = dtOrderHeader.Rows(0).Item("SuppCode")
            End If
            ' Header text is overwritten only when a value is sent, so an edited order keeps its
            ' earlier values where the payload is blank.
            If dtOrderHeader.Rows(0).Item("Name") > "" Then rsVelvatix.Fields("Name").Value = dtOrderHeader.Rows(0).Item("Name")
            If dtOrderHeader.Rows(0).Item("Address1") > "" Then rsVelvatix.Fields("Address1").Value = dtOrderHeader.Rows(0).Item("Address1")
            If dtOrderHeader.Rows(0).Item("Address2") > "" Then rsVelvatix.Fields("Address2").Value = dtOrderHeader.Rows(0).Item("Address2")
            If dtOrderHeader.Rows(0).Item("Address3") > "" Then rsVelvatix.Fields("Address3").Value = dtOrderHeader.Rows(0).Item("Address3")
            ' When no delivery name or first delivery line is sent, the supplier's own name and
            ' address are used, with the postcode appended to the third line.
            If dtOrderHeader.Rows(0).Item("DelName") > "" Then
                rsVelvatix.Fields("DelNme").Value = dtOrderHeader.Rows(0).Item("DelName")
            Else
                If Trim$(Supplier.Fields("Name").Value & " ") > "" Then rsVelvatix.Fields("DelNme").Value = Trim$(Supplier.Fields("Name").Value & "")
            End If

            If dtOrderHeader.Rows(0).Item("DelAd1") > "" Then
                If dtOrderHeader.Rows(0).Item("DelAd1") > "" Then rsVelvatix.Fields("DelAd1").Value = dtOrderHeader.Rows(0).Item("DelAd1")
                If dtOrderHeader.Rows(0).Item("DelAd2") > "" Then rsVelvatix.Fields("DelAd2").Value = dtOrderHeader.Rows(0).Item("DelAd2")
                If dtOrderHeader.Rows(0).Item("DelAd3") > "" Then rsVelvatix.Fields("DelAd3").Value = dtOrderHeader.Rows(0).Item("DelAd3")
            Else
                If Trim$(Supplier.Fields("Address1").Value & "") > "" Then rsVelvatix.Fields("DelAd1").Value = Trim$(Supplier.Fields("Address1").Value & "")
                If Trim$(Supplier.Fields("Address2").Value & "") > "" Then rsVelvatix.Fields("DelAd2").Value = Trim$(Supplier.Fields("Address2").Value & "")
                If Trim$(Supplier.Fields("Address3").Value & "") > "" Then
                    rsVelvatix.Fields("DelAd3").Value = Trim$(Supplier.Fields("Address3").Value & "") & " " & Trim$(Supplier.Fields("PCode").Value & " ")
                End If
            End If

            If dtOrderHeader.Rows(0).Item("OrderNo") > "" Then 'issue no 206
                rsVelvatix.Fields("OrderNo").Value = Left(dtOrderHeader.Rows(0).Item("OrderNo"), rsVelvatix.Fields("OrderNo").Size)
            End If

            ' The length cut uses the size of the source ABN column.
            If Trim$(Supplier.Fields("ABN").Value & "") > "" Then rsVelvatix.Fields("ABN").Value = Left(Trim$(Supplier.Fields("ABN").Value), Supplier.Fields("ABN").Size)

            ' Whatever OrderNo text was copied above, the final value is the resolved order
            ' number. Str$ adds a leading space for non-negative numbers and Trim$ removes it.
            rsVelvatix.Fields("OrderNo").Value = Trim$(Str$(ROrdNumber))
            ' "SO" plus the number is the key that the header Seek, the line query and the delete
            ' query all match on.
            rsVelvatix.Fields("ID").Value = "SO" & Trim$(Str$(ROrdNumber))
            rsVelvatix.Fields("TrnType").Value = "SO"
            rsVelvatix.Fields("InvNo").Value = Trim$(Str$(NewInvNumber))


            If IsDate(dtOrderHeader.Rows(0).Item("DueDate")) = True Then
                rsVelvatix.Fields("DueDate").Value = dtOrderHeader.Rows(0).Item("DueDate")
            End If
            rsVelvatix.Fields("Date").Value = VelvatixDate
            ' Begin issue 0000464
            If dtOrderHeader.Rows(0).Item("DueDate") > "" Then
                rsVelvatix.Fields("ShipDate").Value = dtOrderHeader.Rows(0).Item("DueDate")

            End If
            ' End issue 0000464
            rsVelvatix.Fields("Source").Value = "ONLINE"
            rsVelvatix.Fields("BatchNo").Value = Trim$(Str$(BatchNo))
            rsVelvatix.Fields("VelvatixTime").Value = Now
            rsVelvatix.Fields("UserID").Value = Left(dtOrderHeader.Rows(0).Item("UserID"), 10)
            ' Only the first character of Status is stored. A Status beginning with "O" marks the
            ' reference OPEN, and anything else marks it FINAL, so "Final" gives "F" and FINAL.
            rsVelvatix.Fields("Status").Value = Left(dtOrderHeader.Rows(0).Item("Status"), 1)
            If Left(TaxCd, 1) = "O" Then
                rsVelvatix.Fields("Reference").Value = "OPEN"
            Else
                rsVelvatix.Fields("Reference").Value = "FINAL"
            End If

            If dtOrderHeader.Rows(0).Item("Area") > "" Then rsVelvatix.Fields("Area").Value = dtOrderHeader.Rows(0).Item("Area")
            ' Each text is cut to its column's defined size with Left so that the assignment fits
            ' the field.
            If dtOrderHeader.Rows(0).Item("Courier") > "" Then rsVelvatix.Fields("Courier").Value = Left(dtOrderHeader.Rows(0).Item("Courier"), rsVelvatix.Fields("Courier").Size)

            If dtOrderHeader.Rows(0).Item("ConNote") > "" Then rsVelvatix.Fields("ConNote").Value = Left(dtOrderHeader.Rows(0).Item("ConNote"), rsVelvatix.Fields("ConNote").Size)
            If dtOrderHeader.Rows(0).Item("Cartons") > "" Then rsVelvatix.Fields("Cartons").Value = Left(dtOrderHeader.Rows(0).Item("Cartons"), rsVelvatix.Fields("Cartons").Size)
            If dtOrderHeader.Rows(0).Item("Weight") > "" Then rsVelvatix.Fields("Weight").Value = Left(dtOrderHeader.Rows(0).Item("Weight"), rsVelvatix.Fields("Weight").Size)
            If dtOrderHeader.Rows(0).Item("Message") > "" Then rsVelvatix.Fields("Message").Value = Left(dtOrderHeader.Rows(0).Item("Message"), rsVelvatix.Fields("Message").Size)

            Freight = Val(dtOrderHeader.Rows(0).Item("Freight"))
            ' The eight tax buckets and the running totals start at zero for this order's lines.
            Taxa = 0 : Taxb = 0 : Taxc = 0 : Taxd = 0 : Taxe = 0 : Taxf = 0 : Taxg = 0 : Taxh = 0
            NSaleSG = 0
            ExGstTotal = 0
            SalesTax = 0
            ExGstPrice = 0
            GrossProfit = 0
            CritTotal = 0

            ' Issue 0000354
            For Jpat = 0 To dtOrderDetail.Rows.Count - 1
                Part = Trim$(dtOrderDetail.Rows(Jpat).Item("Part"))
                CritTotal = CritTotal + 1
                ' A line UID of 0 adds a new StkTrans row. Any other UID must already exist,
                ' otherwise the whole order is rolled back and the missing UID is reported.
                If Val(dtOrderDetail.Rows(Jpat).Item("UID")) = 0 Then
                    If AddNewRec(Stt) = False Then
                        Throw New Exception("Error-AddNew " + Stt.Name + "-" + errorMessage)
                    End If
                Else
                    Stt.Seek("=", Val(dtOrderDetail.Rows(Jpat).Item("UID")))
                    If Stt.NoMatch Then
                        DBS.Rollback()
                        strResult = "Error - No Matching Packing Slip UID - " + Trim$(Val(dtOrderDetail.Rows(Jpat).Item("UID")))
                        Exit Try
                    Else
                        If EditRec(Stt) = False Then
                            Throw New Exception("Error-EditRec " + Stt.Name + "-" + errorMessage)
                        End If
                    End If
                End If
                If dtOrderHeader.Rows(0).Item("OrderNo") > "" Then Stt.Fields("OrderNo").Value = dtOrderHeader.Rows(0).Item("OrderNo")

                Stt.Fields("Reference").Value = SuppCode
                Stt.Fields("Source").Value = "ONLINE"
                Stt.Fields("Status").Value = Left(TaxCd, 1)
                ' lne is the 1-based position of the line in the payload.
                Stt.Fields("lne").Value = Jpat + 1
                Stt.Fields("Part").Value = Part
                'issue no 217
                Stt.Fields("Ord").Value = Val(dtOrderDetail.Rows(Jpat).Item("Ord"))
                Stt.Fields("Supp").Value = Val(dtOrderDetail.Rows(Jpat).Item("Supp"))
                ' The description and reference part are written only when they compare greater
                ' than "0" as strings. An empty value or exactly "0" leaves the field alone.
                If dtOrderDetail.Rows(Jpat).Item("Description") > "0" Then
                    Stt.Fields("Desc").Value = Left(dtOrderDetail.Rows(Jpat).Item("Description"), Stt.Fields("Desc").Size)
                End If

                If dtOrderDetail.Rows(Jpat).Item("RefPart") > "0" Then
                    Stt.Fields("AltPart").Value = Left(dtOrderDetail.Rows(Jpat).Item("RefPart"), Stt.Fields("AltPart").Size)
                End If

                Stt.Fields("Price").Value = Val(dtOrderDetail.Rows(Jpat).Item("Price"))
                Stt.Fields("RefPrice").Value = Val(dtOrderDetail.Rows(Jpat).Item("RefPrice"))
                ' Nett is the supplied quantity times the price, for example 1 × 6.90 = 6.90.
                Stt.Fields("Nett").Value = Val(dtOrderDetail.Rows(Jpat).Item("Supp")) * Val(dtOrderDetail.Rows(Jpat).Item("Price"))
                If Trim$(dtOrderDetail.Rows(Jpat).Item("Disc") & "") > "0" Then Stt.Fields("Disc").Value = Trim$(dtOrderDetail.Rows(Jpat).Item("Disc") & "")

                ' With GST-exclusive prices, TaxPrice adds the rate and NetPrice is Nett itself.
                ' With inclusive prices, the rate is divided out instead. At 10%, a price of 6.90
                ' gives a TaxPrice of 7.59 when exclusive, or a PreTaxPrice of about 6.27 when
                ' inclusive.
                If rsFrCode.Fields("GSTIncPrice").Value = False Then
                    'When GST is exclusive (default)
                    Stt.Fields("TaxPrice").Value = Val(dtOrderDetail.Rows(Jpat).Item("Price")) * ((100 + Gst) / 100)
                    Stt.Fields("PreTaxPrice").Value = Val(dtOrderDetail.Rows(Jpat).Item("Price"))
                    NetPrice = Stt.Fields("Nett").Value
                Else
                    'When GST Default is Inclusive
                    Stt.Fields("TaxPrice").Value = Val(dtOrderDetail.Rows(Jpat).Item("Price"))
                    Stt.Fields("PreTaxPrice").Value = Val(dtOrderDetail.Rows(Jpat).Item("Price")) / ((100 + Gst) / 100)
                    NetPrice = Stt.Fields("Nett").Value / ((100 + Gst) / 100)
                End If
                Stt.Fields("DueDate").Value = dtOrderHeader.Rows(0).Item("DueDate")
                Stt.Fields("ShipDate").Value = dtOrderHeader.Rows(0).Item("DueDate")
                Stt.Fields("BatchNo").Value = Trim$(Str$(BatchNo))
                Stt.Fields("TaxCode").Value = "G"
                ' PrimePrice carries the tax rate for this line. It is the G rate unless the
                ' product's tax code is F, which uses TaxRateF.
                PrimePrice = Gst

                If Part > "" Then
                    Prod.Seek("=", Part)
                    If Prod.NoMatch = False Then
                        If Prod.Fields("TaxCode").Value > "" Then Stt.Fields("TaxCode").Value = Trim$(Prod.Fields("TaxCode").Value & "")
                        If Stt.Fields("TaxCode").Value = "F" Then PrimePrice = Val(rsFrCode.Fields("TaxRateF").Value & "")
                        Stt.Fields("Cost").Value = Val(Prod.Fields("AveCost").Value & "")
                        If Trim$(Prod.Fields("Location").Value & "") > "" Then Stt.Fields("Location").Value = Left(Prod.Fields("Location").Value & "", Stt.Fields("Location").Size)
                        If Trim$(Prod.Fields("GrpCode").Value & "") > "" Then Stt.Fields("GrpCode").Value = Left(Prod.Fields("GrpCode").Value & "", Stt.Fields("GrpCode").Size)
                        If Trim$(Prod.Fields("SubGroup").Value & "") > "" Then Stt.Fields("SubGroup").Value = Left(Prod.Fields("SubGroup").Value & "", Stt.Fields("SubGroup").Size)

                        ' The line tax is computed only for parts found in Product. At 10% on a
                        ' Nett of 6.90, exclusive gives 0.69, while inclusive takes the tax part
                        ' of Nett: 6.90 / 1.1 × 0.1 ≈ 0.63.
                        If TaxStatus = False Then
                            'When GST is exclusive (default)
                            Stt.Fields("SalesTax").Value = Stt.Fields("Nett").Value * (PrimePrice) / 100
                        Else
                            'When GST Default is inclusive
                            Stt.Fields("SalesTax").Value = (Stt.Fields("Nett").Value / ((100 + PrimePrice) / 100)) * PrimePrice / 100
                        End If

                        If EditRec(Prod) = False Then
                            Throw New Exception("Error-Edit " + Prod.Name + "-" + errorMessage)
                        End If

                        ' This adds the line's new quantity and value to on-order, mirroring the
                        ' subtraction done for the stored lines.
                        Prod.Fields("SuppOrdQty").Value = Val(Prod.Fields("SuppOrdQty").Value & "") + Val(Stt.Fields("supp").Value & "")
                        Prod.Fields("SuppOrdVal").Value = Val(Prod.Fields("SuppOrdVal").Value & "") + (Val(Stt.Fields("Supp").Value & "") * Val(Stt.Fields("Price").Value & ""))

                        If UpdateRec(Prod) = False Then
                            Throw New Exception("Error-Update " + Prod.Name + "-" + errorMessage)
                        End If
                        If Doubt > "" Then
                            rsProdC.Seek("=", Part, Area)
                            If rsProdC.NoMatch = False Then
                                If EditRec(rsProdC) = False Then
                                    Throw New Exception("Error-Edit " + rsProdC.Name + "-" + errorMessage)
                                End If
                            Else
                                If AddNewRec(rsProdC) = False Then
                                    Throw New Exception("Error-AddNew " + rsProdC.Name + "-" + errorMessage)
                                End If
                                rsProdC.Fields("Part").Value = Part
                                rsProdC.Fields("Area").Value = Area
                            End If
                            If Val(rsProdC.Fields("AveCost").Value & "") = 0 And Val(Prod.Fields("AveCost").Value & "") > 0 Then
                                rsProdC.Fields("AveCost").Value = Val(Prod.Fields("AveCost").Value & "")
                            End If
                            If Val(rsProdC.Fields("LastCost").Value & "") = 0 And Val(Prod.Fields("LastCost").Value & "") > 0 Then
                                rsProdC.Fields("LastCost").Value = Val(Prod.Fields("LastCost").Value & "")
                            End If
                            rsProdC.Fields("SuppOrdQty").Value = Val(rsProdC.Fields("SuppOrdQty").Value & "") + Val(Stt.Fields("supp").Value & "")
                            rsProdC.Fields("SuppOrdVal").Value = Val(rsProdC.Fields("SuppOrdVal").Value & "") + (Val(Stt.Fields("Supp").Value & "") * Val(Stt.Fields("Price").Value & ""))

                            If UpdateRec(rsProdC) = False Then
                                Throw New Exception("Error-Update " + rsProdC.Name + "-" + errorMessage)
                            End If
                        End If
                    End If
                End If


                TaxCode = Trim$(Stt.Fields("TaxCode").Value)
                ' Codes outside A to H, including an empty code, are counted in bucket G. Each
                ' line's ex-GST NetPrice goes into exactly one bucket.
                If TaxCode < "A" Or TaxCode > "H" Then TaxCode = "G"
                If TaxCode = "A" Then Taxa = Taxa + NetPrice
                If TaxCode = "B" Then Taxb = Taxb + NetPrice
                If TaxCode = "C" Then Taxc = Taxc + NetPrice
                If TaxCode = "D" Then Taxd = Taxd + NetPrice
                If TaxCode = "E" Then Taxe = Taxe + NetPrice
                If TaxCode = "F" Then Taxf = Taxf + NetPrice
                If TaxCode = "G" Then Taxg = Taxg + NetPrice
                If TaxCode = "H" Then Taxh = Taxh + NetPrice

                ' ExGstTotal sums the ex-GST NetPrice, while NSaleSG and ExGstPrice sum Nett as
                ' stored. Profit is read from the stored line, because this method never sets it.
                ExGstTotal = ExGstTotal + NetPrice
                Stt.Fields("PartsLabour").Value = "P"
                NSaleSG = NSaleSG + Val(Stt.Fields("nett").Value & "")

                GrossProfit = GrossProfit + Val(Stt.Fields("Profit").Value & "")
                ExGstPrice = ExGstPrice + Val(Stt.Fields("nett").Value & "")
                SalesTax = (SalesTax + Val(Stt.Fields("SalesTax").Value & ""))

                ' ID, OrderNo and TrnType are set on every line, so lines that are new or re-sent
                ' share the order key that the preceding query and the delete query match on.
                Stt.Fields("ID").Value = "SO" & Trim$(Str$(ROrdNumber))
                Stt.Fields("OrderNo").Value = Trim$(Str$(ROrdNumber))
                Stt.Fields("TrnType").Value = "SO"

                Stt.Fields("Hour").Value = Hour(Now)
                If Trim$(dtOrderHeader.Rows(0).Item("UserID")) > "" Then Stt.Fields("UserID").Value = Left(dtOrderHeader.Rows(0).Item("UserID"), Stt.Fields("UserID").Size)
                Stt.Fields("EnteredFrom").Value = "SO"
                If dtOrderHeader.Rows(0).Item("Area") > "" Then Stt.Fields("FromArea").Value = Left(dtOrderHeader.Rows(0).Item("Area"), Stt.Fields("FromArea").Size)
                If UpdateRec(Stt) = False Then
                    Throw New Exception("Error-Update " + Stt.Name + "-" + errorMessage)
                End If

                OwnLine = True
                ' A line with a UID on an existing order is looked up again through RtnStk. When
                ' found, OwnLine is False and the ordered quantity and price come from that stored
                ' row. The SOInv row for supplier, order and part is edited only when both lookups
                ' succeed; otherwise a new one is added.
                If Val(dtOrderDetail.Rows(Jpat).Item("UID")) > 0 And Val(dtOrderHeader.Rows(0).Item("OrderNo")) > 0 Then
                    RtnStk.Seek("=", Val(dtOrderDetail.Rows(Jpat).Item("UID")))
                    OwnLine = RtnStk.NoMatch
                    rsUs.Seek("=", SuppCode, Trim$(Str$(ROrdNumber)), Part)
                    If RtnStk.NoMatch Or rsUs.NoMatch Then
                        AddNewRec(rsUs)
                    Else
                        EditRec(rsUs)
                    End If
                Else
                    AddNewRec(rsUs)
                End If

                If dtOrderHeader.Rows(0).Item("SuppCode") > "" Then rsUs.Fields("SuppCode").Value = dtOrderHeader.Rows(0).Item("SuppCode")
                If dtOrderHeader.Rows(0).Item("PackSlip") > "" Then rsUs.Fields("PackSlip").Value = dtOrderHeader.Rows(0).Item("PackSlip")
                If dtOrderHeader.Rows(0).Item("OrderNo") > "" Then rsUs.Fields("OrderNumber").Value = Trim$(Str$(ROrdNumber))
                If Trim$(Str$(NewInvNumber)) > "" Then rsUs.Fields("InvoiceNumber").Value = Trim$(Str$(NewInvNumber))
                If dtOrderDetail.Rows(Jpat).Item("Part") > "" Then rsUs.Fields("Part").Value = Trim$(dtOrderDetail.Rows(Jpat).Item("Part"))
                ' The description gets "*" appended before being cut to the column size.
                If dtOrderDetail.Rows(Jpat).Item("Description") > "" Then rsUs.Fields("Description").Value = Left(Trim$(dtOrderDetail.Rows(Jpat).Item("Description")) + "*", rsUs.Fields("Description").Size)
                If dtOrderDetail.Rows(Jpat).Item("RefPart") > "" Then rsUs.Fields("SupplierPart").Value = dtOrderDetail.Rows(Jpat).Item("RefPart")

                If IsDate(FromDate) Then rsUs.Fields("DateOrdered").Value = FromDate
                rsUs.Fields("QtyOrdered").Value = If(OwnLine, Val(dtOrderDetail.Rows(Jpat).Item("Supp") & ""), Val(RtnStk.Fields("Ord").Value & ""))
                rsUs.Fields("QtySupplied").Value = Val(dtOrderDetail.Rows(Jpat).Item("Supp") & "")
                rsUs.Fields("PriceOrdered").Value = If(OwnLine, Val(dtOrderDetail.Rows(Jpat).Item("Price") & ""), Val(RtnStk.Fields("Price").Value & ""))
                rsUs.Fields("PriceSupplied").Value = Val(dtOrderDetail.Rows(Jpat).Item("Price") & "")
                ' SOInv.Lne is 0-based, one less than the lne written to StkTrans for the same
                ' line.
                rsUs.Fields("Lne").Value = Jpat
                UpdateRec(rsUs)
            Next Jpat

            ' This removes the stored lines of an existing order that were not sent again, meaning
            ' those still at BatchNo 0 from the reset step. Their on-order amounts were already
            ' taken off there.
            If Val(velvatixCode) > 0 Then

                'Issue 0000802: remove the previous lines of this order that were not sent again
                Dim delStkQuery As String = "PARAMETERS pOrderID Text; Select * from Stktrans where  ID=[pOrderID] and BatchNo=0 "
                Dim qdDelStk As DAO.QueryDef = DaOffice.CreateQueryDef("", delStkQuery)
                qdDelStk.Parameters("pOrderID").Value = "SO" & Trim$(velvatixCode)
                Dim rsDelStk As DAO.Recordset = qdDelStk.OpenRecordset()

                If rsDelStk.RecordCount > 0 Then
                    rsDelStk.MoveFirst()
                    While rsDelStk.EOF = False
                        DeleteRec(rsDelStk)
                        rsDelStk.MoveNext()
                    End While
                End If
                rsDelStk.Close()
                qdDelStk.Close()
            End If
            '-----------------------------------------------------------------------------------------------

            rsVelvatix.Fields("Period").Value = Val(Pbsinfo.Fields("PeriodNo").Value & "")
            ' Period and year come from the current Info settings, not from the order dates.
            rsVelvatix.Fields("Year").Value = Val(Pbsinfo.Fields("YearNo").Value & "")
            rsVelvatix.Fields("EnteredFrom").Value = "SO"

            rsVelvatix.Fields("TaxA").Value = Taxa
            rsVelvatix.Fields("TaxB").Value = Taxb
            rsVelvatix.Fields("TaxC").Value = Taxc
            rsVelvatix.Fields("TaxD").Value = Taxd
            rsVelvatix.Fields("TaxE").Value = Taxe
            rsVelvatix.Fields("TaxF").Value = Taxf
            rsVelvatix.Fields("TaxG").Value = Taxg
            rsVelvatix.Fields("TaxH").Value = Taxh
            ' Parts is the ex-GST line total, Items is the number of lines sent, and COGS is the
            ' stored Nett total less the stored line profit.
            rsVelvatix.Fields("Parts").Value = ExGstTotal
            rsVelvatix.Fields("Items").Value = CritTotal

            rsVelvatix.Fields("Profit").Value = (GrossProfit)
            rsVelvatix.Fields("SubTotal").Value = Val(dtOrderHeader.Rows(0).Item("SubTotal"))
            rsVelvatix.Fields("COGS").Value = (NSaleSG - GrossProfit)
            rsVelvatix.Fields("Freight").Value = Freight

            ' GST and SalesTax both take the GST sent in the header rather than the per-line tax
            ' summed above.
            rsVelvatix.Fields("GST").Value = Val(dtOrderHeader.Rows(0).Item("GST"))
            rsVelvatix.Fields("SalesTax").Value = Val(dtOrderHeader.Rows(0).Item("GST"))
            rsVelvatix.Fields("Total").Value = Val(dtOrderHeader.Rows(0).Item("Total"))
            rsVelvatix.Fields("Paid").Value = Val(dtOrderHeader.Rows(0).Item("Paid"))
            rsVelvatix.Fields("Tendered").Value = Val(dtOrderHeader.Rows(0).Item("Tendered"))
            rsVelvatix.Fields("Change").Value = Val(dtOrderHeader.Rows(0).Item("Change"))
            ' Unpaid is Total less Paid, for example 21.78 − 0 = 21.78.
            rsVelvatix.Fields("Unpaid").Value = rsVelvatix.Fields("Total").Value - rsVelvatix.Fields("Paid").Value

            If dtOrderHeader.Rows(0).Item("InvoicedBy") > "" Then rsVelvatix.Fields("InvoicedBy").Value = Left(dtOrderHeader.Rows(0).Item("InvoicedBy"), rsVelvatix.Fields("InvoicedBy").Size)
            If dtOrderHeader.Rows(0).Item("PackedBy") > "" Then rsVelvatix.Fields("PackedBy").Value = Left(dtOrderHeader.Rows(0).Item("PackedBy"), rsVelvatix.Fields("PackedBy").Size)
            If dtOrderHeader.Rows(0).Item("CheckedBy") > "" Then rsVelvatix.Fields("CheckedBy").Value = Left(dtOrderHeader.Rows(0).Item("CheckedBy"), rsVelvatix.Fields("CheckedBy").Size)
            If dtOrderHeader.Rows(0).Item("GLCode") > "" Then rsVelvatix.Fields("GLCode").Value = dtOrderHeader.Rows(0).Item("GLCode")
            If dtOrderHeader.Rows(0).Item("DeptCode") > "" Then rsVelvatix.Fields("DeptCode").Value = dtOrderHeader.Rows(0).Item("DeptCode")
            If dtOrderHeader.Rows(0).Item("PayDays") > "" Then rsVelvatix.Fields("PayDays").Value = dtOrderHeader.Rows(0).Item("PayDays")
            If IsDate(dtOrderHeader.Rows(0).Item("PayDate")) = True Then rsVelvatix.Fields("PayDate").Value = dtOrderHeader.Rows(0).Item("PayDate")
            If Val(dtOrderHeader.Rows(0).Item("CommRate")) > 0 Then rsVelvatix.Fields("CommRate").Value = dtOrderHeader.Rows(0).Item("CommRate")
            If Val(dtOrderHeader.Rows(0).Item("CommAmount")) > 0 Then rsVelvatix.Fields("CommAmount").Value = dtOrderHeader.Rows(0).Item("CommAmount")
            If Val(dtOrderHeader.Rows(0).Item("CashDiscRate")) > 0 Then rsVelvatix.Fields("CashDiscRate").Value = dtOrderHeader.Rows(0).Item("CashDiscRate")
            If Val(dtOrderHeader.Rows(0).Item("CashDiscAmount")) > 0 Then rsVelvatix.Fields("CashDiscAmount").Value = dtOrderHeader.Rows(0).Item("CashDiscAmount")

            If UpdateRec(rsVelvatix) = False Then
                Throw New Exception("Error-Update " + rsVelvatix.Name + "-" + errorMessage)
            End If

            ' The commit happens only after the header has been written, and the recordsets and
            ' databases are closed after it.
            DBS.CommitTrans()
            rsFrCode.Close()
            Pbsinfo.Close()
            Supplier.Close()
            Prod.Close()
            rsVelvatix.Close()
            Stt.Close()
            rsPsupp.Close()
            PGraf.Close()
            rsProdC.Close()
            rsUs.Close()
            RtnStk.Close()

            FromData.Close()
            DaOffice.Close()
            ' On success the caller gets the resolved order number, for example "42" for a newly
            ' numbered order.
            strResult = Trim$(Str$(ROrdNumber))
        Catch ex As Exception
            ' Any exception undoes every write made in the transaction and returns "!" and the
            ' message.
            If HaveBegun = -1 Then DBS.Rollback()
            strResult = "!" & ex.Message
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Both paths are normalized with GetFullPath, so ".." segments are resolved before the
    ''' comparison. For example, "d:\x\Store\..\a.XSO" becomes "d:\x\a.XSO", which is outside
    ''' "d:\x\Store\".
    ''' </summary>
    Private Function IsPathWithinFolder(ByVal filePath As String, ByVal folder As String) As Boolean
        Try
            Dim fullFolder As String = Path.GetFullPath(folder)
            ' The trailing separator stops a sibling folder such as "Store2" from passing the
            ' prefix test for "Store".
            If Not fullFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then fullFolder &= Path.DirectorySeparatorChar
            Return Path.GetFullPath(filePath).StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' A path that GetFullPath rejects counts as outside the folder.
            Return False
        End Try
    End Function

#End Region

End Class

' Posts one discount transaction into two password-protected Access databases through DAO, in a
' single DBEngine transaction. ProcessTransaction unescapes the incoming delimited string and
' splits it into table arrays. UpdateDiscountData then opens the recordsets, starts the
' transaction and, depending on TransactionType, calls SPDiscountUpdate or CRDiscountUpdate. Each
' of those adds one row to Pbstrans and one to Stktrans, numbered through NextBatchNo or
' NextNumberSeriesDAO, which read and advance counters on Info or CsgnArea. The work is shared
' through class-level fields and recordsets, so OpenRecordsets must run before any update or
' numbering method, and progress and errors reach callers only through Status.
Imports System.ServiceModel
Imports DAO

Public Class UpdateDiscount
    ''' <summary>
    ''' Raised from the Status setter with the new text, before the backing field changes, so a
    ''' handler reading Status still sees the previous value.
    ''' </summary>
    Public Event StatusChanged(value As String)

    Private _dbLocation As String
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property

    Private _dxTransaction As String
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property

    Private _Status As String
    ''' <summary>
    ''' Error text is reported here with a leading "!", so callers can tell failures from progress
    ''' messages by the first character.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' Nothing compares equal to "" in VB string comparison, so assigning "" to a fresh
            ' instance raises no event; repeating the current text is also silent.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property

    Private _PostingUID As Double
    ''' <summary>
    ''' Zero selects the StorePostingData branch in UpdateDiscountData; any other value is written
    ''' to BusInfo.LastPostingUID instead.
    ''' </summary>
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    ''' <summary>
    ''' velvatixO holds the header table's rows, and every field is read from it by column name at
    ''' row index 1.
    ''' </summary>
    Dim velvatixO(), stkO() As String
    Dim DueDateDT, VelvatixDateDT As Date
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""

    ''' <summary>
    ''' Used in the ";pwd=" connect string for both databases and passed on to StorePostingData.
    ''' </summary>
    Dim dbPwd As String = "<db-password>"
    Dim dbOpen As Boolean = False
    Dim DBEngine As DBEngine
    Dim Pbsdb, Pbodb As Database
    Dim Infoset, Pbsinfoset, Businfoset, GLInfoSet, InvPmtSet, CustSet, CashSet, VelvatixSet, CGrphSet, StkSet As Recordset

    ''' <summary>
    ''' DBBeginTrans is -1 only between BeginTrans and CommitTrans, which tells the error handler
    ''' whether a rollback is needed.
    ''' </summary>
    Dim DBBeginTrans, Mth, Yr As Integer
    Dim VelvatixDate, CsgnWH, CsgnIEGI, CsgnList, CsgnFrom, VELVATIXUser As String
    Dim CsgnYN As Boolean
    ''' <summary>
    ''' recBatchNo is filled as a side effect of NextBatchNo or NextNumberSeriesDAO and later copied
    ''' into the new row's BatchNo.
    ''' </summary>
    Dim recBatchNo, InvoiceNo, CreditNo As Double
    Dim PrimaryGSTRate, GSTIncPrice As Double

    Sub New()
        DBEngine = New DBEngine
    End Sub

    Public Sub ProcessTransaction()
        Try
            ' Works on a local copy, so the unescaped form never replaces _dxTransaction, and
            ' StorePostingData still receives the raw string.
            Dim dxTrans As String = _dxTransaction

            ' A Nothing string also fails this comparison and lands in the "Empty" branch.
            If dxTrans > "" Then
                ' "^" is replaced first. The "~" pairs are then turned into the VELVATIX split
                ' markers before splitting.
                dxTrans = dxTrans.Replace("^", "&")
                dxTrans = dxTrans.Replace("~~", VELVATIX.splitTables)
                dxTrans = dxTrans.Replace("~_", VELVATIX.splitColumns)
                dxTrans = dxTrans.Replace("~|", VELVATIX.splitRows)

                Dim ht As String() = dxTrans.Split(VELVATIX.splitTables)
                ' Input without a table separator leaves ht with one element, so ht(1) throws, and
                ' the outer Catch reports it through Status.
                velvatixO = ht(0).Split(VELVATIX.splitRows) : stkO = ht(1).Split(VELVATIX.splitRows)
                UpdateDiscountData()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub

    Private Sub UpdateDiscountData()
        Try
            ' Reset before anything is opened, so an exception in OpenRecordsets skips the
            ' rollback.
            DBBeginTrans = 0
            OpenRecordsets()
            ' Infoset is positioned on its first row by OpenRecordsets, so these reads take that
            ' row's values.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            VelvatixDate = Trim(Infoset.Fields("VelvatixDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""

            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating Discount..."
            ' Only an exact "SP" after trimming takes the supplier path; any other value,
            ' including blank, is posted as a customer discount.
            If Trim(VELVATIX.getO(velvatixO, 1, "TransactionType")) = "SP" Then
                If Not SPDiscountUpdate() Then Throw New System.Exception("Error-SPDiscountUpdate " & VELVATIX.errorMessage)
            Else
                If Not CRDiscountUpdate() Then Throw New System.Exception("Error-CRDiscountUpdate " & VELVATIX.errorMessage)
            End If

            Status = "Finalising Update ..."
            ' This step runs inside the same transaction, so a storage failure also undoes the
            ' discount rows.
            If _PostingUID = 0 Then
                If Not VELVATIX.StorePostingData(_dbLocation, dbPwd, _dxTransaction, "CR") Then Throw New System.Exception("Error-Storing PostingData to VELVATIXPost " & VELVATIX.errorMessage)
            Else
                Businfoset.MoveFirst()
                VELVATIX.EditRec(Businfoset)
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
                VELVATIX.UpdateRec(Businfoset)
            End If

            ' The flag is cleared right after commit, so a failure while closing cannot trigger a
            ' rollback of committed work.
            DBEngine.CommitTrans(0) : DBBeginTrans = 0
            If Not CloseRecordsets() Then Throw New System.Exception("Error-Closing Recordsets " & VELVATIX.errorMessage)

            Status = "Completed..."

        Catch ex As Exception
            ' Rollback runs before CloseRecordsets, while the databases are still open.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            ' Close errors are swallowed here so that Status reports the original exception.
            ' Recordsets left unopened by an early failure are skipped by CloseRecordsets.
            CloseRecordsets()
            Status = "!" & ex.Message

        End Try
    End Sub

    Private Sub OpenRecordsets()
        ' Both files are opened from the folder in dbLocation with the same password.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        CustSet = Pbsdb.OpenRecordset("Customer")
        ' CashSet and VelvatixSet are separate recordsets on the same Pbstrans table.
        CashSet = Pbsdb.OpenRecordset("Pbstrans")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")
        VelvatixSet = Pbsdb.OpenRecordset("Pbstrans")
        StkSet = Pbsdb.OpenRecordset("Stktrans")

        ' These Index assignments are needed before any Seek on these recordsets; they choose the
        ' index that Seek searches.
        CashSet.Index = "ID" : VelvatixSet.Index = "ID" : StkSet.Index = "ID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference" : CGrphSet.Index = "CustCode"

        ' Moving to the first row lets later code read the settings rows through Fields without
        ' searching.
        Infoset.MoveFirst()
        GLInfoSet.MoveFirst() : Pbsinfoset.MoveFirst() : Businfoset.MoveFirst()
    End Sub

    ''' <summary>
    ''' This returns False instead of throwing and records the message in VELVATIX.errorMessage. The
    ''' first Close that fails skips the ones after it.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            ' Recordsets are closed before their databases.
            Infoset?.Close() : Pbsinfoset?.Close() : Businfoset?.Close() : GLInfoSet?.Close()
            CustSet?.Close() : InvPmtSet?.Close() : CashSet?.Close() : CGrphSet?.Close() : VelvatixSet?.Close() : StkSet?.Close()
            Pbsdb?.Close()
            Pbodb?.Close()

            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function CRDiscountUpdate() As Boolean
        Try
            ' The header's Date text is converted implicitly to Date, so an unparsable value
            ' throws and is reported through VELVATIX.errorMessage.
            DueDateDT = VELVATIX.getO(velvatixO, 1, "Date")
            VelvatixDateDT = Infoset.Fields("VELVATIXDate").Value
            PrimaryGSTRate = Val((Pbsinfoset.Fields("TaxRateG").Value))
            GSTIncPrice = Val((Pbsinfoset.Fields("GSTIncPrice").Value))
            CsgnIEGI = VELVATIX.getO(velvatixO, 1, "CsgnIE")  'Area
            ' CsgnList has to be set before NextNumberSeriesDAO is called, because it chooses
            ' between the per-area counter and the global counter.
            CsgnList = VELVATIX.getO(velvatixO, 1, "CsgnIE")  'Area
            CsgnFrom = VELVATIX.getO(velvatixO, 1, "CsgnIE")
            VELVATIXUser = VELVATIX.getO(velvatixO, 1, "VELVATIXUser")
            ' The returned string is prefix plus number, and Mid drops the prefix. With prefix
            ' "AB" and "AB57" returned, it starts at character 3, giving "57", so CreditNo is 57.
            ' The call with -1 also advances and sets recBatchNo.
            CreditNo = Mid(NextNumberSeriesDAO("C", -1), Len(Trim(Businfoset.Fields("Prefix").Value & "")) + 1)

            VELVATIX.AddNewRec(VelvatixSet)

            ' Left with the field's Size truncates input that would otherwise overflow the column.
            VelvatixSet.Fields("CustCode").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "CustCode")), VelvatixSet.Fields("CustCode").Size)

            ' Blank header values leave these columns at their defaults rather than overwriting
            ' them with an empty string.
            If Trim(VELVATIX.getO(velvatixO, 1, "BillTo")) > "" Then VelvatixSet.Fields("BillTo").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "BillTo")), VelvatixSet.Fields("BillTo").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Name")) > "" Then VelvatixSet.Fields("Name").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Name")), VelvatixSet.Fields("Name").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address1")) > "" Then VelvatixSet.Fields("Address1").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address1")), VelvatixSet.Fields("Address1").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address2")) > "" Then VelvatixSet.Fields("Address2").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address2")), VelvatixSet.Fields("Address2").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address3")) > "" Then VelvatixSet.Fields("Address3").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address3")), VelvatixSet.Fields("Address3").Size)

            VelvatixSet.Fields("SalesMan").Value = Left("Disc", VelvatixSet.Fields("SalesMan").Size)
            ' This later assignment sets BillTo to the customer code whatever the header's BillTo
            ' held.
            VelvatixSet.Fields("Billto").Value = Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))

            ' The same "IE"+number ID goes on the Stktrans row, which ties the two rows together.
            VelvatixSet.Fields("ID").Value = "IE" & Trim(Str(CreditNo))
            VelvatixSet.Fields("InvNo").Value = Trim(Str(CreditNo))
            VelvatixSet.Fields("TrnType").Value = "IE"
            VelvatixSet.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscAllCtrl").Value & "")
            VelvatixSet.Fields("Date").Value = VelvatixDateDT
            VelvatixSet.Fields("DueDate").Value = DueDateDT

            VelvatixSet.Fields("Area").Value = VELVATIX.getO(velvatixO, 1, "CsgnIE")
            ' GST is the tax inside a tax-inclusive amount: -D×R/(100+R). With a discount of 115
            ' and a rate of 15, the divisor is 115/15, so GST is -15. A zero rate makes that
            ' divisor infinite in Double arithmetic, so GST becomes zero.
            VelvatixSet.Fields("GST").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            VelvatixSet.Fields("SalesTax").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            ' Continuing the example, Parts and SubTotal are -115 - (-15) = -100, the
            ' tax-exclusive amount.
            VelvatixSet.Fields("Parts").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) - Val(VelvatixSet.Fields("GST").Value & "")

            VelvatixSet.Fields("SubTotal").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) - Val(VelvatixSet.Fields("GST").Value & "")

            ' The discount is posted negated, so a positive Discount produces a negative Total and
            ' Unpaid.
            VelvatixSet.Fields("Total").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1)
            VelvatixSet.Fields("Unpaid").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1)
            VelvatixSet.Fields("PmtMethod").Value = 9
            ' Profit is written only when this BusInfo flag is set; otherwise the column keeps its
            ' default.
            If Businfoset.Fields("DiscountReducesProfit").Value = True Then VelvatixSet.Fields("Profit").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) - Val(VelvatixSet.Fields("GST").Value & "")

            VelvatixSet.Fields("Paid").Value = 0
            VelvatixSet.Fields("TaxB").Value = 0 : VelvatixSet.Fields("TaxC").Value = 0 : VelvatixSet.Fields("TaxD").Value = 0
            VelvatixSet.Fields("TaxE").Value = 0 : VelvatixSet.Fields("TaxF").Value = 0
            ' Stores the next shift after the one recorded in Info; Info itself is not changed
            ' here.
            VelvatixSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If VELVATIXUser > "" Then VelvatixSet.Fields("UserID").Value = Left(VELVATIXUser, VelvatixSet.Fields("UserID").Size)
            VelvatixSet.Fields("Enteredfrom").Value = "CR"
            ' This overwrites the Area set above, although both come from CsgnIE on this path.
            VelvatixSet.Fields("Area").Value = CsgnList
            VelvatixSet.Fields("BatchNo").Value = recBatchNo

            ' GLStatus "VELVATIX" is set only when GL sales integration is on and receipt integration
            ' is not turned off.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And (Pbsinfoset.Fields("NoReceiptIntegration").Value = False) Then VelvatixSet.Fields("GLStatus").Value = "VELVATIX"
            VELVATIX.UpdateRec(VelvatixSet)

            VELVATIX.AddNewRec(StkSet)
            StkSet.Fields("Duedate").Value = DueDateDT
            StkSet.Fields("Reference").Value = Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))
            StkSet.Fields("ID").Value = "IE" & Trim(Str(CreditNo))
            StkSet.Fields("InvNo").Value = Trim(Str(CreditNo))
            StkSet.Fields("TrnType").Value = "IE"
            StkSet.Fields("FromArea").Value = CsgnIEGI
            StkSet.Fields("EnteredFrom").Value = "CR"
            StkSet.Fields("Supp").Value = 1

            ' Price and Nett are the tax-exclusive amount, the same value as Parts: -100 in the
            ' 115-at-15% example.
            StkSet.Fields("Price").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) - (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Nett").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) - (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Desc").Value = "Discount Allowed"
            If VELVATIXUser > "" Then StkSet.Fields("UserID").Value = Left(VELVATIXUser, StkSet.Fields("UserID").Size)
            VELVATIX.UpdateRec(StkSet)

            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function SPDiscountUpdate() As Boolean
        Try
            ' This supplier path mirrors CRDiscountUpdate, but takes its area from CsgnGI, numbers
            ' the row by batch and tags it "GI" and "SP".
            DueDateDT = VELVATIX.getO(velvatixO, 1, "Date")
            VelvatixDateDT = Infoset.Fields("VELVATIXDate").Value
            PrimaryGSTRate = Val((Pbsinfoset.Fields("TaxRateG").Value))
            GSTIncPrice = Val((Pbsinfoset.Fields("GSTIncPrice").Value))
            CsgnIEGI = VELVATIX.getO(velvatixO, 1, "CsgnGI")  'Area
            CsgnList = VELVATIX.getO(velvatixO, 1, "CsgnGI")  'Area
            CsgnFrom = VELVATIX.getO(velvatixO, 1, "CsgnGI")
            VELVATIXUser = VELVATIX.getO(velvatixO, 1, "VELVATIXUser")

            ' NextBatchNo reads CsgnIEGI, so this call must come after CsgnIEGI is set above.
            recBatchNo = NextBatchNo(-1)

            VELVATIX.AddNewRec(VelvatixSet)

            VelvatixSet.Fields("SuppCode").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "SuppCode")), VelvatixSet.Fields("SuppCode").Size)

            If Trim(VELVATIX.getO(velvatixO, 1, "Name")) > "" Then VelvatixSet.Fields("Name").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Name")), VelvatixSet.Fields("Name").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address1")) > "" Then VelvatixSet.Fields("Address1").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address1")), VelvatixSet.Fields("Address1").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address2")) > "" Then VelvatixSet.Fields("Address2").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address2")), VelvatixSet.Fields("Address2").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address3")) > "" Then VelvatixSet.Fields("Address3").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address3")), VelvatixSet.Fields("Address3").Size)

            VelvatixSet.Fields("Billto").Value = Trim(VELVATIX.getO(velvatixO, 1, "SuppCode"))

            ' The batch number is the only distinguishing part of the ID here, because InvNo is
            ' the fixed text "Disc".
            VelvatixSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
            VelvatixSet.Fields("InvNo").Value = "Disc"
            VelvatixSet.Fields("TrnType").Value = "GI"
            ' Uses the DiscRecCtrl account, where the customer path uses DiscAllCtrl.
            VelvatixSet.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscRecCtrl").Value & "")
            VelvatixSet.Fields("Date").Value = VelvatixDateDT
            VelvatixSet.Fields("DueDate").Value = DueDateDT

            VelvatixSet.Fields("Area").Value = VELVATIX.getO(velvatixO, 1, "CsgnGI")
            VelvatixSet.Fields("Arrival").Value = VELVATIX.getO(velvatixO, 1, "CsgnGI")

            VelvatixSet.Fields("GST").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            VelvatixSet.Fields("SalesTax").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            ' Unlike the customer path, no Parts value is written; SubTotal holds the
            ' tax-exclusive amount.
            VelvatixSet.Fields("SubTotal").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) - Val(VelvatixSet.Fields("GST").Value & "")

            VelvatixSet.Fields("Total").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1)
            VelvatixSet.Fields("Unpaid").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1)
            VelvatixSet.Fields("PmtMethod").Value = 9
            If Businfoset.Fields("DiscountReducesProfit").Value = True Then VelvatixSet.Fields("Profit").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) - Val(VelvatixSet.Fields("GST").Value & "")
            VelvatixSet.Fields("Paid").Value = 0
            VelvatixSet.Fields("TaxB").Value = 0 : VelvatixSet.Fields("TaxC").Value = 0 : VelvatixSet.Fields("TaxD").Value = 0
            VelvatixSet.Fields("TaxE").Value = 0 : VelvatixSet.Fields("TaxF").Value = 0
            VelvatixSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If VELVATIXUser > "" Then VelvatixSet.Fields("UserID").Value = Left(VELVATIXUser, VelvatixSet.Fields("UserID").Size)
            VelvatixSet.Fields("Enteredfrom").Value = "SP"
            VelvatixSet.Fields("Area").Value = CsgnList
            VelvatixSet.Fields("BatchNo").Value = recBatchNo
            ' The GL flag here comes from Info.GLYN, not from the VELVATIXInfo flags that the
            ' customer path checks.
            If Infoset.Fields("GLYN").Value = True Then VelvatixSet.Fields("GLStatus").Value = "VELVATIX"
            VELVATIX.UpdateRec(VelvatixSet)

            VELVATIX.AddNewRec(StkSet)
            StkSet.Fields("Duedate").Value = DueDateDT
            StkSet.Fields("Reference").Value = Trim(VELVATIX.getO(velvatixO, 1, "SuppCode"))
            StkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
            StkSet.Fields("InvNo").Value = "Disc"
            StkSet.Fields("TrnType").Value = "GI"
            StkSet.Fields("FromArea").Value = CsgnIEGI
            StkSet.Fields("EnteredFrom").Value = "SP"
            StkSet.Fields("Supp").Value = 1

            ' The same tax-exclusive amount as SubTotal, stored negative for a positive discount.
            StkSet.Fields("Price").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) - (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Nett").Value = (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) - (Val(VELVATIX.getO(velvatixO, 1, "Discount")) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Desc").Value = "Discount Received"
            If VELVATIXUser > "" Then StkSet.Fields("UserID").Value = Left(VELVATIXUser, StkSet.Fields("UserID").Size)
            VELVATIX.UpdateRec(StkSet)

            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the next batch number and, when UpdateCounter is -1, saves it back; any other value
    ''' only looks ahead. The result is also left in recBatchNo.
    ''' </summary>
    Public Function NextBatchNo(UpdateCounter As Integer) As Long
        Dim WrkSet As DAO.Recordset
        recBatchNo = 0
        ' A per-area counter is used only when an area is given and BusInfo enables consignment
        ' numbering; otherwise Info's Recbatchno is the counter.
        If CsgnIEGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            WrkSet = Pbsdb.OpenRecordset("CsgnArea") : WrkSet.Index = "Area"
            ' Seek relies on the "Area" index set just above.
            WrkSet.Seek("=", CsgnIEGI)

            If WrkSet.NoMatch = False Then
                ' For example, a stored Batchno of 41 returns 42, and with -1 the row is updated
                ' to 42. A Null value is treated as 0 through the & "" step.
                recBatchNo = Val(WrkSet.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    VELVATIX.EditRec(WrkSet)
                    WrkSet.Fields("Batchno").Value = recBatchNo
                    VELVATIX.UpdateRec(WrkSet)
                End If
            Else
                ' When no CsgnArea row matches the area, 0 is returned and no counter is changed.
                recBatchNo = 0
            End If

            WrkSet.Close()
        Else
            ' This branch reads Recbatchno without the & "" guard used in the area branch.
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value) + 1
            If UpdateCounter = -1 Then
                VELVATIX.EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                VELVATIX.UpdateRec(Infoset)
            End If
        End If
        Return recBatchNo
    End Function

    ''' <summary>
    ''' Maps a tax code letter A to H onto the matching TaxRate field of VELVATIXInfo. Any other
    ''' code, including lower case, yields 0. The Single rate is returned converted to a String.
    ''' </summary>
    Public Function Taxpc(Cde As String) As String
        Dim rate As Single = 0
        If Cde = "A" Then rate = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then rate = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then rate = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then rate = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then rate = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then rate = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then rate = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then rate = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return rate
    End Function

    Public Function NextNumberSeriesDAO(QOI As String, UpdateCounter As Integer) As String    'QOI = I Invoice, C Credit, X Transfer  UpdateCounter = -1 => Update & return, otherwise return only
        ' Each call replaces CsgnFrom with the header's CsgnFrom column; only transfers ("X") seek
        ' on it.
        CsgnFrom = VELVATIX.getO(velvatixO, 1, "CsgnFrom")
        Dim WrkSet As DAO.Recordset
        Dim WrkNewNo As Double
        ' The test uses CsgnList, where NextBatchNo tests CsgnIEGI.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            WrkSet = Pbsdb.OpenTable("CsgnArea")
            WrkSet.Index = "Area"
            If QOI = "X" Then
                ' Transfers are numbered from the source area; invoices and credits use CsgnList.
                WrkSet.Seek("=", CsgnFrom)
            Else
                WrkSet.Seek("=", CsgnList)
            End If

            If WrkSet.NoMatch = False Then
                If UpdateCounter = -1 Then
                    VELVATIX.EditRec(WrkSet)
                    ' When updating, the counter is incremented in place and the new value becomes
                    ' the result. For example, a stored CreditNo of 56 becomes 57 and 57 is
                    ' returned.
                    If QOI = "I" Then WrkSet.Fields("InvoiceNo").Value = Val(WrkSet.Fields("InvoiceNo").Value & "") + 1 : WrkNewNo = Val(WrkSet.Fields("InvoiceNo").Value & "")
                    If QOI = "C" Then WrkSet.Fields("CreditNo").Value = Val(WrkSet.Fields("CreditNo").Value & "") + 1 : WrkNewNo = Val(WrkSet.Fields("CreditNo").Value & "")
                    If QOI = "X" Then WrkSet.Fields("TransferNo").Value = Val(WrkSet.Fields("TransferNo").Value & "") + 1 : WrkNewNo = Val(WrkSet.Fields("TransferNo").Value & "")
                    ' Updating any series also advances the area's Batchno and leaves it in
                    ' recBatchNo. This is how the credit path gets its BatchNo without calling
                    ' NextBatchNo.
                    recBatchNo = Val(WrkSet.Fields("Batchno").Value) + 1
                    WrkSet.Fields("Batchno").Value = recBatchNo
                    VELVATIX.UpdateRec(WrkSet)
                Else
                    ' The look-ahead path returns stored+1 without writing anything, and leaves
                    ' recBatchNo untouched.
                    If QOI = "I" Then WrkNewNo = Val(WrkSet.Fields("InvoiceNo").Value & "") + 1
                    If QOI = "C" Then WrkNewNo = Val(WrkSet.Fields("CreditNo").Value & "") + 1
                    If QOI = "X" Then WrkNewNo = Val(WrkSet.Fields("TransferNo").Value & "") + 1
                End If
            Else
                ' An area with no CsgnArea row gives 0, so the caller receives the prefix followed
                ' by "0".
                WrkNewNo = 0
            End If

            WrkSet.Close()
        Else
            ' Uses the global counters on Info, with Recbatchno standing in for the area Batchno.
            If UpdateCounter = -1 Then
                VELVATIX.EditRec(Infoset)
                If QOI = "I" Then Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1 : WrkNewNo = Val(Infoset.Fields("InvoiceNo").Value & "")
                If QOI = "C" Then Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1 : WrkNewNo = Val(Infoset.Fields("CreditNo").Value & "")
                If QOI = "X" Then Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1 : WrkNewNo = Val(Infoset.Fields("TransferNo").Value & "")
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value) + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                VELVATIX.UpdateRec(Infoset)
            Else
                If QOI = "I" Then WrkNewNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then WrkNewNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then WrkNewNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If
        End If

        ' Str puts a leading space before positive numbers, and Trim removes it. With prefix "CR"
        ' and 57 this returns "CR57".
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(WrkNewNo))

    End Function

End Class

' Posts a customer receipt, or an application of existing credit, against open transaction rows in
' two Access databases through DAO. A caller sets dbLocation, dxTransaction and optionally
' PostingUID, then calls ProcessTransaction, which unpacks the input into header rows and item
' rows and hands control to CashOpen. CashOpen opens every recordset and runs CashOpenUpdate and
' the posting bookkeeping inside one DBEngine transaction, rolling back and closing everything on
' failure. The recordsets, the unpacked arrays and the batch number are class fields shared by
' every step, so OpenRecordsets must run before NextBatchNo or Taxpc can read them.
Imports DAO

Public Class UpdateCashOpen
    ''' <summary>
    ''' Raised from the Status setter before the new text is stored, and only when it differs from
    ''' the current text.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)

    Dim _dbLocation As String
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Dim _dxTransaction As String
    ''' <summary>
    ''' Packed input for ProcessTransaction: a header table and an item table, encoded with the ~~,
    ''' ~_ and ~| tokens and ^ for &amp;.
    ''' </summary>
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    Dim _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' _Status starts as Nothing, which VB compares equal to an empty string, so a first
            ' assignment of "" raises nothing; repeating the same message also raises only once.
            If Not value = _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Dim _PostingUID As Double
    ''' <summary>
    ''' Zero makes CashOpen store the whole transaction through StorePostingData; any other value is
    ''' written to BusInfo.LastPostingUID instead.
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
    ''' Header rows; every header field is read from row 1 through getO, so a header table with
    ''' fewer rows makes those reads fail inside the Try blocks.
    ''' </summary>
    Dim velvatixO() As String
    ''' <summary>
    ''' Item rows; CashOpenUpdate loops from index 1, so element 0 is never posted as an item.
    ''' </summary>
    Dim stkO() As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbPwd As String = "YOUR_DB_PASSWORD"
    Dim dbOpen As Boolean = False

    'Create objects for Database access
    Dim DBEngine As DAO.DBEngine = New DAO.DBEngine
    Dim Pbsdb As Database
    Dim Pbodb As Database
    Dim Infoset As Recordset
    Dim Pbsinfoset As Recordset
    Dim Businfoset As Recordset
    Dim InvPmtSet As Recordset
    Dim CustSet As Recordset
    Dim CashSet As Recordset
    Dim VelvatixSet As Recordset
    Dim CGrphSet As Recordset
    ''' <summary>
    ''' Holds -1 only between BeginTrans and CommitTrans, so the Catch in CashOpen rolls back only a
    ''' transaction that was actually started.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Dim Mth As Integer
    Dim Yr As Integer
    Dim VelvatixDate As String
    Dim CsgnWH As String
    Dim CsgnIE As String
    Dim CsgnList As String
    Dim VELVATIXUser As String
    Dim CsgnYN As Boolean
    Dim recBatchNo As Double
    Dim InvoiceNo As Double


    ''' <summary>
    ''' This unpacks dxTransaction into header rows (velvatixO) and item rows (stkO), then posts.
    ''' Errors are reported through Status with a leading "!" and are not thrown to the caller.
    ''' </summary>
    Public Sub ProcessTransaction()
        'Transaction input parameter:
        Try
            Dim transPart() As String
            Dim TRXstring As String = _dxTransaction
            ' The escape tokens are turned into the VELVATIX separators before splitting. Split
            ' uses only the first character of each separator (CChar).
            If TRXstring > "" Then
                ' "^" is swapped first, so the separator replacements that follow work on the text
                ' with ampersands already restored.
                TRXstring = TRXstring.Replace("^", "&")
                TRXstring = TRXstring.Replace("~~", VELVATIX.splitTables)
                TRXstring = TRXstring.Replace("~_", VELVATIX.splitColumns)
                TRXstring = TRXstring.Replace("~|", VELVATIX.splitRows)

                ' If the input has no table separator, transPart(1) does not exist and the index
                ' error surfaces as a "!" Status.
                transPart = TRXstring.Split(CChar(VELVATIX.splitTables))
                velvatixO = transPart(0).Split(CChar(VELVATIX.splitRows))
                stkO = transPart(1).Split(CChar(VELVATIX.splitRows))
                CashOpen()
            Else
                ' A Nothing input also lands here, because VB compares Nothing equal to "".
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole posting: it reads the settings outside the transaction, then makes the
    ''' receipt update and the posting record commit or roll back together.
    ''' </summary>
    Private Sub CashOpen()
        Try
            DBBeginTrans = 0
            OpenRecordsets()
            ' CsgnIE must be set before CashOpenUpdate runs, because NextBatchNo uses it to choose
            ' which batch counter to advance.
            CsgnIE = VELVATIX.getO(velvatixO, 1, "CsgnIE")
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            VelvatixDate = Trim(Infoset.Fields("VelvatixDate").Value & "")
            ' The text from the field is converted to Boolean on assignment, so an empty field
            ' throws here, before any transaction is open.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""

            ' Everything from the batch counter increment through the posting record is written
            ' inside this transaction.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating Receipt..."
            If Not CashOpenUpdate() Then
                Throw New Exception("Error-InfoUpdate " & VELVATIX.errorMessage)
            End If

            Status = "Finalising Update ..."
            If _PostingUID = 0 Then
                If Not VELVATIX.StorePostingData(_dbLocation, dbPwd, _dxTransaction, "CR") Then
                    Throw New Exception("Error-Storing PostingData to VELVATIXPost " & VELVATIX.errorMessage)
                End If
            Else
                Businfoset.MoveFirst()
                VELVATIX.EditRec(Businfoset)
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
                VELVATIX.UpdateRec(Businfoset)
            End If

            ' Commit comes before closing; if closing then fails, DBBeginTrans is already 0, so
            ' the committed changes stay and only a "!" Status is reported.
            DBEngine.CommitTrans()
            DBBeginTrans = 0
            If Not CloseRecordsets() Then
                Throw New Exception("Error-Closing Recordsets " & VELVATIX.errorMessage)
            End If

            Status = "Completed..."
        Catch ex As Exception
            ' CloseRecordsets is called again on this path and its result is ignored, so the
            ' original error message is the one reported.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' Opens both databases with the same password and positions the single-record settings tables;
    ''' Seek needs table-type recordsets with Index set, which is why each index is assigned here.
    ''' </summary>
    Private Sub OpenRecordsets()
        'Open all Recordsets for this stored procedure
        Pbsdb = DBEngine.OpenDatabase(dbLocation + "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation + "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        CustSet = Pbsdb.OpenRecordset("Customer")
        CashSet = Pbsdb.OpenRecordset("Pbstrans")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")
        ' Pbstrans is opened twice, so the CashSet seeks and edits and the new VelvatixSet row use
        ' independent cursors.
        VelvatixSet = Pbsdb.OpenRecordset("Pbstrans")
        CashSet.Index = "ID"
        VelvatixSet.Index = "ID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        ' CGrphSet is later sought with three key values (customer, year, month), so its CustCode
        ' index must cover those fields.
        CGrphSet.Index = "CustCode"
        ' The settings tables are read only at their current record, so they are moved to the
        ' first one.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub


    ''' <summary>
    ''' The null-conditional calls let this run after a partly failed OpenRecordsets; the first
    ''' Close that throws skips the rest and returns False with its message.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        'Close all open recordsets and databases
        Try
            Infoset?.Close()
            Pbsinfoset?.Close()
            Businfoset?.Close()
            CustSet?.Close()
            InvPmtSet?.Close()
            CashSet?.Close()
            CGrphSet?.Close()
            VelvatixSet?.Close()
            Pbsdb?.Close()
            Pbodb?.Close()
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' For each item it adds the Apply amount to the matching Pbstrans row, writes an InvPmt row,
    ''' then ages the remaining balance by month. When Received plus Discount is non-zero, it also
    ''' writes the customer's aging totals, adds to the monthly graph row and appends one CR row.
    ''' Any failure is returned as False with VELVATIX.errorMessage set.
    ''' </summary>
    Private Function CashOpenUpdate() As Boolean
        Try
            Dim VelvatixCustCode As String
            Dim invApply As Double
            Dim ItemTot As Double
            Dim ItemBal As Double
            Dim discPmt As Double 'discount on amount applied
            Dim taxPmt As Double
            Dim ItemAge As String
            Dim C0 As Double 'Current value of invoice before this transaction
            Dim C30 As Double
            Dim C60 As Double
            Dim C90 As Double
            Dim Future As Double
            Dim O120 As Double
            Dim Apply0 As Double
            Dim Apply30 As Double
            Dim Apply60 As Double
            Dim Apply90 As Double
            Dim velvatixDueDate As String
            Dim velvatixTrnDate As Date
            Dim DueDate As Date
            Dim InvDate As Date
            Dim Disc As Double
            Dim InvAge As Double
            Dim VelvatixAge As Double
            Dim j As Integer

            VelvatixCustCode = Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))
            C0 = 0
            C30 = 0
            C60 = 0
            C90 = 0
            Future = 0
            O120 = 0
            Apply0 = 0
            Apply30 = 0
            Apply60 = 0
            Apply90 = 0

            'Get next Batch Number and set in rpPost 
            recBatchNo = NextBatchNo(-1)

            Disc = Val(VELVATIX.getO(velvatixO, 1, "Discount"))
            ' Zero means no money or discount arrived, only existing credit is being applied:
            ' LastPaid is left alone, rows are marked Disputed "C", and the customer block below
            ' is skipped.
            invApply = Val(VELVATIX.getO(velvatixO, 1, "Received")) + Val(VELVATIX.getO(velvatixO, 1, "Discount"))
            velvatixDueDate = Trim(VELVATIX.getO(velvatixO, 1, "Date"))
            ' The header date text is converted implicitly, so an unparseable date throws here.
            velvatixTrnDate = VELVATIX.getO(velvatixO, 1, "Date")
            ' The Info posting date is the reference point that every item is aged against.
            InvDate = CDate(Infoset.Fields("VELVATIXDate").Value)

            'Loop to process StkData
            For j = 1 To stkO.Length - 1  'rpPost
                ' An unknown ID aborts the whole batch, and CashOpen then rolls back the rows
                ' already edited.
                CashSet.Seek("=", Trim(VELVATIX.getO(stkO, j, "ID")))
                If CashSet.NoMatch Then Throw New Exception("ID - " & Trim(VELVATIX.getO(stkO, j, "ID")) & " Not Found.")

                ItemTot = Val(VELVATIX.getO(stkO, j, "Apply"))

                ' PROCESS CASH FILE HERE
                If ItemTot <> 0 Then  'only do it for pmts
                    If VELVATIX.EditRec(CashSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
                    ' Paid grows by the applied amount and UnPaid is recomputed from Total; e.g.
                    ' Total 100, Paid 20, Apply 30 gives Paid 50, UnPaid 50.
                    CashSet.Fields("Paid").Value = Val(CashSet.Fields("Paid").Value & "") + ItemTot
                    CashSet.Fields("UnPaid").Value = Val(CashSet.Fields("Total").Value & "") - Val(CashSet.Fields("Paid").Value & "")

                    If invApply <> 0 Then   'Date always set, but only for receipts on accounts
                        CashSet.Fields("LastPaid").Value = velvatixDueDate
                    Else
                        CashSet.Fields("Disputed").Value = "C"
                    End If

                    ' get the discount if total Outstanding pmt       
                    If Disc <> 0 And invApply <> 0 Then
                        ' The header discount is shared out by each item's part of the amount:
                        ' Disc 10, invApply 200, ItemTot 50 gives 2.5.
                        discPmt = Disc * (ItemTot / invApply)
                        CashSet.Fields("Discount").Value = Val(CashSet.Fields("Discount").Value & "") + discPmt
                    End If
                    If VELVATIX.UpdateRec(CashSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)

                    '--------- Create InvPmtSet ---------
                    If VELVATIX.AddNewRec(InvPmtSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
                    InvPmtSet.Fields("TrnDate").Value = velvatixDueDate
                    InvPmtSet.Fields("ApplyDate").Value = Trim(CashSet.Fields("DueDate").Value & "") 'NOTE: This should probably be Receipt transaction Date!
                    InvPmtSet.Fields("CustSupp").Value = Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))
                    InvPmtSet.Fields("Reference").Value = "CR" & Trim(VELVATIX.getO(velvatixO, 1, "Reference"))
                    ' get taxPmt portion representing stkData Apply   
                    If Val(CashSet.Fields("Total").Value & "") <> 0 Then
                        taxPmt = Val(CashSet.Fields("GST").Value & "") * ItemTot / Val(CashSet.Fields("Total").Value & "")
                    Else
                        taxPmt = 0
                    End If
                    InvPmtSet.Fields("Amount").Value = ItemTot
                    InvPmtSet.Fields("Invno").Value = Trim(CashSet.Fields("InvNo").Value & "")
                    InvPmtSet.Fields("GST").Value = taxPmt
                    If Trim(VELVATIX.getO(velvatixO, 1, "Reference")) > "" Then
                        InvPmtSet.Fields("ChequeNo").Value = Trim(VELVATIX.getO(velvatixO, 1, "Reference"))
                    End If
                    ' The batch number also forms the ID of the CR row added below, which ties
                    ' these payment rows to it.
                    InvPmtSet.Fields("Batch").Value = recBatchNo
                    If Trim(VELVATIX.getO(velvatixO, 1, "BankAccount")) > "" Then
                        InvPmtSet.Fields("GLCode").Value = Trim(VELVATIX.getO(velvatixO, 1, "BankAccount"))
                    End If

                    If VELVATIX.UpdateRec(InvPmtSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
                End If

                ' now do the aging of the receipted amt on account
                ItemBal = Val(CashSet.Fields("UnPaid").Value & "")
                ' An empty or invalid DueDate throws and aborts the batch.
                DueDate = CDate(Trim(CashSet.Fields("DueDate").Value & ""))
                ' These values are Year * 12 + Month for the due date and the posting date,
                ' and the bucket tests below compare only them. The tests run in order, so a
                ' later match overrides an earlier one. An age above the posting value stays
                ' "F".
                VelvatixAge = Year(DueDate) * 12 + Month(DueDate)
                InvAge = Year(InvDate) * 12 + Month(InvDate)
                ItemAge = "F" 'place holder

                ' With posting value P, a due value of P-1 gives T and P-3 gives N, while P-5
                ' matches both <= tests, so the later one wins and gives O.
                If VelvatixAge = InvAge Then ItemAge = "C"
                If VelvatixAge = InvAge - 1 Then ItemAge = "T"
                If VelvatixAge = InvAge - 2 Then ItemAge = "S"
                If VelvatixAge <= InvAge - 3 Then ItemAge = "N"
                If VelvatixAge <= InvAge - 4 Then ItemAge = "O"

                If ItemAge = "C" Then
                    C0 = C0 + ItemBal
                    Apply0 = Apply0 + ItemTot
                End If

                If ItemAge = "T" Then
                    C30 = C30 + ItemBal
                    Apply30 = Apply30 + ItemTot
                End If

                If ItemAge = "S" Then
                    C60 = C60 + ItemBal
                    Apply60 = Apply60 + ItemTot
                End If

                ' O items are added to C90 as well as O120, so NinetyDays includes them,
                ' ActualNinetyDays subtracts them back out, and Total counts them once.
                If ItemAge = "N" Or ItemAge = "O" Then
                    C90 = C90 + ItemBal
                    Apply90 = Apply90 + ItemTot
                End If
                If ItemAge = "O" Then
                    O120 = O120 + ItemBal
                End If

                ' Future-dated balances are kept apart from Total, but their applied amount is
                ' still reported under Apply0.
                If ItemAge = "F" Then
                    Future = Future + ItemBal
                    Apply0 = Apply0 + ItemTot
                End If
                CashSet.MoveNext()
            Next j   'rpPost

            ' Accumulate aging values in the Customer
            If invApply <> 0 Then
                CustSet.Seek("=", VelvatixCustCode)
                If VELVATIX.EditRec(CustSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)

                ' These fields are assigned, not added to, so they hold the sums over the items in
                ' this transaction only.
                CustSet.Fields("Current").Value = C0
                CustSet.Fields("ThirtyDays").Value = C30
                CustSet.Fields("SixtyDays").Value = C60
                CustSet.Fields("NinetyDays").Value = C90
                CustSet.Fields("ActualNinetyDays").Value = C90 - O120
                CustSet.Fields("120Days").Value = O120
                CustSet.Fields("Total").Value = C0 + C30 + C60 + C90

                CustSet.Fields("Future").Value = Future
                'Update LastPdDate in Customer
                CustSet.Fields("LastPdDate").Value = velvatixDueDate
                ' Equals invApply: received plus discount.
                CustSet.Fields("LastPdAmt").Value = (Val(VELVATIX.getO(velvatixO, 1, "Received")) + Val(VELVATIX.getO(velvatixO, 1, "Discount")))
                CustSet.Fields("RecMtd").Value = Val(CustSet.Fields("RecMtd").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Received"))
                CustSet.Fields("RecYtd").Value = Val(CustSet.Fields("RecYtd").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Received"))
                ' Left to the field's Size cuts the text to the column width, so an overlong value
                ' cannot make the update fail.
                CustSet.Fields("Bank").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Bank")), CustSet.Fields("Bank").Size)
                CustSet.Fields("Branch").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Branch")), CustSet.Fields("Branch").Size)
                CustSet.Fields("Drawer").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Drawer")), CustSet.Fields("Drawer").Size)
                'Update Pmt History for that customer in customers record
                CustSet.Fields("LastModified").Value = VelvatixDate
                CustSet.Fields("BatchNo").Value = recBatchNo
                If VELVATIX.UpdateRec(CustSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)

                'Create and Update Customer graph
                Yr = Year(velvatixTrnDate)
                Mth = Month(velvatixTrnDate)
                ' One graph row per customer and header month; a missing row is created with its
                ' key fields before the receipt is added.
                CGrphSet.Seek("=", VelvatixCustCode, Yr, Mth)
                If Not CGrphSet.NoMatch Then
                    If VELVATIX.EditRec(CGrphSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
                Else
                    VELVATIX.AddNewRec(CGrphSet)
                    CGrphSet.Fields("CustCode").Value = VelvatixCustCode
                    CGrphSet.Fields("Year").Value = Yr
                    CGrphSet.Fields("Month").Value = Mth
                End If
                ' Only the amount received is added here; the discount is not.
                CGrphSet.Fields("RcptVal").Value = Val(CGrphSet.Fields("RcptVal").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Received"))
                If VELVATIX.UpdateRec(CGrphSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)

                If VELVATIX.AddNewRec(VelvatixSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
                VelvatixSet.Fields("CustCode").Value = Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))
                VelvatixSet.Fields("Name").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Name")), VelvatixSet.Fields("Name").Size)
                VelvatixSet.Fields("Address1").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address1")), VelvatixSet.Fields("Address1").Size)
                VelvatixSet.Fields("Address2").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address2")), VelvatixSet.Fields("Address2").Size)
                VelvatixSet.Fields("Address3").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address3")), VelvatixSet.Fields("Address3").Size)
                VelvatixSet.Fields("Received").Value = Val(VELVATIX.getO(velvatixO, 1, "Received"))
                VelvatixSet.Fields("Discount").Value = Val(VELVATIX.getO(velvatixO, 1, "Discount"))
                VelvatixSet.Fields("Reference").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Reference")), VelvatixSet.Fields("Reference").Size)
                VelvatixSet.Fields("Drawer").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Drawer")), VelvatixSet.Fields("Drawer").Size)
                VelvatixSet.Fields("Bank").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Bank")), VelvatixSet.Fields("Bank").Size)
                VelvatixSet.Fields("Branch").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Branch")), VelvatixSet.Fields("Branch").Size)
                If Pbsinfoset.Fields("ReceiptSM").Value = True Then
                    ' The salesman is the SPList text up to the position of " -", so "AB - Name"
                    ' gives position 3 and stores "AB "; with no dash the position is 0 and the
                    ' field is set empty.
                    Dim dashPosition As Integer = InStr(Trim(VELVATIX.getO(velvatixO, 1, "SPList")), " -")
                    VelvatixSet.Fields("SalesMan").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "SPList")), dashPosition)
                End If
                VelvatixSet.Fields("DueDate").Value = velvatixDueDate
                VelvatixSet.Fields("Area").Value = CsgnIE
                VelvatixSet.Fields("Date").Value = VelvatixDate
                VelvatixSet.Fields("Billto").Value = VelvatixCustCode
                ' Str puts a leading space before a positive number and Trim removes it, so batch
                ' 42 gives "CR42".
                VelvatixSet.Fields("ID").Value = "CR" & Trim(Str(recBatchNo))
                VelvatixSet.Fields("TrnType").Value = "CR"
                VelvatixSet.Fields("Date").Value = VelvatixDate
                VelvatixSet.Fields("Apply0").Value = Apply0
                VelvatixSet.Fields("Apply30").Value = Apply30
                VelvatixSet.Fields("Apply60").Value = Apply60
                VelvatixSet.Fields("Apply90").Value = Apply90
                VelvatixSet.Fields("BatchNo").Value = recBatchNo
                VelvatixSet.Fields("PmtMethod").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "PmtType")), 1)
                VelvatixSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
                VelvatixSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
                ' Info.ShiftNo is not advanced here; the row is tagged with the shift after it.
                VelvatixSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
                VelvatixSet.Fields("UserID").Value = Left(VELVATIXUser, VelvatixSet.Fields("UserID").Size)
                VelvatixSet.Fields("Enteredfrom").Value = "CR"
                VelvatixSet.Fields("GLCtrl").Value = Trim(VELVATIX.getO(velvatixO, 1, "BankAccount"))
                If invApply = 0 Then
                    VelvatixSet.Fields("Reference").Value = "Apply" 'Indicates Cash opening Application
                End If
                ' The row is flagged for GL pickup only when sales integration is on and receipt
                ' integration is not switched off.
                If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
                    VelvatixSet.Fields("GLStatus").Value = "VELVATIX"
                End If
                If VELVATIX.UpdateRec(VelvatixSet) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
            End If
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

    '******* UTILITY FUNCTIONS *********
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        'Derive the next Batch No for this pbstrans
        recBatchNo = 0
        If (CsgnIE > "") And (Businfoset.Fields("CsgnInvoiceNumbers").Value = True) Then
            Dim CsgnAreaset As Recordset = Pbsdb.OpenRecordset("CsgnArea")
            CsgnAreaset.Index = "Area"
            CsgnAreaset.Seek("=", CsgnIE)
            If Not CsgnAreaset.NoMatch Then
                ' e.g. a stored Batchno of 41 returns 42, and with -1 writes 42 back.
                recBatchNo = Val(CsgnAreaset.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    If VELVATIX.EditRec(CsgnAreaset) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
                    CsgnAreaset.Fields("Batchno").Value = recBatchNo
                    If VELVATIX.UpdateRec(CsgnAreaset) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
                End If
            Else
                ' An area with no CsgnArea row gets batch 0 and no counter is changed.
                recBatchNo = 0
            End If
            CsgnAreaset.Close()
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value) + 1
            If UpdateCounter = -1 Then
                If VELVATIX.EditRec(Infoset) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If VELVATIX.UpdateRec(Infoset) = False Then Throw New Exception("ErrorUpdate " & VELVATIX.errorMessage)
            End If
        End If
        Return recBatchNo
    End Function

    ''' <summary>
    ''' Reads the rate from the VELVATIXInfo record; any code other than "A" to "H" returns "0", and
    ''' a rate of 12.5 returns "12.5".
    ''' </summary>
    Public Function Taxpc(ByVal Cde As String) As String
        ' Extract the tax percent value for a given tax code (A - H)
        Dim TaxRate As Single = 0
        If Cde = "A" Then TaxRate = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then TaxRate = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then TaxRate = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then TaxRate = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then TaxRate = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then TaxRate = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then TaxRate = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then TaxRate = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return CStr(TaxRate)
    End Function
End Class

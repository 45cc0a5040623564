' Applies a supplier payment, carried in an encoded transaction string, to open Pbstrans invoices
' in the VELVATIX.Mdb Access database through DAO. ProcessTransaction decodes the string into a
' header table and a line table. InvoiceInfo then opens the recordsets, runs PmtOpenUpdate inside
' one DAO transaction, records the posting and commits, rolling back on failure. PmtOpenUpdate
' edits each listed invoice, writes InvPmt rows, re-ages the supplier balance, updates the monthly
' SuppGrph row and adds a CR receipt row to Pbstrans. All recordsets are class fields shared by
' these methods, so OpenRecordsets must run before the others and CloseRecordsets after them;
' progress and errors reach callers only through Status, with error text prefixed by "!".
Imports System

Public Class UpdatePmtOpen
    ''' <summary>
    ''' Raised by the Status setter with the new text, and only when that text differs from the
    ''' previous value; failures arrive here as text starting with "!".
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' Folder holding VELVATIX.Mdb and PBO.Mdb; OpenRecordsets joins the file names to it with a
    ''' backslash.
    ''' </summary>
    Public Property dbLocation() As String
    ''' <summary>
    ''' Encoded payment with two tables separated by "~~", rows by "~|" and columns by "~_", where
    ''' "^" stands for "&amp;"; the first table is the header and the second holds the invoice
    ''' lines.
    ''' </summary>
    Public Property dxTransaction() As String
    Private _Status As String
    Public Property Status() As String
        Set(ByVal value As String)
            ' The comparison runs before storing, so repeating the same message raises no event;
            ' on the first assignment _Status is Nothing, which VB string comparison treats as
            ' empty text, so setting "" first raises nothing.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
        Get
            Return _Status
        End Get
    End Property
    ''' <summary>
    ''' Zero means the raw transaction is stored through VELVATIX.StorePostingData under type "SP";
    ''' any other value is written to BusInfo.LastPostingUID instead.
    ''' </summary>
    Public Property PostingUID() As Double

    ' Private Variable Declaration -------------------------------------------------------------------------------------------------------
    Dim velvatixO() As String
    ''' <summary>
    ''' Invoice line rows from the second table; each row from 1 onward names a Pbstrans ID and an
    ''' Apply amount, while velvatixO holds the header rows read with getO at row 1.
    ''' </summary>
    Dim stkO() As String
    Dim dbPwd As String = "<database-password>"
    Dim dbOpen As Boolean = False
    ''' <summary>
    ''' One DAO engine per instance; its BeginTrans, CommitTrans and Rollback bracket the writes
    ''' made under InvoiceInfo.
    ''' </summary>
    Dim DBEngine As DAO.DBEngine = New DAO.DBEngine
    Dim Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database
    Dim Infoset As DAO.Recordset
    Dim Pbsinfoset As DAO.Recordset
    Dim Businfoset As DAO.Recordset
    Dim InvPmtSet As DAO.Recordset
    Dim SuppSet As DAO.Recordset
    Dim CashSet As DAO.Recordset
    Dim VelvatixSet As DAO.Recordset
    Dim SGrphSet As DAO.Recordset
    Dim GLInfoSet As DAO.Recordset
    ''' <summary>
    ''' Tracks whether BeginTrans has run, so the error path in InvoiceInfo rolls back only when a
    ''' transaction is actually open.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""

    Dim Mth As Integer
    Dim Yr As Integer
    Dim VelvatixDate As String
    Dim CsgnWH As String
    Dim CsgnIE As String
    Dim CsgnList As String
    Dim VELVATIXUser As String
    Dim CsgnYN As Boolean
    ''' <summary>
    ''' Batch number shared by the InvPmt, Pbstrans and Supplier writes of one payment; NextBatchNo
    ''' assigns this field as well as returning the value.
    ''' </summary>
    Dim recBatchNo As Double
    Dim InvoiceNo As Double

    ' MAIN ROUTINE -----------------------------------------------------------------------------------------------------------------------

    Public Sub ProcessTransaction()
        Dim nO() As String
        Try
            ' Distribute dxTransaction to working variables
            Dim f As String = _dxTransaction
            ' Nothing and "" both compare as empty here, so neither reaches the parser.
            If f > "" Then
                ' "^" is restored to "&" first, then the escape pairs become the VELVATIX
                ' separator characters the splits below use.
                f = f.Replace("^", "&")
                f = f.Replace("~~", VELVATIX.splitTables)
                f = f.Replace("~_", VELVATIX.splitColumns)
                f = f.Replace("~|", VELVATIX.splitRows)
                ' A string with no table separator leaves nO with a single element, so nO(1)
                ' throws and the catch reports it as a "!" status.
                nO = f.Split(VELVATIX.splitTables)
                velvatixO = nO(0).Split(VELVATIX.splitRows)
                stkO = nO(1).Split(VELVATIX.splitRows)
                Call InvoiceInfo()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub

    ' Service Sub  --------------------------------------------------------------------------------------------------------------------

    Private Sub InvoiceInfo()

        Try
            ' Reset before anything can fail, so an error in OpenRecordsets or in the field reads
            ' below skips Rollback.
            DBBeginTrans = 0
            ' Must come first: the Info fields read next and every later step use these
            ' recordsets.
            OpenRecordsets()
            CsgnIE = getO(velvatixO, 1, "CsgnIE")
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            VelvatixDate = Trim(Infoset.Fields("VelvatixDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            ' The transaction starts only after the reads, so everything from the batch counter
            ' bump in NextBatchNo to the posting record commits or rolls back as one unit.
            DBEngine.BeginTrans()
            DBBeginTrans = True
            'SP UPDATE CALL
            Status = "Updating Payment..."
            If PmtOpenUpdate() = False Then Throw New Exception("Error-Payment Update " & errorMessage)
            'FINALIZING
            Status = "Finalising Update ..."
            If _PostingUID = 0 Then
                If VELVATIX.StorePostingData(_dbLocation, dbPwd, _dxTransaction, "SP") = False Then
                    Throw New Exception("Error-Storing PostingData to VELVATIXPost " & errorMessage)
                End If
            Else
                ' Repositions BusInfo on its first record before the edit, the record
                ' OpenRecordsets selected.
                Businfoset.MoveFirst()
                VELVATIX.EditRec(Businfoset)
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
                VELVATIX.UpdateRec(Businfoset)
            End If
            ' The commit happens before closing, so a failure while closing cannot undo the
            ' payment; DBBeginTrans is cleared so the catch does not roll back a committed
            ' transaction.
            DBEngine.CommitTrans()
            DBBeginTrans = False
            If CloseRecordsets() = False Then Throw New Exception("Error-Closing () " & errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            ' CloseRecordsets is called here even if it already failed once; its null checks let
            ' it run when OpenRecordsets stopped partway.
            If DBBeginTrans = True Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ' Private Functions -------------------------------------------------------------------------------------------------------

    Private Sub OpenRecordsets()
        ' Both databases take the same password, passed to DAO in the connect string after
        ' ";pwd=".
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)


        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        SuppSet = Pbsdb.OpenRecordset("Supplier")
        ' CashSet and VelvatixSet both open Pbstrans. Adding the receipt through VelvatixSet leaves
        ' CashSet's current invoice untouched.
        CashSet = Pbsdb.OpenRecordset("Pbstrans")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SGrphSet = Pbsdb.OpenRecordset("SuppGrph")
        VelvatixSet = Pbsdb.OpenRecordset("Pbstrans")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")

        ' Seek works only on table-type recordsets with an Index set; these index names fix the
        ' keys that the Seek calls in PmtOpenUpdate match against.
        CashSet.Index = "ID"
        VelvatixSet.Index = "ID"
        SuppSet.Index = "SuppCode"
        InvPmtSet.Index = "Reference"
        SGrphSet.Index = "SuppCode"

        ' Info, VELVATIXInfo and BusInfo are read from their first record only.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub

    ''' <summary>
    ''' Closes recordsets before their databases. The ?. operator skips fields never opened; the
    ''' first Close that throws stops the rest, leaves its message in errorMessage and returns
    ''' False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset?.Close()
            Pbsinfoset?.Close()
            Businfoset?.Close()
            SuppSet?.Close()
            InvPmtSet?.Close()
            CashSet?.Close()
            SGrphSet?.Close()
            GLInfoSet?.Close()
            VelvatixSet?.Close()
            Pbsdb?.Close()
            Pbodb?.Close()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns False with errorMessage set instead of throwing, so InvoiceInfo decides on rollback.
    ''' When Received plus Discount is zero, the per-line edits still run, but the whole Supplier,
    ''' SuppGrph and Pbstrans block is skipped.
    ''' </summary>
    Private Function PmtOpenUpdate() As Boolean
        'RECEIPT UPDATE
        Try
            ' Common Variables
            Dim SuppCode As String
            Dim Total, LineCRV, TotalDisc, tBalance, lBTotal, lBGst As Double
            Dim RefDate, dbMonthCurrent As String
            Dim xCTotal, xT30Total, xT60Total, xT90Total, FutureTotal, xPC120Total As Double
            Dim BDate, dtDate, sgDate As Date
            Dim ActBCurrent, ActBT30, ActBT60, ActBT90 As Double
            Dim SmT30Total, SmT60Total, SmT90Total, GLCurrent, LmCreditTotal As Double
            Dim MonthPastdue, MonthCurrent As Double
            Dim NewDueDate As Date

            ' Common Variable Initialisation ---------------------------------------------------------
            SuppCode = Trim(getO(velvatixO, 1, "SuppCode"))
            xCTotal = 0
            xT30Total = 0
            xT60Total = 0
            xT90Total = 0
            FutureTotal = 0
            xPC120Total = 0
            ActBCurrent = 0
            ActBT30 = 0
            ActBT60 = 0
            ActBT90 = 0
            GLCurrent = 0
            SmT30Total = 0
            SmT60Total = 0
            SmT90Total = 0
            LmCreditTotal = 0
            ' Common routine  -----------------------------------------------------------------------
            recBatchNo = NextBatchNo(-1)
            TotalDisc = Val(getO(velvatixO, 1, "Discount"))

            ' Total counts the discount as paid: Received 90 and Discount 10 give Total 100, which
            ' is also the divisor for the discount split below.
            Total = Val(getO(velvatixO, 1, "Received")) + Val(getO(velvatixO, 1, "Discount"))
            RefDate = Trim(getO(velvatixO, 1, "Date"))
            ' CDate throws on an unparsable header Date, aborting the whole update.
            BDate = CDate(getO(velvatixO, 1, "Date"))
            ' Aging is measured against Info.VELVATIXDate, while SuppGrph later uses the header
            ' Date.
            sgDate = CDate(Infoset.Fields("VELVATIXDate").Value)

            ' Line rows start at 1, as header fields are read from velvatixO row 1.
            For i As Integer = 1 To stkO.Length - 1
                ' Each line is located through the ID index; a missing ID aborts the payment, and
                ' InvoiceInfo then rolls it back.
                CashSet.Seek("=", Trim(getO(stkO, i, "ID")))
                If CashSet.NoMatch = True Then Throw New Exception("ID - " & Trim(getO(stkO, i, "ID")) & " Not Found.")

                LineCRV = Val(getO(stkO, i, "Apply"))
                ' A zero Apply leaves the invoice unedited, but the line is still aged below, so
                ' its unpaid balance still counts toward the supplier totals.
                If LineCRV <> 0 Then
                    If EditRec(CashSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    ' Appending "" turns a Null field into text that Val reads as 0. UnPaid is
                    ' recomputed from Total minus the new Paid: Total 115, Paid 0 and Apply 46
                    ' give Paid 46 and UnPaid 69.
                    CashSet.Fields("Paid").Value = Val((CashSet.Fields("Paid").Value) & "") + LineCRV

                    CashSet.Fields("UnPaid").Value = Val((CashSet.Fields("Total").Value) & "") - Val((CashSet.Fields("Paid").Value) & "")
                    ' With a zero payment Total the line is flagged Disputed "C" instead of
                    ' receiving last-payment details.
                    If Total <> 0 Then
                        CashSet.Fields("LastPaid").Value = RefDate
                        CashSet.Fields("LastPDAmt").Value = LineCRV
                        If Trim(getO(velvatixO, 1, "Reference")) > "" Then
                            ' Left with the field Size cuts longer text to the column width.
                            CashSet.Fields("ChequeNo").Value = Left(Trim(getO(velvatixO, 1, "Reference")), CashSet.Fields("ChequeNo").Size)
                        End If
                        CashSet.Fields("PmtBatch").Value = CDbl(recBatchNo)
                        If Trim(getO(velvatixO, 1, "Note1")) > "" Then
                            CashSet.Fields("Note1").Value = Left(Trim(getO(velvatixO, 1, "Note1")), CashSet.Fields("Note1").Size)
                        End If
                    Else
                        CashSet.Fields("Disputed").Value = "C"
                    End If


                    ' Pro-Rata Discount
                    If TotalDisc <> 0 And Total <> 0 Then
                        lBTotal = TotalDisc * (LineCRV / Total)
                        CashSet.Fields("Discount").Value = Val((CashSet.Fields("Discount").Value) & "") + lBTotal
                    End If
                    ' One InvPmt row is added per line with a non-zero Apply, keyed by "SP" plus
                    ' the header Reference, and stays pending until UpdateRec.
                    If AddNewRec(InvPmtSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

                    ' INVPMT.dbf
                    InvPmtSet.Fields("TrnDate").Value = RefDate
                    InvPmtSet.Fields("ApplyDate").Value = Trim(CashSet.Fields("DueDate").Value & "")
                    InvPmtSet.Fields("CustSupp").Value = Trim(getO(velvatixO, 1, "SuppCode"))
                    InvPmtSet.Fields("Reference").Value = "SP" & Trim(getO(velvatixO, 1, "Reference"))
                    ' The invoice's GST share follows the applied fraction: GST 15 on Total 115
                    ' with Apply 46 gives 6; a zero Total avoids the division and records 0.
                    If Val(CashSet.Fields("Total").Value & "") <> 0 Then
                        lBGst = Val(CashSet.Fields("GST").Value & "") * LineCRV / Val(CashSet.Fields("Total").Value & "")
                    Else
                        lBGst = 0
                    End If
                    InvPmtSet.Fields("Amount").Value = LineCRV
                    If Trim((CashSet.Fields("InvNo").Value & "")) > "" Then
                        InvPmtSet.Fields("Invno").Value = Trim((CashSet.Fields("InvNo").Value & ""))
                    End If
                    InvPmtSet.Fields("GST").Value = lBGst
                    If Trim(getO(velvatixO, 1, "Reference")) > "" Then InvPmtSet.Fields("ChequeNo").Value = Trim(getO(velvatixO, 1, "Reference"))
                    InvPmtSet.Fields("Batch").Value = CDbl(recBatchNo)
                    If Trim((CashSet.Fields("GLCode").Value & "")) > "" Then InvPmtSet.Fields("GLCode").Value = Trim((CashSet.Fields("GLCode").Value & ""))
                    If UpdateRec(InvPmtSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

                End If
                ' Balance and due date are read after the edit, so the aging below uses the new
                ' UnPaid; an empty DueDate makes CDate throw.
                tBalance = Val((CashSet.Fields("UnPaid").Value & ""))
                NewDueDate = CDate(Trim((CashSet.Fields("DueDate").Value & "")))
                'DETERMINE PERIOD & UPDATE SUPPLIER.DBF
                '-----------------------------------------------------------
                MonthPastdue = Year(NewDueDate) * 12 + Month(NewDueDate)
                ' Year*12+Month turns a date into a month count, so differences survive a year
                ' boundary: month 12 of one year against month 1 of the next is one month apart
                ' and gives "T".
                MonthCurrent = Year(sgDate) * 12 + Month(sgDate)
                'PRIOR TO SUPPLIER GRAPH.dbf BEING WRITTEN
                dbMonthCurrent = "F"
                ' Same month gives "C", one month back "T", two back "S", three or more "N", and
                ' four or more is overwritten to "O"; a due month later than the current one keeps
                ' "F". Due month 3 against current month 5 of one year gives "S".
                If MonthPastdue = MonthCurrent Then dbMonthCurrent = "C"
                If MonthPastdue = MonthCurrent - 1 Then dbMonthCurrent = "T"
                If MonthPastdue = MonthCurrent - 2 Then dbMonthCurrent = "S"
                If MonthPastdue <= MonthCurrent - 3 Then dbMonthCurrent = "N"
                If MonthPastdue <= MonthCurrent - 4 Then dbMonthCurrent = "O"
                If dbMonthCurrent = "C" Then
                    xCTotal = xCTotal + tBalance
                    ActBCurrent = ActBCurrent + LineCRV
                End If
                If dbMonthCurrent = "T" Then
                    xT30Total = xT30Total + tBalance
                    ActBT30 = ActBT30 + LineCRV
                End If
                If dbMonthCurrent = "S" Then
                    xT60Total = xT60Total + tBalance
                    ActBT60 = ActBT60 + LineCRV
                End If
                ' "O" balances land in both the 90-day and 120-day totals, so NinetyDays already
                ' includes the 120-day amount.
                If dbMonthCurrent = "N" Or dbMonthCurrent = "O" Then
                    xT90Total = xT90Total + tBalance
                    ActBT90 = ActBT90 + LineCRV
                End If
                If dbMonthCurrent = "O" Then
                    xPC120Total = xPC120Total + tBalance
                End If

                ' Future-dated lines add their payment to ActBCurrent, so Apply0 on the receipt
                ' covers both current and future invoices.
                If dbMonthCurrent = "F" Then
                    FutureTotal = FutureTotal + tBalance
                    ActBCurrent = ActBCurrent + LineCRV
                End If

                ' With GL enabled, the same line is aged again against GLDate from GLInfo's
                ' current record, without a 120-day split; MonthCurrent is overwritten here but is
                ' recomputed for each line before use.
                If Infoset.Fields("GLYN").Value = True Then
                    'Compare with GL Date
                    dtDate = CDate(GLInfoSet.Fields("GLDate").Value)
                    MonthCurrent = Year(dtDate) * 12 + Month(dtDate)
                    dbMonthCurrent = "F"
                    If (MonthPastdue = MonthCurrent) Then dbMonthCurrent = "C"
                    If (MonthPastdue = MonthCurrent - 1) Then dbMonthCurrent = "T"
                    If (MonthPastdue = MonthCurrent - 2) Then dbMonthCurrent = "S"
                    If (MonthPastdue <= MonthCurrent - 3) Then dbMonthCurrent = "N"
                    If (dbMonthCurrent = "C") Then
                        GLCurrent = GLCurrent + tBalance
                    End If
                    If (dbMonthCurrent = "T") Then
                        SmT30Total = SmT30Total + tBalance
                    End If
                    If (dbMonthCurrent = "S") Then
                        SmT60Total = SmT60Total + tBalance
                    End If
                    If (dbMonthCurrent = "N") Then
                        SmT90Total = SmT90Total + tBalance
                    End If
                    If dbMonthCurrent = "F" Then
                        LmCreditTotal = LmCreditTotal + tBalance
                    End If

                End If


                ' Write back to CASHSALE.dbf
                If LineCRV <> 0 AndAlso UpdateRec(CashSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

                CashSet.MoveNext()

            Next '---------------------------------- Line Item Update - Loop End


            'Write Back to the SUPPLIER.dbf
            If Total <> 0 Then

                ' The supplier aging fields are overwritten, not added to, with totals built only
                ' from the lines in this transaction.
                SuppSet.Seek("=", SuppCode)
                If EditRec(SuppSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                SuppSet.Fields("Current").Value = xCTotal
                SuppSet.Fields("ThirtyDays").Value = xT30Total
                SuppSet.Fields("SixtyDays").Value = xT60Total
                SuppSet.Fields("NinetyDays").Value = xT90Total
                ' Total is Current plus 30, 60 and 90 days; the 120-day amount is already inside
                ' NinetyDays, and Future stays out of the sum.
                SuppSet.Fields("Total").Value = xCTotal + xT30Total + xT60Total + xT90Total
                SuppSet.Fields("120Days").Value = xPC120Total
                SuppSet.Fields("Future").Value = FutureTotal


                SuppSet.Fields("GLCurrent").Value = GLCurrent
                SuppSet.Fields("GL30Days").Value = SmT30Total
                SuppSet.Fields("GL60Days").Value = SmT60Total
                SuppSet.Fields("GL90Days").Value = SmT90Total
                SuppSet.Fields("GLTotal").Value = GLCurrent + SmT30Total + SmT60Total + SmT90Total

                SuppSet.Fields("GLInvFuture").Value = LmCreditTotal

                ' Last-payment details change only for a positive Received; LastPdAmt includes the
                ' discount, while PaidMtd and PaidYtd below add Received alone.
                If Val(getO(velvatixO, 1, "Received")) > 0 Then
                    SuppSet.Fields("LastPdDate").Value = RefDate
                    SuppSet.Fields("LastChqNo").Value = Left(Trim(getO(velvatixO, 1, "Reference")), SuppSet.Fields("LastChqNo").Size)
                    SuppSet.Fields("LastPdAmt").Value = Val(getO(velvatixO, 1, "Received")) + Val(getO(velvatixO, 1, "Discount"))
                End If

                SuppSet.Fields("PaidMtd").Value = Val((SuppSet.Fields("PaidMtd").Value) & "") + Val(getO(velvatixO, 1, "Received"))
                SuppSet.Fields("PaidYtd").Value = Val((SuppSet.Fields("PaidYtd").Value) & "") + Val(getO(velvatixO, 1, "Received"))
                SuppSet.Fields("LastModified").Value = VelvatixDate
                SuppSet.Fields("BatchNo").Value = recBatchNo
                If UpdateRec(SuppSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

                'Write Back to SUPP.DBF
                Yr = Year(BDate)
                Mth = Month(BDate)
                ' SuppGrph is keyed by supplier, year and month of the header Date; a missing
                ' month gets a new row whose key fields are set before the amounts.
                SGrphSet.Seek("=", SuppCode, Yr, Mth)
                If SGrphSet.NoMatch = False Then
                    If EditRec(SGrphSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                Else
                    If AddNewRec(SGrphSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    SGrphSet.Fields("SuppCode").Value = SuppCode
                    SGrphSet.Fields("Year").Value = Yr
                    SGrphSet.Fields("Month").Value = Mth
                End If

                ' Only Received, not Discount, raises PaidVal and lowers Balance.
                SGrphSet.Fields("PaidVal").Value = Val((SGrphSet.Fields("PaidVal").Value) & "") + Val(getO(velvatixO, 1, "Received"))
                SGrphSet.Fields("Balance").Value = Val((SGrphSet.Fields("Balance").Value) & "") - Val(getO(velvatixO, 1, "Received"))
                If UpdateRec(SGrphSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

                'Write Back To PBSTRANS.dbf
                If AddNewRec(VelvatixSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                ' The CR receipt row goes into Pbstrans through VelvatixSet, whose ID of "SP" plus
                ' Reference matches the InvPmt rows of this payment.
                VelvatixSet.Fields("SuppCode").Value = Trim(getO(velvatixO, 1, "SuppCode"))

                If Trim(getO(velvatixO, 1, "Name")) > "" Then VelvatixSet.Fields("Name").Value = Left(Trim(getO(velvatixO, 1, "Name")), VelvatixSet.Fields("Name").Size)

                If Trim(getO(velvatixO, 1, "Address1")) > "" Then VelvatixSet.Fields("Address1").Value = Left(Trim(getO(velvatixO, 1, "Address1")), VelvatixSet.Fields("Address1").Size)
                If Trim(getO(velvatixO, 1, "Address2")) > "" Then VelvatixSet.Fields("Address2").Value = Left(Trim(getO(velvatixO, 1, "Address2")), VelvatixSet.Fields("Address2").Size)
                If Trim(getO(velvatixO, 1, "Address3")) > "" Then VelvatixSet.Fields("Address3").Value = Left(Trim(getO(velvatixO, 1, "Address3")), VelvatixSet.Fields("Address3").Size)
                VelvatixSet.Fields("Received").Value = Val(getO(velvatixO, 1, "Received"))
                VelvatixSet.Fields("Discount").Value = Val(getO(velvatixO, 1, "Discount"))
                If Trim(getO(velvatixO, 1, "Reference")) > "" Then VelvatixSet.Fields("Reference").Value = Left(Trim(getO(velvatixO, 1, "Reference")), VelvatixSet.Fields("Reference").Size)
                If Trim(getO(velvatixO, 1, "Note1")) > "" Then VelvatixSet.Fields("Note1").Value = Left(Trim(getO(velvatixO, 1, "Note1")), VelvatixSet.Fields("Note1").Size)
                ' InStr gives the 1-based start of " -", so Left keeps the text before it plus the
                ' space: "AB -X" gives 3 and "AB "; with no " -", InStr gives 0 and SalesMan is
                ' set to empty text.
                If Pbsinfoset.Fields("ReceiptSM").Value = True Then
                    ' Place holder pos of - B in string
                    Dim ix As Integer = InStr(Trim(getO(velvatixO, 1, "SPList")), " -")
                    ' Left of B
                    VelvatixSet.Fields("SalesMan").Value = Left(Trim(getO(velvatixO, 1, "SPList")), ix)
                End If
                ' DueDate holds the payment date, and Apply0 to Apply90 record how much of the
                ' payment went to each aging bucket.
                VelvatixSet.Fields("DueDate").Value = RefDate
                If CsgnIE > "" Then
                    VelvatixSet.Fields("Area").Value = CsgnIE
                End If
                VelvatixSet.Fields("Date").Value = VelvatixDate
                VelvatixSet.Fields("Billto").Value = SuppCode
                VelvatixSet.Fields("ID").Value = "SP" & Trim(getO(velvatixO, 1, "Reference"))
                VelvatixSet.Fields("TrnType").Value = "CR"
                VelvatixSet.Fields("Date").Value = VelvatixDate
                VelvatixSet.Fields("Apply0").Value = ActBCurrent
                VelvatixSet.Fields("Apply30").Value = ActBT30
                VelvatixSet.Fields("Apply60").Value = ActBT60
                VelvatixSet.Fields("Apply90").Value = ActBT90
                VelvatixSet.Fields("BatchNo").Value = recBatchNo
                VelvatixSet.Fields("PmtBatch").Value = recBatchNo
                ' Only the first character of PmtType is stored.
                VelvatixSet.Fields("PmtMethod").Value = Left(Trim(getO(velvatixO, 1, "PmtType")), 1)
                VelvatixSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
                VelvatixSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
                ' ShiftNo is the Info value plus one; the Info record itself is not changed here.
                VelvatixSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
                If VELVATIXUser > "" Then VelvatixSet.Fields("UserID").Value = Left(VELVATIXUser, VelvatixSet.Fields("UserID").Size)
                VelvatixSet.Fields("Enteredfrom").Value = "CR"
                If Trim(getO(velvatixO, 1, "BankAccount")) > "" Then VelvatixSet.Fields("GLCtrl").Value = Trim(getO(velvatixO, 1, "BankAccount"))
                If Total = 0 Then VelvatixSet.Fields("Reference").Value = "Apply"
                ' GLStatus is marked only when GL sales posting is on and receipt integration is
                ' not switched off.
                If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
                    VelvatixSet.Fields("GLStatus").Value = "VELVATIX"
                End If
                If UpdateRec(VelvatixSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)


            End If

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function


    ' End Private Functions -------------------------------------------------------------------------------------------------------

    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long

        ' Needs OpenRecordsets to have run. With consignment invoice numbering and a CsgnIE area,
        ' the counter comes from that area's CsgnArea row, and a missing area gives 0; otherwise
        ' Info.Recbatchno plus one is used. Only UpdateCounter = -1 writes the new value back; any
        ' other value just previews the next number.
        recBatchNo = 0
        ' recBatchNo Handling
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' Opened for this lookup alone and closed at the end of this branch.
            Dim Areatab As DAO.Recordset = Pbsdb.OpenRecordset("CsgnArea")
            Areatab.Index = "Area"
            Areatab.Seek("=", CsgnIE)
            If Areatab.NoMatch = False Then
                ' A stored Batchno of 41 gives 42.
                recBatchNo = Val((Areatab.Fields("Batchno").Value) & "") + 1
                If UpdateCounter = -1 Then
                    EditRec(Areatab)
                    Areatab.Fields("Batchno").Value = recBatchNo
                    UpdateRec(Areatab)
                End If
            Else
                recBatchNo = 0
            End If
            Areatab.Close()
        Else
            ' Increment current running batch number
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value) + 1
            If UpdateCounter = -1 Then
                EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                UpdateRec(Infoset)
            End If
        End If
        Return recBatchNo
    End Function
    ''' <summary>
    ''' Codes A to H map to VELVATIXInfo tax rates. Any other code gives 0. The rate is returned as text.
    ''' </summary>
    Public Function Taxpc(ByVal Cde As String) As String
        ' Rates pass through Single, so only about seven significant digits survive before the
        ' conversion to text.
        Dim TP As Single = 0
        If Cde = "A" Then TP = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then TP = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then TP = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then TP = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then TP = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then TP = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then TP = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then TP = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return (TP)
    End Function
End Class

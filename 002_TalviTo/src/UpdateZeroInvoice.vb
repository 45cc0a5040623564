Imports DAO

''' <summary>
''' Posts one zero-value prepayment journal row into Pbstrans from a dxTransaction string. The batch
''' counter, the journal counter, the new row and the posting record are written in one DAO
''' transaction, so they are kept or rolled back together.
''' </summary>
Public Class UpdateZeroInvoice

#Region "Variables"
    Dim velvatixO() As String                                    'Array of velvatix table transactions from xml transaction
    Dim stkO() As String                                    'Array of Stock table transactions from xml transaction
    Dim DueDateDT As Date                                   'From velvatixO velvatixO Date array
    Dim VelvatixDateDT As Date
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbPwd As String = "YOUR_DB_PASSWORD"                'Sets the pwd protecting velvatix database
    Dim dbOpen As Boolean = False                           'Flag for open database
    Dim DBEngine As New DAO.DBEngine

    Dim Pbsdb As Database                                   'Variables to contain the Databases
    Dim Pbodb As Database
    Dim Infoset As Recordset
    Dim Pbsinfoset As Recordset
    Dim Businfoset As Recordset
    Dim GLInfoSet As Recordset
    Dim InvPmtSet As Recordset
    Dim CustSet As Recordset
    Dim CashSet As Recordset
    Dim VelvatixSet As Recordset
    Dim CGrphSet As Recordset
    Dim StkSet As Recordset
    Dim DBBeginTrans As Integer                             'Flag for the dbBeginTrans
    Dim Mth As Integer                                      'Variable to hold the current month
    Dim Yr As Integer                                       'Variable to hold the current year
    Dim VelvatixDate As String
    Dim CsgnWH As String
    Dim CsgnIEGI As String                                  'Consignment list for IE or GI 
    Dim CsgnList As String
    Dim CsgnFrom As String
    Dim VELVATIXUser As String
    Dim CsgnYN As Boolean
    Dim recBatchNo As Double
    Dim InvoiceNo As Double                                 'Variable to hold the cash transaction invoice no
    Dim CreditNo As Double
    Dim PrimaryGSTRate As Double
    Dim GSTIncPrice As Double

#End Region

#Region " Events and properties "

    Public Event StatusChanged(ByVal value As String)       'Raises this event

    Public Property dbLocation As String                    'dbLocation from config file

    Public Property dxTransaction As String                 'Transaction information sent in the form of a dxTransaction string

    Private _Status As String
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event is raised only when the text changes, so setting the same message twice in
            ' a row notifies listeners once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property

    Public Property PostingUID As Double
#End Region

#Region "Process Main Transaction"
    Public Sub ProcessTransaction()
        Try
            Dim xtr As String = _dxTransaction                                                      'Transaction information sent in the form of a dxTransaction string
            ' Nothing compares equal to "" here, so a missing string is reported as empty rather
            ' than throwing.
            If xtr > "" Then                                                                        'Check that there is a dxTransaction
                xtr = xtr.Replace("^", "&")                                                         'Convert preset characters in the string
                ' "~~" is replaced before "~_" and "~|". Otherwise a sequence such as "~~_" would
                ' lose one tilde to the column or row marker and split in the wrong place.
                xtr = xtr.Replace("~~", VELVATIX.splitTables)                                            'to parseable characters in VB code
                xtr = xtr.Replace("~_", VELVATIX.splitColumns)
                xtr = xtr.Replace("~|", VELVATIX.splitRows)
                ' CChar uses only the first character of each separator. The string must contain
                ' at least two tables; if it has only one, xtrTables(1) throws, and the catch
                ' reports the error through Status.
                Dim xtrTables() As String = xtr.Split(CChar(VELVATIX.splitTables))                       'Split dxTransaction in seperate tables (velvatix and stk) & load into array
                velvatixO = xtrTables(0).Split(CChar(VELVATIX.splitRows))                                     'Turn the velvatix array into rows for updating
                stkO = xtrTables(1).Split(CChar(VELVATIX.splitRows))                                     'Turn the stock array into rows for updating
                UpdateVELVATIX()                                                                         'Begins updating process
            Else
                Status = "Empty dxTransaction ..."                                                  'No transaction information is found
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub
#End Region

#Region " Record Updates "
    Private Sub UpdateVELVATIX()
        Try
            ' DBBeginTrans is an Integer, so False is stored as 0 and True as -1. Rollback must
            ' only be called when BeginTrans has actually run.
            DBBeginTrans = False                                                                                                'Initialise flag
            OpenRecordsets()
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")                                                                  'Instore consignment warehouse code
            VelvatixDate = Trim(Infoset.Fields("VelvatixDate").Value & "")
            ' The field text is converted to Boolean. A Null becomes "", and that conversion
            ' throws before any transaction has started.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""                                                                        'variable to hold consignment y/n

            ' OpenRecordsets and the Info reads above run outside the transaction. Everything from
            ' here to CommitTrans is undone together on failure.
            DBEngine.BeginTrans()                                                                                               'Begin batch transaction for multiple dbs
            DBBeginTrans = True                                                                                                 'Set flag to show a transaction is in progress
            Status = "Updating Zero Invoice..."
            If Not ZeroInvoiceUpdate() Then                                                                                     'Update the velvatix records with this item's information
                Throw New Exception("Error-ZeroInvoiceUpdate " & VELVATIX.errorMessage)
            End If
            Status = "Finalising Update ..."

            ' A zero PostingUID means a new posting, so a copy is stored in VELVATIXPost. Any other
            ' value is recorded as the last posting processed in BusInfo.
            If _PostingUID = 0 Then                                                                                             'Store a copy of this transaction in the VELVATIXPost database
                If Not VELVATIX.StorePostingData(_dbLocation, dbPwd, _dxTransaction, "CR") Then
                    Throw New Exception("Error-Storing PostingData to VELVATIXPost " & VELVATIX.errorMessage)
                End If
            Else
                Businfoset.MoveFirst()                                                                                           'Update the lastpostinguid in the businfo table.
                VELVATIX.EditRec(Businfoset)
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
                VELVATIX.UpdateRec(Businfoset)
            End If
            DBEngine.CommitTrans(0)                                                                                             'Commit to the velvatix database
            DBBeginTrans = False                                                                                                'Set flag to show no transaction is in progress

            ' This runs after the commit with the flag already cleared. A close failure therefore
            ' reports an error through Status even though the posting has been saved.
            If Not CloseRecordsets() Then                                                                                       'If nothing went wrong close the recordsets
                Throw New Exception("Error-Closing Recordsets " & VELVATIX.errorMessage)
            End If
            Status = "Completed..."

        Catch ex As Exception
            If DBBeginTrans = True Then                                                                                         'Roll back the update if an error has occured
                DBEngine.Rollback()
            End If
            ' The result is ignored here. If OpenRecordsets failed partway, only what was opened
            ' is closed, and the original error message is still the one
            ' reported.
            CloseRecordsets()                                                                                                   'Close recordsets is a rollback has occurred
            Status = "!" & ex.Message
        End Try
    End Sub
#End Region

#Region " Open/Close/Init Db "
    Private Sub OpenRecordsets()
        '----- Open Database connection and set up recordsets
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        ' Both databases are opened with the same password.
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        CustSet = Pbsdb.OpenRecordset("Customer")
        ' CashSet and VelvatixSet are two separate recordsets on the same Pbstrans table, each indexed
        ' by ID.
        CashSet = Pbsdb.OpenRecordset("Pbstrans")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")
        VelvatixSet = Pbsdb.OpenRecordset("Pbstrans")
        StkSet = Pbsdb.OpenRecordset("Stktrans")
        CashSet.Index = "ID"
        VelvatixSet.Index = "ID"
        StkSet.Index = "ID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        CGrphSet.Index = "CustCode"
        ' Info, GLInfo, VELVATIXInfo and BusInfo are read as single settings rows from the first
        ' record. MoveFirst throws if any of these tables is empty.
        Infoset.MoveFirst()
        GLInfoSet.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset?.Close()
            Pbsinfoset?.Close()
            Businfoset?.Close()
            GLInfoSet?.Close()
            CustSet?.Close()
            InvPmtSet?.Close()
            CashSet?.Close()
            CGrphSet?.Close()
            VelvatixSet?.Close()
            StkSet?.Close()
            ' Recordsets are closed before their databases.
            Pbsdb?.Close()
            Pbodb?.Close()
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function ZeroInvoiceUpdate() As Boolean                         'Update pbstrans recordset with all posted information
        Try
            DueDateDT = CType(VELVATIX.getO(velvatixO, 1, "Date"), Date)                                            'Format the date
            VelvatixDateDT = CType(Infoset.Fields("VELVATIXDate").Value, Date)
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value)
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)            'Find out if any prices include gst
            ' CsgnIEGI must be set before NextBatchNo is called, because it decides whether the
            ' batch number comes from a consignment area or from Info.
            CsgnIEGI = VELVATIX.getO(velvatixO, 1, "CsgnIE")                  ' added ##
            CsgnList = VELVATIX.getO(velvatixO, 1, "CsgnIE")                  ' added ##
            CsgnFrom = VELVATIX.getO(velvatixO, 1, "CsgnIE")                  ' added ##
            VELVATIXUser = VELVATIX.getO(velvatixO, 1, "VELVATIXUser")
            ' True is passed as -1. NextBatchNo compares its Integer argument with True, so a
            ' value of 1 would not update the counter.
            recBatchNo = NextBatchNo(True)

            Dim InvNo As String                                                                                     'variable to hold the invoice number
            Dim InvTotal As Double                                                                                  'Variable to hold the invoice total
            Dim CashAccount As String                                                                               'Variable to hold the cash account
            Dim JrnlNo As Double                                                                                   'Get a new journal number
            VELVATIX.EditRec(Infoset)
            ' The journal counter is incremented and then read back, so the row gets the new
            ' value. For example, a stored 41 becomes 42 on both Info and the new row.
            Infoset.Fields("JrnlNo").Value = Val(Infoset.Fields("JrnlNo").Value & "") + 1
            JrnlNo = Val(Infoset.Fields("JrnlNo").Value & "")
            VELVATIX.UpdateRec(Infoset)


            VELVATIX.AddNewRec(VelvatixSet)
            ' Every text value is cut to the column's Size, so an overlong value from the
            ' transaction is truncated instead of failing the update.
            VelvatixSet.Fields("CustCode").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "CustCode")), VelvatixSet.Fields("CustCode").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "CustCode")) > "" Then
                VelvatixSet.Fields("BillTo").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "CustCode")), VelvatixSet.Fields("BillTo").Size)
            End If
            ' Optional fields are written only when non-blank, so blank input leaves the table
            ' default in place.
            If Trim(VELVATIX.getO(velvatixO, 1, "Name")) > "" Then
                VelvatixSet.Fields("Name").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Name")), VelvatixSet.Fields("Name").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "Address1")) > "" Then
                VelvatixSet.Fields("Address1").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address1")), VelvatixSet.Fields("Address1").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "Address2")) > "" Then
                VelvatixSet.Fields("Address2").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address2")), VelvatixSet.Fields("Address2").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "Address3")) > "" Then
                VelvatixSet.Fields("Address3").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address3")), VelvatixSet.Fields("Address3").Size)
            End If
            ' Str puts a leading space before positive numbers and Trim removes it. For example,
            ' batch 105 gives the ID "JN105". The same batch number is also stored as InvNo and
            ' BatchNo.
            VelvatixSet.Fields("ID").Value = "JN" & Trim(Str(recBatchNo))
            VelvatixSet.Fields("InvNo").Value = recBatchNo                                                               'Update with invoice numbers
            VelvatixSet.Fields("Reference").Value = "Prepay"
            VelvatixSet.Fields("JrnlNo").Value = JrnlNo
            VelvatixSet.Fields("TrnType").Value = "JN"
            VelvatixSet.Fields("Date").Value = VelvatixDate
            VelvatixSet.Fields("DueDate").Value = VelvatixDateDT
            VelvatixSet.Fields("Area").Value = CsgnIEGI
            ' Every amount and tax field is zero, which is what makes this a zero-value entry.
            VelvatixSet.Fields("GST").Value = 0
            VelvatixSet.Fields("SalesTax").Value = 0
            VelvatixSet.Fields("Parts").Value = 0
            VelvatixSet.Fields("SubTotal").Value = 0
            VelvatixSet.Fields("Total").Value = 0
            VelvatixSet.Fields("Unpaid").Value = 0
            VelvatixSet.Fields("Paid").Value = 0
            VelvatixSet.Fields("TaxB").Value = 0
            VelvatixSet.Fields("TaxC").Value = 0
            VelvatixSet.Fields("TaxD").Value = 0
            VelvatixSet.Fields("TaxE").Value = 0
            VelvatixSet.Fields("TaxF").Value = 0
            VelvatixSet.Fields("TaxG").Value = 0
            ' The next shift number is written on the row only; Info.ShiftNo itself is not
            ' changed.
            VelvatixSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If VELVATIXUser > "" Then VelvatixSet.Fields("UserID").Value = Left(VELVATIXUser, VelvatixSet.Fields("UserID").Size)
            VelvatixSet.Fields("Enteredfrom").Value = "CR"
            VelvatixSet.Fields("BatchNo").Value = recBatchNo
            Dim bJrnl As Boolean                                                                                    'Variable to hold a flag for journal entries
            bJrnl = Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False
            If Trim(VELVATIX.getO(velvatixO, 1, "SalesMan")) > "" Then
                VelvatixSet.Fields("SalesMan").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "SalesMan")), VelvatixSet.Fields("SalesMan").Size)
            End If
            VELVATIX.UpdateRec(VelvatixSet)

            Return True

        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region " Misc Functions "

    ''' <summary>
    ''' The batch number comes from the CsgnArea row for CsgnIEGI only when CsgnIEGI is non-blank
    ''' and BusInfo.CsgnInvoiceNumbers is set. Otherwise it comes from Info.Recbatchno. With
    ''' read-only use, the value is returned but not stored.
    ''' </summary>
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        'Returns the next batch no, and can be used to update the batchno in the database if required.
        'Set updateCounter to -1 to update the batchno, otherwise 0 to simply get the batch no.
        recBatchNo = 0
        If CsgnIEGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            Dim CsgnAreaSet As Recordset
            CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
            CsgnAreaSet.Index = "Area"
            CsgnAreaSet.Seek("=", CsgnIEGI)
            ' If no area matches, 0 is returned and no counter is changed.
            If Not CsgnAreaSet.NoMatch Then
                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                If UpdateCounter = True Then
                    VELVATIX.EditRec(CsgnAreaSet)
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    VELVATIX.UpdateRec(CsgnAreaSet)
                End If
            Else
                recBatchNo = 0
            End If
            CsgnAreaSet.Close()
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value) + 1
            If UpdateCounter = True Then
                VELVATIX.EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                VELVATIX.UpdateRec(Infoset)
            End If
        End If
        Return recBatchNo
    End Function

    ''' <summary>
    ''' Any code other than A to H returns "0".
    ''' </summary>
    Public Function Taxpc(ByVal Cde As String) As String
        '----- Function that returns the tax percentage for a given code
        Dim Taxrate As Single
        Taxrate = 0
        If Cde = "A" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return CStr(Taxrate)
    End Function

    ''' <summary>
    ''' "X" (transfer) looks up the area named by CsgnFrom; "I" and "C" look up CsgnList. The result
    ''' is the BusInfo prefix followed by the number. For example, a prefix of "INV" and a stored
    ''' InvoiceNo of 41 return "INV42".
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        ' Function to return the next invoice/credit no
        ' Set UpdateCounter to -1 to edit/update the relevant counter, otherwise 0
        CsgnFrom = VELVATIX.getO(velvatixO, 1, "CsgnFrom")
        Dim rNextNo As Double
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            '----- put the fld invoiceno(qoi) & batchno in CSgnaea Db
            Dim CsgnAreaSet As Recordset
            CsgnAreaSet = Pbsdb.OpenTable("CsgnArea")
            CsgnAreaSet.Index = "Area"
            If QOI = "X" Then
                CsgnAreaSet.Seek("=", CsgnFrom)
            Else
                CsgnAreaSet.Seek("=", CsgnList)
            End If
            If Not CsgnAreaSet.NoMatch Then
                ' In update mode, the batch counter is also incremented, even when QOI is not I, C
                ' or X. In that case the number part of the result is 0.
                If UpdateCounter = True Then
                    VELVATIX.EditRec(CsgnAreaSet)
                    If QOI = "I" Then
                        CsgnAreaSet.Fields("InvoiceNo").Value = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                        rNextNo = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "C" Then
                        CsgnAreaSet.Fields("CreditNo").Value = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                        rNextNo = Val(CsgnAreaSet.Fields("CreditNo").Value & "")
                    End If
                    If QOI = "X" Then
                        CsgnAreaSet.Fields("TransferNo").Value = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                        rNextNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "")
                    End If
                    recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value) + 1
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    VELVATIX.UpdateRec(CsgnAreaSet)
                Else
                    ' In read-only mode, the next number is computed as stored value + 1 but
                    ' nothing is written. Two reads in a row return the same number.
                    If QOI = "I" Then rNextNo = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                    If QOI = "C" Then rNextNo = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                    If QOI = "X" Then rNextNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                End If
            Else
                rNextNo = 0
            End If
            CsgnAreaSet.Close()
        Else
            If UpdateCounter = True Then
                VELVATIX.EditRec(Infoset)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    rNextNo = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    rNextNo = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    rNextNo = Val(Infoset.Fields("TransferNo").Value & "")
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value) + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                VELVATIX.UpdateRec(Infoset)
            Else
                If QOI = "I" Then rNextNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then rNextNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then rNextNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If
        End If
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(rNextNo))
    End Function

#End Region


End Class

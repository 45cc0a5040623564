' Posts one point-of-sale transaction, received as a delimited text string, into the VELVATIX and
' PBO Access databases through DAO. ProcessTransaction unpacks the string into header rows and
' stock rows. Process then opens the recordsets, reads header values and settings, and runs the
' update steps for the transaction type (invoice, order, packing slip or quote) inside one
' DBEngine transaction. It finally records the posting and commits, or rolls back when a step
' fails. Progress and errors are reported through the Status property, whose setter raises
' StatusChanged; error texts are prefixed with "!".
Partial Public Class UpdatePOS

    Public Event StatusChanged As StatusChangedEventHandler
    Private _dbLocation As String
    Private _dxTransaction As String
    Private _Status As String
    ''' <summary>
    ''' Zero means a new transaction that is stored as posting data when it finishes; any other
    ''' value is written to BusInfo.LastPostingUID instead.
    ''' </summary>
    Private _PostingUID As Double
    Private DBEngine As DAO.DBEngine = New DAO.DBEngineClass
    Private Pbsdb, Pbodb As DAO.Database
    Private Infoset, Pbsinfoset, Businfoset As DAO.Recordset, Prodset, PGrphSet, CsgnGrphSet As DAO.Recordset, StkSet, VelvatixSet, PboSet As DAO.Recordset
    Private Custset, CGrphset, Altset, KitInvset As DAO.Recordset
    Private CsgnSet, Markupset, Grpset, InvPmtSet, PrceSet, COInvSet, BOSet As DAO.Recordset
    Private GLInfoset, GLSet, GLTrnset, GLGrphset, GLTypeSet As DAO.Recordset
    ''' <summary>
    ''' velvatixO holds the header rows and stkO the stock rows split from the transaction string;
    ''' header values are read from velvatixO row 1 through VELVATIX.getO.
    ''' </summary>
    Private velvatixO() As String, stkO() As String, CustomerDisc As String, CRefPrice As Double, CustomerEmail As String = ""
    Private dbPwd As String = "DB_PASSWORD_PLACEHOLDER", dbOpen As Boolean = False
    ''' <summary>
    ''' DBBeginTrans is an Integer assigned from True, which stores -1, and the error handler
    ''' compares it back to True to decide whether to roll back.
    ''' </summary>
    Private DBBeginTrans, Mth, Yr As Integer, VelvatixDate, CsgnWH, CsgnIE, CsgnIEFrom As String, CsgnList, Recall, VELVATIXUser As String
    Private Account, BackOrders, Scan As Integer, CsgnYN, DontUpdateSupplier, UpdateCurrentCost, rc As Boolean
    Private recBatchNo, InvoiceNo, PackSlipNo, QuoteNo, SubTotal, Freight As Double, SalesTax, PartSalesTax As Double, LabourSalesTax As Double, Total, COGS, NSCOGS As Double, Labour As Double
    Private FreightSalesTax As Double, InvPaid, Invcost As Double, InvProfit, Invlabour, InvParts, CashDiscRate, CashDiscAmount, Commrate, CommAmount, Tendered, Change As Double
    Private PrimaryGSTRate As Single, PayDays As Integer, PayDate As String, RetailTax As Single, CurrArea As String, KitUpdating, PromoLine As Integer, Items, Paymethod, AllowCashDisc, BackOrderYN, DontJump, Jobactivated As Integer
    Private GSTIncPrice As Boolean, ApplyInvoiceNo, InvType, LastRODate, LastROInvoice As String, CsgnQty As Single, EntryDate, COReference As String, SalesTaxInc, RoundTo As Single, Note, QOIType As String

    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property

    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' Only a change of text raises StatusChanged, so setting the same message twice in a
            ' row notifies once.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property

    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    Public Sub ProcessTransaction()
        Try
            Dim dxHDR() As String
            Dim tmpTran As String = _dxTransaction
            ' In Visual Basic a Nothing string compares as empty, so both null and empty input
            ' take the Else branch and no database is opened.
            If tmpTran > "" Then
                ' The tilde pairs become the VELVATIX separators before splitting. Input without
                ' "~~" yields one table, so reading dxHDR(1) throws and the catch below reports
                ' it.
                tmpTran = tmpTran.Replace("^", "&")
                tmpTran = tmpTran.Replace("~~", VELVATIX.splitTables) 'split pbsoutput from stkoutput
                tmpTran = tmpTran.Replace("~_", VELVATIX.splitColumns) 'split fields
                tmpTran = tmpTran.Replace("~|", VELVATIX.splitRows) 'split rows
                dxHDR = tmpTran.Split(VELVATIX.splitTables)
                velvatixO = dxHDR(0).Split(VELVATIX.splitRows) 'process the pbsoutput array
                stkO = dxHDR(1).Split(VELVATIX.splitRows)
                Process()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch Ex As Exception
            ' Any failure here, including a malformed string, reaches the caller only as a Status
            ' beginning with "!".
            Status = "!" & Ex.Message
        End Try
    End Sub

    Private Sub Process()
        Try
            ' Cleared before the recordsets open, so a failure while opening them does not lead to
            ' a rollback of a transaction that never began.
            DBBeginTrans = 0
            OpenRecordsets()
            ' Appending "" turns a Null field into an empty string, which Val reads as 0, so a
            ' missing tax rate becomes 0 rather than an error.
            PrimaryGSTRate = (Val(Pbsinfoset.Fields("TaxRateG").Value & ""))
            CsgnIE = VELVATIX.getO(velvatixO, 1, "CsgnIE")
            CsgnIEFrom = VELVATIX.getO(velvatixO, 1, "CsgnIE")
            CsgnList = VELVATIX.getO(velvatixO, 1, "CsgnList")
            Recall = VELVATIX.getO(velvatixO, 1, "Recall")
            Account = Val(VELVATIX.getO(velvatixO, 1, "Account"))
            BackOrders = Val(VELVATIX.getO(velvatixO, 1, "BackOrders"))
            Scan = Val(VELVATIX.getO(velvatixO, 1, "Scan"))
            QOIType = Trim(VELVATIX.getO(velvatixO, 1, "QOIType"))
            ' Invoices post to VELVATIX.Mdb. Orders, packing slips and quotes post to PBO.Mdb.
            If QOIType = "I" Then
                ' These two recordsets are opened here, not in OpenRecordsets, because their
                ' database depends on QOIType; CloseRecordsets therefore checks them for Nothing.
                VelvatixSet = Pbsdb.OpenRecordset("Pbstrans")
                StkSet = Pbsdb.OpenTable("Stktrans")
                StkSet.Index = "UID"
            Else
                VelvatixSet = Pbodb.OpenRecordset("Pbstrans")
                StkSet = Pbodb.OpenTable("Stktrans")
                StkSet.Index = "UID"
            End If
            InvoiceNo = Val(VELVATIX.getO(velvatixO, 1, "InvoiceNo"))
            QuoteNo = Val(VELVATIX.getO(velvatixO, 1, "QuoteNo"))
            PackSlipNo = Val(VELVATIX.getO(velvatixO, 1, "PackSlipNo"))
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            VelvatixDate = Trim(Infoset.Fields("VelvatixDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            GSTIncPrice = (Pbsinfoset.Fields("GSTIncPrice").Value)
            SubTotal = Val(VELVATIX.getO(velvatixO, 1, "SubTotal"))
            Freight = Val(VELVATIX.getO(velvatixO, 1, "Freight"))
            SalesTax = Val(VELVATIX.getO(velvatixO, 1, "SalesTax"))
            Total = Val(VELVATIX.getO(velvatixO, 1, "Total"))
            FreightSalesTax = Val(VELVATIX.getO(velvatixO, 1, "FreightSalesTax"))
            InvPaid = Val(VELVATIX.getO(velvatixO, 1, "InvPaid"))
            Note = Trim(VELVATIX.getO(velvatixO, 1, "Note"))
            EntryDate = Trim(VELVATIX.getO(velvatixO, 1, "EntryDate"))
            COReference = Trim(VELVATIX.getO(velvatixO, 1, "COReference"))
            InvType = Trim(VELVATIX.getO(velvatixO, 1, "InvType"))
            If Trim(VELVATIX.getO(velvatixO, 1, "txtINV")) = "CREDIT" Then InvType = "C"
            RoundTo = (Val(Infoset.Fields("RoundTo").Value & ""))
            ' Every write from here to CommitTrans, in either database opened by this engine,
            ' belongs to one transaction.
            DBEngine.BeginTrans()
            DBBeginTrans = True
            If QOIType = "I" Then
                ' An invoice with a zero subtotal but an order total of at least 0.05 skips the
                ' invoice steps. For example, SubTotal 0 and OrderTotal 12.50 jump to s000, where
                ' QOIType is still "I", so no O, S or Q branch runs and only the posting is
                ' recorded.
                If QOIType = "I" And Val(SubTotal) = 0 And Val(VELVATIX.getO(velvatixO, 1, "OrderTotal")) >= 0.05 Then
                    GoTo s000
                End If
                Status = "Updating Info..."
                QOIType = "I"
                ' InfoUpdate runs first, so the invoice number is drawn from the series before
                ' products, customers, transactions and kits are updated.
                If Not InfoUpdate() Then Throw New Exception("Error-InfoUpdate " & VELVATIX.errorMessage)
                Status = "Updating Products..."
                If Not StkUpdate() Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                Status = "Updating Customers..."
                If Not CustomerUpdate() Then Throw New Exception("Error-CustUpdate " & VELVATIX.errorMessage)
                Status = "Updating Transactions..."
                If Not Pbsupdate() Then Throw New Exception("Error-VELVATIXUpdate " & VELVATIX.errorMessage)
                Status = "Updating Kits..."
                ' Kits are updated only when the AutoKit setting in Info is True.
                If Infoset.Fields("AutoKit").Value = True Then If Not UpdateKits() Then Throw New Exception("Error-UpdateKits " & VELVATIX.errorMessage)
            End If
s000:
            If QOIType = "O" Then
                ' An order is posted when POS orders are enabled or the order was recalled, and
                ' when either Recall is "E" or the absolute order total is at least 0.05. An
                ' OrderTotal of -0.03 without Recall "E" therefore posts nothing here.
                If (Pbsinfoset.Fields("POSOrders").Value = True Or Recall > "") Then
                    If Recall = "E" Or Math.Abs(Val(VELVATIX.getO(velvatixO, 1, "OrderTotal"))) >= 0.05 Then
                        If Trim(VELVATIX.getO(velvatixO, 1, "QRetrieve")) = "QT" Then
                            Status = "Deleting Quote..."
                            If Not DeleteQuote() Then Throw New Exception("Error DeleteQuote " & VELVATIX.errorMessage)
                        End If
                        Status = "Updating Order ..."
                        If Not UpdateOrder() Then Throw New Exception("Error UpdateOrder " & VELVATIX.errorMessage)
                    End If
                End If
                ' A nonzero deposit gives a receipt even when no order was posted above.
                If (Val(Val(VELVATIX.getO(velvatixO, 1, "DepositPayment"))) <> 0 And QOIType <> "I") Then
                    Status = "Updating Receipt..."
                    If Not UpdateReceipt() Then Throw New Exception("Error UpdateReceipt " & VELVATIX.errorMessage)
                End If
            End If

            If QOIType = "S" Then
                If Recall > "" Then
                    ' Trim on the Double gives its text form, so packing slip 1052 deletes rows
                    ' with ID CO1052. A recalled slip keeps its number and runs ProdReverse(-1),
                    ' while a new slip draws a number in InfoUpdate.
                    Pbodb.Execute("Delete * from Pbstrans where ID ='CO" & Trim(PackSlipNo) & "'")
                    If Not ProdReverse(-1) Then Throw New Exception("Error ProdReverse " & VELVATIX.errorMessage)
                Else
                    If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & VELVATIX.errorMessage)
                End If
                If Not StkUpdate() Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                If Not Pbsupdate() Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
            End If
            If QOIType = "Q" Then
                If Recall > "" Then
                    ' A recalled quote loses both its Pbstrans and Stktrans rows under QT plus its
                    ' number before being written again; a new quote draws its number in
                    ' InfoUpdate.
                    Pbodb.Execute("Delete * from Pbstrans where ID ='QT" & Trim(QuoteNo) & "'")
                    Pbodb.Execute("Delete * from Stktrans where ID ='QT" & Trim(QuoteNo) & "'")
                Else
                    If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & VELVATIX.errorMessage)
                End If
                If Not StkUpdate() Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                If Not Pbsupdate() Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
            End If
            Status = "Finalising Update ..."
            ' The posting record is written before CommitTrans, so a failure here rolls back the
            ' whole posting.
            If _PostingUID = 0 Then
                If Not VELVATIX.StorePostingData(_dbLocation, dbPwd, _dxTransaction, "POS") Then Throw New Exception("Error-Storing PostingData to VELVATIXPost " & VELVATIX.errorMessage)
            Else
                Businfoset.MoveFirst()
                If Not VELVATIX.EditRec(Businfoset) Then Throw New Exception("Error InfoUpdate " & VELVATIX.errorMessage)
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
                If Not VELVATIX.UpdateRec(Businfoset) Then Throw New Exception("Error InfoUpdate " & VELVATIX.errorMessage)
            End If

            ' The flag is cleared right after commit, so a failure while closing does not lead to
            ' a rollback.
            DBEngine.CommitTrans()
            DBBeginTrans = 0
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & VELVATIX.errorMessage)
            Status = "Completed..."
        Catch Ex As Exception
            Status = Ex.Message
            ' The first Status line carries the plain message and the second carries the "!" form
            ' that marks the failure.
            If DBBeginTrans = True Then DBEngine.Rollback()
            ' The result is ignored here because the original error is the one reported.
            CloseRecordsets()
            Status = "!" & Ex.Message
        End Try
    End Sub

    Private Sub OpenRecordsets()
        ' Both databases open non-exclusive and read-write, with the password passed in the
        ' connect string.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        CGrphset = Pbsdb.OpenRecordset("CustGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        Markupset = Pbsdb.OpenRecordset("Markup")
        Grpset = Pbsdb.OpenRecordset("Group")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        PrceSet = Pbsdb.OpenRecordset("CustPrce")
        COInvSet = Pbsdb.OpenRecordset("COInv")
        PboSet = Pbodb.OpenRecordset("Pbstrans")
        BOSet = Pbodb.OpenTable("StkTrans")
        KitInvset = Pbsdb.OpenTable("Kit")
        ' Index is set on each table-type recordset so it can be searched with Seek on that key.
        COInvSet.Index = "COPart"
        PrceSet.Index = "CustGrp"
        Prodset.Index = "Part"
        Custset.Index = "CustCode"
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        CGrphset.Index = "CustCode"
        Altset.Index = "ProdSupp"
        Markupset.Index = "Code"
        Grpset.Index = "Code"
        InvPmtSet.Index = "Reference"
        BOSet.Index = "Part"
        KitInvset.Index = "KitCode"
        PboSet.Index = "ID"
        ' Info, VELVATIXInfo and BusInfo are read as single-row settings tables, so each is positioned
        ' on its first record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
        ' The general-ledger recordsets come from VELVATIX.Mdb like the settings tables.
        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
        GLSet = Pbsdb.OpenRecordset("Gledger")
        GLSet.Index = "GLCode"
        GLTrnset = Pbsdb.OpenRecordset("GlTrn")
        GLTrnset.Index = "ID"
        GLGrphset = Pbsdb.OpenRecordset("GlGrph")
        GLGrphset.Index = "GLCode"
        GLTypeSet = Pbsdb.OpenRecordset("GLType")
        GLTypeSet.Index = "GLType"
    End Sub

    Private Function CloseRecordsets() As Boolean
        Try
            ' Closes run in order, and the first exception stops the rest and returns False with
            ' its text in VELVATIX.errorMessage.
            Infoset.Close() : Pbsinfoset.Close() : Businfoset.Close() : Prodset.Close() : Custset.Close() : PGrphSet.Close() : CsgnSet.Close()
            ' Reset to Nothing so the check on a later call treats them as already closed.
            If VelvatixSet IsNot Nothing Then VelvatixSet.Close() : VelvatixSet = Nothing
            If StkSet IsNot Nothing Then StkSet.Close() : StkSet = Nothing
            CsgnGrphSet.Close() : CGrphset.Close() : Altset.Close() : Markupset.Close() : PrceSet.Close()
            GLInfoset.Close() : GLSet.Close() : GLTrnset.Close() : GLGrphset.Close() : GLTypeSet.Close()
            PboSet.Close() : Grpset.Close() : InvPmtSet.Close() : COInvSet.Close() : BOSet.Close() : Pbsdb.Close() : Pbodb.Close()
            Return True
        Catch Ex As Exception
            VELVATIX.errorMessage = Ex.Message
            Return False
        End Try
    End Function

    Private Function InfoUpdate() As Boolean
        Try
            Infoset.MoveFirst()
            ' Orders and packing slips both draw from series "O", so they share one numbering
            ' sequence.
            If QOIType = "O" Or QOIType = "S" Then PackSlipNo = NextNumberSeries("O", True)
            If QOIType = "Q" Then QuoteNo = NextNumberSeries("Q", True)
            If QOIType = "I" Then InvoiceNo = NextNumberSeries("I", True)
            ' Infoset is left on its first row for the steps that read settings after this one.
            Infoset.MoveFirst()
            Return True
        Catch Ex As Exception
            VELVATIX.errorMessage = Ex.Message
            Return False
        End Try
    End Function

End Class

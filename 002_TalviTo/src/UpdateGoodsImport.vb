''' <summary>
''' Posts one goods-import transaction into two Access databases through DAO. The caller sets
''' dbLocation, dxTransaction and optionally PostingUID, calls ProcessTransaction, and follows
''' progress through StatusChanged, where failure texts start with "!". ProcessTransaction splits
''' the encoded text into a header table (velvatixO, read at row 1) and a line table (stkO, read
''' from row 1 up). ProcessUpdate then opens every recordset, begins one DBEngine transaction and
''' runs InfoUpdate, StkUpdate, Pbsupdate and SuppUpdate in that order, rolling back if any of them
''' returns False. The recordsets, header values, Mth/Yr and recBatchNo are class fields shared by
''' every step, so an instance holds one transaction's state at a time, and MatchOrders likewise
''' needs stkO, velvatixO and the recordsets loaded before it runs.
''' </summary>
Public Class UpdateGoodsImport

    ''' <summary>
    ''' Raised only from the Status setter, with the new text; messages that begin with "!" carry
    ''' the exception text caught in ProcessTransaction or ProcessUpdate.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' Used as a folder: OpenRecordsets appends "\VELVATIX.Mdb" and "\PBO.Mdb" to it, and
    ''' StorePostingData receives it unchanged.
    ''' </summary>
    Private _dbLocation As String
    ''' <summary>
    ''' Encoded import text; ProcessTransaction decodes a copy of it, and when PostingUID is 0
    ''' ProcessUpdate passes this original, undecoded string to StorePostingData.
    ''' </summary>
    Private _dxTransaction As String
    Private _Status As String
    Private _PostingUID As Double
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
            ' The event fires before the field changes, and only on a real change; VB compares an
            ' unset (Nothing) _Status as equal to "", so assigning "" first raises nothing.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' 0 makes ProcessUpdate store the posting text through StorePostingData; any other value is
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
    ''' Row arrays produced by splitting each table on splitRows; getO reads a cell by row index and
    ''' column name. The header is always read at row 1 and line loops start at 1, so row 0 is never
    ''' treated as a header or a line here.
    ''' </summary>
    Private velvatixO() As String, stkO() As String
    Private CustomerDisc As String, CRefPrice As Double, CustomerEmail As String = ""
    ''' <summary>
    ''' dbPwd becomes the ";pwd=" connect option for both databases in OpenRecordsets and is also
    ''' handed to StorePostingData.
    ''' </summary>
    Private dbPwd As String = "<database-password>", dbOpen As Boolean = False

    ''' <summary>
    ''' One engine owns both open databases and the single transaction that ProcessUpdate begins,
    ''' commits or rolls back.
    ''' </summary>
    Private DBEngine As New DAO.DBEngine
    Private Pbsdb As DAO.Database
    Private Pbodb As DAO.Database
    ''' <summary>
    ''' Infoset, Pbsinfoset and Businfoset are settings tables used at their first row; flags such
    ''' as GLYN, GLImportGI, SyncLocationQty and MultiSupplierGI are read from them throughout the
    ''' update.
    ''' </summary>
    Private Infoset As DAO.Recordset, Pbsinfoset As DAO.Recordset, Businfoset As DAO.Recordset
    Private Prodset As DAO.Recordset, PGrphSet As DAO.Recordset
    Private CsgnGrphSet As DAO.Recordset, GIStkSet As DAO.Recordset
    Private VelvatixSet As DAO.Recordset, PboSet As DAO.Recordset, Suppset As DAO.Recordset
    Private SGrphset As DAO.Recordset, Altset As DAO.Recordset, CsgnSet As DAO.Recordset
    Private InvPmtSet As DAO.Recordset, SOInvSet As DAO.Recordset, StkOrderSet As DAO.Recordset
    Private GLInfoset As DAO.Recordset, GLSet As DAO.Recordset, GLTrnset As DAO.Recordset
    Private GLGrphset As DAO.Recordset, GLTypeSet As DAO.Recordset
    ''' <summary>
    ''' -1 only between BeginTrans and CommitTrans; the catch in ProcessUpdate tests it to decide
    ''' whether a Rollback is needed.
    ''' </summary>
    Private DBBeginTrans As Integer
    ''' <summary>
    ''' Overwritten by SuppUpdate and by every StkUpdate line right before use, so no value carries
    ''' meaning between methods.
    ''' </summary>
    Private Mth As Integer, Yr As Integer ' Common indexes
    ''' <summary>
    ''' VelvatixDate comes from Info and stamps LastModified and LPurDate and is the reference month
    ''' for supplier ageing; CsgnWH is the main warehouse area; CsgnList is the area that receives
    ''' the stock; CsgnGI chooses the batch counter in NextBatchNo and is written as ToArea.
    ''' </summary>
    Private VelvatixDate As String, CsgnWH As String, CsgnGI As String, CsgnList As String
    Private Recall As String, PBSUSer As String
    Private DelDocket As Integer, KitMfg As Integer, GITfr As Integer, BackOrders As Integer
    ''' <summary>
    ''' When True, stock is also tracked per area in ProdCsgn and CsgnGrph, and Product.InStkQty
    ''' becomes the sum over areas.
    ''' </summary>
    Private CsgnYN As Boolean
    Private DontUpdateSupplier As Boolean, UpdateCurrentCost As Boolean
    Private rc As Boolean

    Public Sub ProcessTransaction()
        Try
            Dim sTemp As String
            Dim strTables() As String
            sTemp = _dxTransaction
            ' Nothing and "" both fail this test in VB, so an unset dxTransaction only sets a
            ' status and opens no database.
            If sTemp > "" Then
                ' The order of replacements matters: "~~" is turned into the table separator
                ' before the column and row markers are matched, so in "~~|" the two tildes form a
                ' table break and the "|" stays as text.
                sTemp = sTemp.Replace("^", "&")
                sTemp = sTemp.Replace("~~", VELVATIX.splitTables)
                sTemp = sTemp.Replace("~_", VELVATIX.splitColumns)
                sTemp = sTemp.Replace("~|", VELVATIX.splitRows)
                ' CChar keeps only the first character of each separator. Text without a table
                ' separator leaves no strTables(1), and the resulting index error reaches Status
                ' prefixed with "!".
                strTables = sTemp.Split(CChar(VELVATIX.splitTables))

                velvatixO = strTables(0).Split(CChar(VELVATIX.splitRows))
                stkO = strTables(1).Split(CChar(VELVATIX.splitRows))

                ' Errors inside ProcessUpdate are caught there, so this catch only covers
                ' decoding.
                ProcessUpdate()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub
    Private Sub ProcessUpdate()
        Try
            ' Cleared first so that a failure while opening recordsets or reading header values,
            ' before BeginTrans, skips the Rollback in the catch.
            DBBeginTrans = 0
            OpenRecordsets()
            ' Header values are read before the transaction. CsgnGI must be set before InfoUpdate
            ' because NextBatchNo picks its counter by it.
            CsgnList = VELVATIX.getO(velvatixO, 1, "CsgnList")
            Recall = VELVATIX.getO(velvatixO, 1, "Recall")
            ' Pbsupdate reads BackOrders again into the same field.
            BackOrders = Val(VELVATIX.getO(velvatixO, 1, "BackOrders"))
            CsgnGI = Trim(VELVATIX.getO(velvatixO, 1, "CsgnGI"))
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            VelvatixDate = Trim(Infoset.Fields("VelvatixDate").Value & "")
            ' Text converted to Boolean; a Null CsgnYn becomes "", the conversion throws, and the
            ' import ends before anything is written.
            CsgnYN = (Infoset.Fields("CsgnYn").Value & "")
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Info..."
            ' InfoUpdate runs first because every later step stamps its recBatchNo. StkUpdate
            ' writes lines and product totals, Pbsupdate adds the header, SuppUpdate posts
            ' supplier balances last. A False from any step throws with VELVATIX.errorMessage, so
            ' the catch rolls back all writes so far, the batch counter included.
            If Not InfoUpdate() Then
                Throw New Exception("Error-InfoUpdate " & VELVATIX.errorMessage)
            End If

            Status = "Updating Products..."
            If Not StkUpdate() Then
                Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
            End If

            Status = "Updating Transaction..."
            If Not Pbsupdate() Then
                Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
            End If
            Status = "Updating Supplier..."
            If Not SuppUpdate() Then
                Throw New Exception("Error-SuppUpdate " & VELVATIX.errorMessage)
            End If
            Status = "Finalising Update ..."
            ' Both branches write inside the open transaction, so a failure in either one rolls
            ' back the whole import.
            If _PostingUID = 0 Then
                If Not VELVATIX.StorePostingData(_dbLocation, dbPwd, _dxTransaction, "GIM") Then
                    Throw New Exception("Error-Storing PostingData to VELVATIXPost " & VELVATIX.errorMessage)
                End If
            Else
                Businfoset.MoveFirst()
                VELVATIX.EditRec(Businfoset)
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
                VELVATIX.UpdateRec(Businfoset)
            End If
            ' The flag is cleared right after the commit, so a later failure in CloseRecordsets
            ' reaches the catch without a Rollback of committed work; the catch then calls
            ' CloseRecordsets a second time.
            DBEngine.CommitTrans(0)
            DBBeginTrans = 0
            If Not CloseRecordsets() Then
                Throw New Exception("Error-Closing Recordsets " & VELVATIX.errorMessage)
            End If
            Status = "Completed..."
        Catch ex As Exception
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            ' The close result is ignored here; Status shows the original failure message.
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub
    Private Sub OpenRecordsets()
        Dim SetOpt As String
        SetOpt = ";pwd=" & dbPwd

        ' Both files are opened shared and writable with the same password option; a wrong path or
        ' password throws before the transaction begins.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, SetOpt)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, SetOpt)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        VelvatixSet = Pbsdb.OpenRecordset("Pbstrans")
        GIStkSet = Pbsdb.OpenRecordset("Stktrans")
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        SGrphset = Pbsdb.OpenRecordset("SuppGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")
        ' PboSet and StkOrderSet come from PBO.Mdb; PboSet gets its "ID" index only inside
        ' Pbsupdate.
        PboSet = Pbodb.OpenRecordset("Pbstrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        StkOrderSet.Index = "UID"

        ' Seek works only on table recordsets with an Index set, and the values passed to Seek
        ' follow that index's columns: ProdCsgn by part then area, ProdGrph by part, year, month,
        ' ProdAlt by part then supplier, SOInv by supplier, order and part.
        SOInvSet.Index = "SOPart"
        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        GIStkSet.Index = "UID"
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        SGrphset.Index = "SuppCode"
        Altset.Index = "ProdSupp"
        InvPmtSet.Index = "Reference"
        ' The settings tables are used at their first row; an empty table makes MoveFirst throw
        ' here, before the transaction starts.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()

        Businfoset.MoveFirst()
        ' GLInfoset is read at the row it opens on; SuppUpdate takes GLDate from it.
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
    ''' <summary>
    ''' Closes in a fixed order. The first failure stops the rest and returns False, with the
    ''' message left in VELVATIX.errorMessage.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            ' The ?. operator skips recordsets that were never opened, so this also works after
            ' OpenRecordsets failed partway. The databases close only after all their recordsets.
            Infoset?.Close()
            Pbsinfoset?.Close()
            Businfoset?.Close()
            Prodset?.Close()
            VelvatixSet?.Close()
            GIStkSet?.Close()
            Suppset?.Close()
            PGrphSet?.Close()
            CsgnSet?.Close()
            CsgnGrphSet?.Close()
            SGrphset?.Close()
            Altset?.Close()
            StkOrderSet?.Close()
            GLInfoset?.Close()
            GLSet?.Close()
            GLTrnset?.Close()
            GLGrphset?.Close()
            GLTypeSet?.Close()
            PboSet?.Close()
            InvPmtSet?.Close()
            SOInvSet?.Close()
            Pbsdb?.Close()
            Pbodb?.Close()
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function InfoUpdate() As Boolean
        Try
            ' True passed to the Integer parameter becomes -1, which NextBatchNo's "= True" test
            ' matches, so the counter is saved. NextBatchNo also sets recBatchNo itself; its Long
            ' result is stored back as a Double.
            recBatchNo = NextBatchNo(True)
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Public Function SuppUpdate() As Boolean
        Dim LastOrderValue As Double, SupplierNo As String, UnPaid As String
        Dim dtDueDate As Long, dtVelvatixDate As Long, DueDate As String
        Try
            ' The negative of header Total plus Duty, AgentCost, Insurance and Freight: Total 500,
            ' Duty 20, Freight 30 and the rest 0 gives -550. This signed amount goes into every
            ' ageing bucket and purchase total below.
            LastOrderValue = -Val(VELVATIX.getO(velvatixO, 1, "Total")) - Val(VELVATIX.getO(velvatixO, 1, "Duty")) - _
                Val(VELVATIX.getO(velvatixO, 1, "AgentCost")) - Val(VELVATIX.getO(velvatixO, 1, "Insurance")) - Val(VELVATIX.getO(velvatixO, 1, "Freight"))
            SupplierNo = VELVATIX.getO(velvatixO, 1, "SuppCode")

            ' With no matching supplier the method changes nothing and returns True. When called
            ' from ProcessUpdate this cannot happen, because Pbsupdate runs first and throws on
            ' the same code.
            Suppset.Seek("=", SupplierNo)
            If Not Suppset.NoMatch Then
                If VELVATIX.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                ' FOB totals always go to the importing supplier, even when balances below go to a
                ' bill-to account.
                Suppset.Fields("FOBValMtd").Value = Val(Suppset.Fields("FOBValMtd").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "FOBTotal"))
                Suppset.Fields("FOBValYtd").Value = Val(Suppset.Fields("FOBValYtd").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "FOBTotal"))
                Suppset.Fields("LastModified").Value = VelvatixDate
                Suppset.Fields("BatchNo").Value = recBatchNo
                If VELVATIX.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                ' Ageing and purchase values are posted only with GLImportGI set; otherwise only
                ' FOB totals and the stamps change.
                If Pbsinfoset.Fields("GLImportGI").Value = True Then
                    ' A supplier with a Billto code has its balance posted to that account; the
                    ' edit below applies to whichever record the seek lands on.
                    If Trim(Suppset.Fields("Billto").Value & "") > "" Then
                        Suppset.Seek("=", Suppset.Fields("Billto").Value & "")
                    Else
                        Suppset.Seek("=", SupplierNo)
                    End If
                    If VELVATIX.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                    ' Characters 7-10 are read as the year and 4-5 as the month, so a dd/mm/yyyy
                    ' layout is expected. Year*12+month makes months comparable across year ends:
                    ' December of one year and January of the next differ by 1.
                    dtDueDate = Val(Mid(VELVATIX.getO(velvatixO, 1, "DueDate"), 7, 4)) * 12 + Val(Mid(VELVATIX.getO(velvatixO, 1, "DueDate"), 4, 2))
                    dtVelvatixDate = Val(Mid(VelvatixDate, 7, 4)) * 12 + Val(Mid(VelvatixDate, 4, 2))
                    ' The bucket depends on how many months the due month lies before the posting
                    ' month: 0 is C, 1 is T, 2 is S, 3 or more is N, and any later month stays F.
                    ' With posting index 100 and due index 97, the amount goes to NinetyDays and
                    ' also to Total.
                    UnPaid = "F"
                    If dtDueDate = dtVelvatixDate Then UnPaid = "C"
                    If dtDueDate = dtVelvatixDate - 1 Then UnPaid = "T"
                    If dtDueDate = dtVelvatixDate - 2 Then UnPaid = "S"
                    If dtDueDate <= dtVelvatixDate - 3 Then UnPaid = "N"
                    If UnPaid = "C" Then Suppset.Fields("Current").Value = Val(Suppset.Fields("Current").Value & "") + LastOrderValue
                    If UnPaid = "T" Then Suppset.Fields("ThirtyDays").Value = Val(Suppset.Fields("ThirtyDays").Value & "") + LastOrderValue
                    If UnPaid = "S" Then Suppset.Fields("SixtyDays").Value = Val(Suppset.Fields("SixtyDays").Value & "") + LastOrderValue
                    If UnPaid = "N" Then Suppset.Fields("NinetyDays").Value = Val(Suppset.Fields("NinetyDays").Value & "") + LastOrderValue
                    If UnPaid = "F" Then Suppset.Fields("Future").Value = Val(Suppset.Fields("Future").Value & "") + LastOrderValue
                    ' Future amounts are left out of Total, while PurValMtd and PurValYtd below
                    ' take every amount.
                    If UnPaid <> "F" Then Suppset.Fields("Total").Value = Val(Suppset.Fields("Total").Value & "") + LastOrderValue
                    Suppset.Fields("PurValMtd").Value = Val(Suppset.Fields("PurValMtd").Value & "") + LastOrderValue
                    Suppset.Fields("PurValYtd").Value = Val(Suppset.Fields("PurValYtd").Value & "") + LastOrderValue

                    Suppset.Fields("LastModified").Value = VelvatixDate
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If VELVATIX.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                    ' The GL ageing measures against GLInfo's GLDate instead of VelvatixDate, so the
                    ' same invoice can land in a different bucket here.
                    If Infoset.Fields("GLYN").Value = True Then
                        If VELVATIX.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                        DueDate = VELVATIX.getO(velvatixO, 1, "DueDate")
                        dtDueDate = Val(Mid(DueDate, 7, 4)) * 12 + Val(Mid(DueDate, 4, 2))
                        ' GLDate is read with the same character positions as VelvatixDate.
                        dtVelvatixDate = Val(Mid(GLInfoset.Fields("GLDate").Value, 7, 4)) * 12 + Val(Mid(GLInfoset.Fields("GLDate").Value, 4, 2))
                        UnPaid = "F"
                        If dtDueDate = dtVelvatixDate Then UnPaid = "C"
                        If dtDueDate = dtVelvatixDate - 1 Then UnPaid = "T"
                        If dtDueDate = dtVelvatixDate - 2 Then UnPaid = "S"
                        If dtDueDate <= dtVelvatixDate - 3 Then UnPaid = "N"
                        If UnPaid = "C" Then Suppset.Fields("GLCurrent").Value = Val(Suppset.Fields("GLCurrent").Value & "") + LastOrderValue
                        If UnPaid = "T" Then Suppset.Fields("GL30Days").Value = Val(Suppset.Fields("GL30Days").Value & "") + LastOrderValue
                        If UnPaid = "S" Then Suppset.Fields("GL60Days").Value = Val(Suppset.Fields("GL60Days").Value & "") + LastOrderValue
                        If UnPaid = "N" Then Suppset.Fields("GL90Days").Value = Val(Suppset.Fields("GL90Days").Value & "") + LastOrderValue
                        If UnPaid = "F" Then Suppset.Fields("GLInvFuture").Value = Val(Suppset.Fields("GLInvFuture").Value & "") + LastOrderValue
                        If UnPaid <> "F" Then Suppset.Fields("GLTotal").Value = Val(Suppset.Fields("GLTotal").Value & "") + LastOrderValue

                        If VELVATIX.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                    End If
                    ' The seek returns Suppset to the importing supplier after the bill-to detour.
                    ' The graph row below is keyed by the importing supplier's code, not the
                    ' bill-to.
                    Suppset.Seek("=", SupplierNo)
                    ' The graph month comes from the due date, not the posting date.
                    Yr = Val(Mid(VELVATIX.getO(velvatixO, 1, "DueDate"), 7, 4))
                    Mth = Val(Mid(VELVATIX.getO(velvatixO, 1, "DueDate"), 4, 2))
                    ' One SuppGrph row per supplier, year and month; it is created with its key
                    ' fields on first use, and PurchFOB and PurchVal are added to it on each
                    ' import.
                    SGrphset.Seek("=", SupplierNo, Yr, Mth)
                    If Not SGrphset.NoMatch Then
                        If VELVATIX.EditRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                    Else
                        If VELVATIX.AddNewRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                        SGrphset.Fields("SuppCode").Value = SupplierNo
                        SGrphset.Fields("Year").Value = Yr
                        SGrphset.Fields("Month").Value = Mth
                    End If
                    SGrphset.Fields("PurchFOB").Value = Val(SGrphset.Fields("PurchFOB").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "FOBTotal"))
                    If Pbsinfoset.Fields("GLImportGI").Value = True Then
                        SGrphset.Fields("PurchVal").Value = Val(SGrphset.Fields("PurchVal").Value & "") + LastOrderValue
                    End If
                    If VELVATIX.UpdateRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                End If
            End If
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function Pbsupdate() As Boolean
        Dim supplierNo As String, LastOrderValue As Double
        Try
            supplierNo = VELVATIX.getO(velvatixO, 1, "SuppCode")
            ' Overwrites the shared BackOrders with the same header value that ProcessUpdate read.
            BackOrders = Val(VELVATIX.getO(velvatixO, 1, "BackOrders"))
            LastOrderValue = Val(VELVATIX.getO(velvatixO, 1, "Total"))

            Suppset.Seek("=", supplierNo)
            ' An unknown supplier aborts the whole import, because ProcessUpdate throws on False.
            ' The found row stays current and supplies Phone, Fax and Account further down.
            If Suppset.NoMatch Then Throw New Exception("Error VelvatixUpdate Supplier: " & supplierNo & " not Found")
            ' A recall with no back orders deletes the existing PBO header "SO"+OrderNo; if there
            ' is no such header, nothing happens.
            If Recall > "" And BackOrders = 0 AndAlso Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")) > "" Then
                ' The index is set here because OpenRecordsets leaves PboSet without one.
                PboSet.Index = "ID"
                PboSet.Seek("=", "SO" & Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")))
                If Not PboSet.NoMatch Then
                    If VELVATIX.DeleteRec(PboSet) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                End If
            End If
            ' The header row is new. Text fields are cut to the column Size with Mid, so long
            ' input is truncated rather than rejected, and blank input leaves the table default.
            If VELVATIX.AddNewRec(VelvatixSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
            VelvatixSet.Fields("SuppCode").Value = Trim(VELVATIX.getO(velvatixO, 1, "SuppCode"))
            If Trim(VELVATIX.getO(velvatixO, 1, "BillTo")) > "" Then VelvatixSet.Fields("BillTo").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "BillTo")), 1, VelvatixSet.Fields("BillTo").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Name")) > "" Then VelvatixSet.Fields("Name").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Name")), 1, VelvatixSet.Fields("Name").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address1")) > "" Then VelvatixSet.Fields("Address1").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Address1")), 1, VelvatixSet.Fields("Address1").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address2")) > "" Then VelvatixSet.Fields("Address2").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Address2")), 1, VelvatixSet.Fields("Address2").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address3")) > "" Then VelvatixSet.Fields("Address3").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Address3")), 1, VelvatixSet.Fields("Address3").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")) > "" Then VelvatixSet.Fields("OrderNo").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")), 1, VelvatixSet.Fields("OrderNo").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "InvNo")) > "" Then VelvatixSet.Fields("InvNo").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Reference")), 1, VelvatixSet.Fields("InvNo").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "DueDate")) > "" Then VelvatixSet.Fields("DueDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
            If Trim(VELVATIX.getO(velvatixO, 1, "Ship")) > "" Then VelvatixSet.Fields("InvNo").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Reference")), 1, VelvatixSet.Fields("InvNo").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "EnterBy")) > "" Then VelvatixSet.Fields("InvNo").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Reference")), 1, VelvatixSet.Fields("InvNo").Size)
            ' Val turns non-numeric or blank text into 0.
            VelvatixSet.Fields("ExRate").Value = Val(VELVATIX.getO(velvatixO, 1, "ExRate"))
            VelvatixSet.Fields("Duty").Value = Val(VELVATIX.getO(velvatixO, 1, "Duty"))
            VelvatixSet.Fields("AgentCost").Value = Val(VELVATIX.getO(velvatixO, 1, "AgentCost"))
            VelvatixSet.Fields("Insurance").Value = Val(VELVATIX.getO(velvatixO, 1, "Insurance"))
            VelvatixSet.Fields("Freight").Value = Val(VELVATIX.getO(velvatixO, 1, "Freight"))
            ' Str puts a leading space before a positive number and Trim removes it, so batch 42
            ' gives "GI42". StkUpdate puts the same ID on each stock line.
            VelvatixSet.Fields("Id").Value = "GI" & Trim(Str(recBatchNo))
            VelvatixSet.Fields("TrnType").Value = "GI"
            ' With GLImportGI the header is an open invoice net of costs: Total 500, Duty 20 and
            ' Freight 30 give 450 in Unpaid, Total and SubTotal. The InvPmt row records the full
            ' 500 as Amount. Without the flag, the header is entered as paid at the full Total.
            If Pbsinfoset.Fields("GLImportGI").Value = True Then
                VelvatixSet.Fields("Unpaid").Value = _
                LastOrderValue - Val(VELVATIX.getO(velvatixO, 1, "Duty")) - Val(VELVATIX.getO(velvatixO, 1, "AgentCost")) - Val(VELVATIX.getO(velvatixO, 1, "Insurance")) - Val(VELVATIX.getO(velvatixO, 1, "Freight"))
                VelvatixSet.Fields("Paid").Value = 0
                VelvatixSet.Fields("Total").Value = _
                 LastOrderValue - Val(VELVATIX.getO(velvatixO, 1, "Duty")) - Val(VELVATIX.getO(velvatixO, 1, "AgentCost")) - Val(VELVATIX.getO(velvatixO, 1, "Insurance")) - Val(VELVATIX.getO(velvatixO, 1, "Freight"))
                VelvatixSet.Fields("SubTotal").Value = _
                 LastOrderValue - Val(VELVATIX.getO(velvatixO, 1, "Duty")) - Val(VELVATIX.getO(velvatixO, 1, "AgentCost")) - Val(VELVATIX.getO(velvatixO, 1, "Insurance")) - Val(VELVATIX.getO(velvatixO, 1, "Freight"))
                If VELVATIX.AddNewRec(InvPmtSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
                InvPmtSet.Fields("TrnDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
                InvPmtSet.Fields("ApplyDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
                InvPmtSet.Fields("CustSupp").Value = Trim(VELVATIX.getO(velvatixO, 1, "BillTo"))
                ' Reference is "GI", the supplier code, "-" and the header Reference, cut to the
                ' column size; InvPmtSet is indexed on this column.
                InvPmtSet.Fields("Reference").Value = Left("GI" & supplierNo & "-" & Trim(VELVATIX.getO(velvatixO, 1, "Reference")), InvPmtSet.Fields("Reference").Size)
                InvPmtSet.Fields("Amount").Value = Val(LastOrderValue)
                If Trim(VELVATIX.getO(velvatixO, 1, "Reference")) > "" Then InvPmtSet.Fields("Invno").Value = Left(VELVATIX.getO(velvatixO, 1, "Reference"), InvPmtSet.Fields("InvNo").Size)
                InvPmtSet.Fields("GST").Value = 0
                InvPmtSet.Fields("Batch").Value = recBatchNo
                If VELVATIX.UpdateRec(InvPmtSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
            Else
                VelvatixSet.Fields("Unpaid").Value = 0
                VelvatixSet.Fields("Paid").Value = Val(LastOrderValue)
                VelvatixSet.Fields("Total").Value = Val(LastOrderValue)
                VelvatixSet.Fields("SubTotal").Value = Val(LastOrderValue)
            End If
            VelvatixSet.Fields("Date").Value = VelvatixDate
            ' A non-blank Reference overwrites any InvNo set above. DueDate is written here even
            ' when it is blank.
            If Trim(VELVATIX.getO(velvatixO, 1, "Reference")) > "" Then VelvatixSet.Fields("InvNo").Value = Left(VELVATIX.getO(velvatixO, 1, "Reference"), VelvatixSet.Fields("InvNo").Size)
            VelvatixSet.Fields("DueDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
            ' DelAd1-DelAd3 receive the supplier's Phone, Fax and Account from the Suppset row
            ' found above.
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then VelvatixSet.Fields("DelAd1").Value = Suppset.Fields("Phone").Value & ""
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then VelvatixSet.Fields("DelAd2").Value = Suppset.Fields("Fax").Value & ""
            If Trim(Suppset.Fields("Account").Value & "") > "" Then VelvatixSet.Fields("DelAd3").Value = Suppset.Fields("Account").Value & ""
            VelvatixSet.Fields("BatchNo").Value = recBatchNo
            ' The header starts as DontPost True and FileStatus "Y". Only when both GLYN and
            ' GLImportGI are set does it get GLStatus "VELVATIX" and DontPost False.
            VelvatixSet.Fields("DontPost").Value = True
            VelvatixSet.Fields("FileStatus").Value = "Y"
            VelvatixSet.Fields("EnteredFrom").Value = "GIM"
            VelvatixSet.Fields("BatchNo").Value = recBatchNo

            If Infoset.Fields("GLYN").Value = True And Pbsinfoset.Fields("GLImportGI").Value = True Then
                VelvatixSet.Fields("GLStatus").Value = "VELVATIX"
                VelvatixSet.Fields("filestatus").Value = "Y"
                VelvatixSet.Fields("DontPost").Value = False
            End If
            ' A consignment import with a receiving area records that area and the main warehouse
            ' as Arrival; otherwise Area holds the main warehouse.
            If CsgnYN And CsgnList > "" Then
                VelvatixSet.Fields("Area").Value = CsgnList
                VelvatixSet.Fields("Arrival").Value = CsgnWH
            Else
                VelvatixSet.Fields("Area").Value = CsgnWH
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "AuthCode")) > "" Then VelvatixSet.Fields("SalesMan").Value = Trim(VELVATIX.getO(velvatixO, 1, "AuthCode"))
            If VELVATIX.UpdateRec(VelvatixSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function StkUpdate() As Boolean
        Dim PartNo As String, PurchaseQty As Single
        Dim FOBCost As Double
        Dim LastCost As Double, StockBal As Single, SupplierNo As String
        Dim StoreStkQty As Single, DueDate As String
        Dim Profit As Single
        Dim Duty As Double, LastCostOldValue As Single
        Dim i As Integer, ProdNet As Double, InstkVal As Double
        Dim SOPrice As Double
        Dim SerNo As String
        Dim LastSerLen As Integer
        Dim SuppCost As Double
        Dim CsgnOldStockQty As Single, SuppQty As Single
        Dim WHValmin1 As Single, WhValPlus1 As Single, NewAverageCost As Double, StockQty As Single
        Dim OldStockQty As Single, StoreCheckQty As Single, Checkqty As Single
        Dim NewCsgnQty As Single
        Dim NextSer As String, SerLoc As Integer, Strl As String, CallOrd As DateTime
        Dim SerialNumbersetA As DAO.Recordset

        Dim CsgnGINow As String
        ' A copy of CsgnList used as the area key for the consignment graph rows.
        CsgnGINow = CsgnList
        SupplierNo = Trim(VELVATIX.getO(velvatixO, 1, "SuppCode"))
        DueDate = Trim(VELVATIX.getO(velvatixO, 1, "DueDate"))
        ' CDate runs before the Try. An empty or unparsable DueDate throws straight to
        ' ProcessUpdate, which rolls back and shows the raw conversion message instead of an
        ' "Error-StkUpdate" text.
        CallOrd = CDate(DueDate)
        Try
            ' Each line updates Product and the related tables, then writes one Stktrans line.
            For i = 1 To stkO.Length - 1
                PartNo = VELVATIX.getO(stkO, i, "Part")
                ' An empty or all-space part is not greater than twenty spaces, so such a line is
                ' skipped and nothing is written for it.
                If PartNo > Space(20) Then
                    PurchaseQty = Val(VELVATIX.getO(stkO, i, "Supp"))
                    SuppCost = Val(VELVATIX.getO(stkO, i, "Price"))
                    FOBCost = Val(VELVATIX.getO(stkO, i, "FOB"))
                    Duty = Val(VELVATIX.getO(stkO, i, "Duty"))
                    ProdNet = Val(VELVATIX.getO(stkO, i, "Nett"))
                    Prodset.Seek("=", PartNo)
                    ' For an unknown part, product, graph and alternate-supplier updates are
                    ' skipped, but the SOInv update and the Stktrans line still happen.
                    If Not Prodset.NoMatch Then
                        ' A zero quantity leaves Product untouched, but the order reduction, graph
                        ' rows and the stock line still run.
                        If PurchaseQty <> 0 Then
                            If VELVATIX.EditRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                            ' The previous average cost, last cost and stock quantity are captured
                            ' before Qrec changes InStkQty; the weighted average and repricing
                            ' below use these values.
                            LastCostOldValue = Val(Prodset.Fields("AveCost").Value & "")
                            LastCost = Val(Prodset.Fields("LastCost").Value & "")
                            OldStockQty = Val(Prodset.Fields("InStkQty").Value & "")
                            VELVATIX.Qrec(Prodset, "InStkQty", "", PurchaseQty)
                            ' The InStkQty read right after Qrec is the figure later stored in the
                            ' line's Instkqty.
                            StockQty = Val(Prodset.Fields("Instkqty").Value & "")
                            VELVATIX.Qrec(Prodset, "PurQtyMtd", "", PurchaseQty)
                            VELVATIX.Qrec(Prodset, "PurQtyYtd", "", PurchaseQty)
                            VELVATIX.Qrec(Prodset, "PurValMtd", "", ProdNet)
                            VELVATIX.Qrec(Prodset, "PurValYtd", "", ProdNet)
                            Prodset.Fields("LastSupp").Value = SupplierNo
                            Prodset.Fields("LPurDate").Value = VelvatixDate
                            If IsDate(Prodset.Fields("FPurDate").Value & "") = False Then Prodset.Fields("FpurDate").Value = VelvatixDate
                            ' AllocQty and AllocVal receive the previous LastCost and Price3
                            ' before LastCost is replaced. LastCost changes only for a positive
                            ' quantity, so a negative line keeps the old cost.
                            If SuppCost <> 0 Then
                                Prodset.Fields("AllocQty").Value = Val(Prodset.Fields("LastCost").Value & "")
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price3").Value & "")
                                If PurchaseQty > 0 Then Prodset.Fields("LastCost").Value = SuppCost
                            End If
                            Prodset.Fields("Duty").Value = Duty

                            SOPrice = SuppCost
                            ' With RePrice 1, each of Price1-Price6 is scaled by new cost /
                            ' previous LastCost and then passed through Round5090. With LastCost
                            ' 10 and SuppCost 12 the ratio is 1.2, and 24.99 becomes 29.988, then
                            ' 29.90. The step is skipped when the previous LastCost is 0.
                            If Val(VELVATIX.getO(stkO, i, "RePrice")) = 1 And SuppCost <> 0 Then
                                Profit = 0
                                If LastCost > 0 And SOPrice > 0 Then
                                    Prodset.Fields("Price1").Value = Round5090(Val(Prodset.Fields("Price1").Value & "") _
                                    * (SOPrice / LastCost))
                                    Prodset.Fields("Price2").Value = Round5090(Val(Prodset.Fields("Price2").Value & "") _
                                    * (SOPrice / LastCost))
                                    Prodset.Fields("Price3").Value = Round5090(Val(Prodset.Fields("Price3").Value & "") _
                                    * (SOPrice / LastCost))
                                    Prodset.Fields("Price4").Value = Round5090(Val(Prodset.Fields("Price4").Value & "") _
                                    * (SOPrice / LastCost))
                                    Prodset.Fields("Price5").Value = Round5090(Val(Prodset.Fields("Price5").Value & "") _
                                    * (SOPrice / LastCost))
                                    Prodset.Fields("Price6").Value = Round5090(Val(Prodset.Fields("Price6").Value & "") _
                                    * (SOPrice / LastCost))
                                End If
                            End If

                            ' CurrCost takes the FOB cost only when Info.BaseCost and
                            ' VELVATIXInfo.POS are both False, the quantity is positive and the
                            ' FOB is non-zero.
                            If Infoset.Fields("BaseCost").Value = False And Pbsinfoset.Fields("POS").Value = False And PurchaseQty > 0 Then
                                If FOBCost <> 0 Then
                                    Prodset.Fields("CurrCost").Value = FOBCost
                                End If
                            End If
                            ' Weighted average = (old qty × old average + bought qty × new cost) /
                            ' new balance: 10 at 4.00 plus 5 at 7.00 gives 75 / 15 = 5.00. It
                            ' resets to the new cost when the old average is 0, the old qty is at
                            ' most 1 or the balance is below 1, which also avoids dividing by
                            ' zero.
                            If SuppCost <> 0 Then
                                NewAverageCost = SuppCost
                                StockBal = Val(Prodset.Fields("InStkQty").Value & "")
                                If LastCostOldValue = 0 Or OldStockQty <= 1 Or StockBal < 1 Then
                                    Prodset.Fields("AveCost").Value = NewAverageCost
                                Else
                                    Prodset.Fields("AveCost").Value = ((OldStockQty * LastCostOldValue) + (PurchaseQty * NewAverageCost)) / StockBal
                                End If
                            End If
                            ' InStkVal is computed again after the consignment block, since
                            ' InStkQty may then be replaced by the area total.
                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                            If CsgnYN = True Then
                                ' The area row for this part and the receiving area is edited, or
                                ' created with its key fields if missing.
                                CsgnSet.Seek("=", PartNo, CsgnList)
                                If Not CsgnSet.NoMatch Then
                                    If VELVATIX.EditRec(CsgnSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                                Else
                                    If VELVATIX.AddNewRec(CsgnSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                                    CsgnSet.Fields("Part").Value = PartNo
                                    CsgnSet.Fields("Area").Value = CsgnList
                                End If
                                ' WHValmin1 holds the area's previous average cost and WhValPlus1
                                ' its previous quantity; the same averaging rule as for Product is
                                ' then applied at area level.
                                WHValmin1 = Val(CsgnSet.Fields("AveCost").Value & "")
                                WhValPlus1 = Val(CsgnSet.Fields("InStkQty").Value & "")
                                VELVATIX.Qrec(CsgnSet, "PurQtyMtd", "", PurchaseQty)
                                VELVATIX.Qrec(CsgnSet, "PurQtyYtd", "", PurchaseQty)
                                VELVATIX.Qrec(CsgnSet, "PurValMtd", "", ProdNet)
                                VELVATIX.Qrec(CsgnSet, "PurValYtd", "", ProdNet)
                                VELVATIX.Qrec(CsgnSet, "InStkQty", "", PurchaseQty)
                                If SuppCost <> 0 Then
                                    NewAverageCost = SuppCost
                                    Checkqty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                    If WHValmin1 = 0 Or WhValPlus1 <= 1 Or Checkqty < 1 Then
                                        CsgnSet.Fields("AveCost").Value = NewAverageCost
                                    Else
                                        CsgnSet.Fields("AveCost").Value = ((WhValPlus1 * WHValmin1) + (PurchaseQty * NewAverageCost)) / Checkqty
                                    End If
                                End If
                                CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * _
                                Val(CsgnSet.Fields("AveCost").Value & "")
                                ' Area LocalQty = stock minus customer and job orders, valued at
                                ' the area average.
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") _
                                - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                ' Area purchase dates use DueDate, while the product dates use
                                ' VelvatixDate.
                                CsgnSet.Fields("LPurDate").Value = DueDate
                                If IsDate(CsgnSet.Fields("FPurDate").Value) = False Then CsgnSet.Fields("FPurDate").Value = DueDate
                                NewCsgnQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                ' Blank locations are set to "TBA" first because updateLcn does
                                ' nothing for a blank location. A receipt into the main warehouse
                                ' uses the product's location; other areas use the area row's
                                ' location.
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    If CsgnList = CsgnWH Then
                                        rc = updateLcn(PartNo, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), PurchaseQty)
                                    Else
                                        rc = updateLcn(PartNo, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), PurchaseQty)
                                    End If
                                End If
                                ' The area row is saved before addCsgn runs below, so the summed
                                ' total includes this receipt.
                                If VELVATIX.UpdateRec(CsgnSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)

                                ' Product LocalQty uses only the main warehouse row's stock (0 if
                                ' the part has none there) minus customer orders, and InStkQty
                                ' becomes the sum over areas from addCsgn.
                                CsgnSet.Seek("=", PartNo, CsgnWH)
                                If Not CsgnSet.NoMatch Then
                                    StoreCheckQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                Else
                                    StoreCheckQty = 0
                                End If
                                Prodset.Fields("LocalQty").Value = StoreCheckQty - Val(Prodset.Fields("CustOrdQty").Value & "")
                                Prodset.Fields("InStkQty").Value = addCsgn(PartNo)
                                StoreStkQty = StoreCheckQty
                            Else
                                ' Without consignment, the location row is keyed with area "".
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    rc = updateLcn(PartNo, "", Trim(Prodset.Fields("Location").Value & ""), PurchaseQty)
                                End If
                                Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InStkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") _
                                - Val(Prodset.Fields("JCOrdQty").Value & "")
                                StoreStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                            End If
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            ' ZeroStock overrides every quantity, value and cost computed above
                            ' with 0.
                            If Prodset.Fields("ZeroStock").Value = True Then
                                Prodset.Fields("InStkVal").Value = 0
                                Prodset.Fields("InStkQty").Value = 0
                                Prodset.Fields("LocalQty").Value = 0
                                Prodset.Fields("LocalVal").Value = 0
                                Prodset.Fields("AveCost").Value = 0
                                Prodset.Fields("LastCost").Value = 0
                            End If
                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then
                                Prodset.Fields("Active").Value = True
                            End If
                            Prodset.Fields("LastModified").Value = VelvatixDate
                            Prodset.Fields("BatchNo").Value = recBatchNo
                            If VELVATIX.UpdateRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                        End If

                        ' The order is reduced only when the product has outstanding supplier
                        ' orders and MatchOrders gave this line a UID. Prodset is read after its
                        ' UpdateRec, relying on the record staying current.
                        If Val(Prodset.Fields("SuppOrdQty").Value & "") > 0 And Val(VELVATIX.getO(stkO, i, "UID")) > 0 Then

                            SOReduce(PartNo, PurchaseQty, SuppCost, SuppQty, Trim(VELVATIX.getO(stkO, i, "OrderNo")), Val(VELVATIX.getO(stkO, i, "UID")), i)

                            ' With ShowSODate the product is sought again and its SuppordDate is
                            ' cleared to Null.
                            If Businfoset.Fields("ShowSODate").Value = True Then
                                Prodset.Seek("=", PartNo)
                                'if close order and nothing has been taken from stock then we can clear SOCalldate
                                If Not Prodset.NoMatch Then
                                    If VELVATIX.EditRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                                    Prodset.Fields("SuppordDate").Value = System.DBNull.Value
                                    If VELVATIX.UpdateRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                                End If
                            End If
                        End If
                        ' Month comes from the DueDate text and Year from CallOrd, both from the
                        ' same due date; one ProdGrph row per part, year and month is created on
                        ' first use.
                        Mth = Month(DueDate)
                        Yr = Year(CallOrd)
                        PGrphSet.Seek("=", PartNo, Yr, Mth)
                        If Not PGrphSet.NoMatch Then
                            If VELVATIX.EditRec(PGrphSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                        Else
                            If VELVATIX.AddNewRec(PGrphSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                            PGrphSet.Fields("Part").Value = PartNo
                            PGrphSet.Fields("Year").Value = Yr
                            PGrphSet.Fields("Month").Value = Mth
                        End If
                        VELVATIX.Qrec(PGrphSet, "PurchQty", "", PurchaseQty)
                        VELVATIX.Qrec(PGrphSet, "PurchVal", "", ProdNet)
                        If VELVATIX.UpdateRec(PGrphSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                        If CsgnYN = True Then
                            ' Consignment graph rows are keyed by part, receiving area, year and
                            ' month.
                            CsgnGrphSet.Seek("=", PartNo, CsgnGINow, Yr, Mth)
                            If Not CsgnGrphSet.NoMatch Then
                                If VELVATIX.EditRec(CsgnGrphSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                            Else
                                If VELVATIX.AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                                CsgnGrphSet.Fields("Part").Value = PartNo
                                CsgnGrphSet.Fields("Area").Value = CsgnGINow
                                CsgnGrphSet.Fields("Year").Value = Yr
                                CsgnGrphSet.Fields("Month").Value = Mth
                            End If
                            VELVATIX.Qrec(CsgnGrphSet, "PurchQty", "", PurchaseQty - CsgnOldStockQty)
                            VELVATIX.Qrec(CsgnGrphSet, "PurchVal", "", ProdNet - InstkVal)
                            If VELVATIX.UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                        End If
                        ' Only receipts with a positive quantity update or create the
                        ' part/supplier row with the latest cost, FOB, invoice and posting date.
                        If PurchaseQty > 0 Then
                            Altset.Seek("=", PartNo, SupplierNo)
                            If Not Altset.NoMatch Then
                                If VELVATIX.EditRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                                Altset.Fields("SuppCost").Value = SuppCost
                                Altset.Fields("SuppFOB").Value = FOBCost
                                If Trim(VELVATIX.getO(velvatixO, 1, "Reference")) > "" Then Altset.Fields("SuppInv").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Reference")), Altset.Fields("SuppInv").Size)
                                Altset.Fields("SuppDate").Value = VelvatixDate
                                If VELVATIX.UpdateRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                            Else
                                If VELVATIX.AddNewRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                                Altset.Fields("SuppProd").Value = PartNo
                                Altset.Fields("SuppCode").Value = SupplierNo
                                Altset.Fields("SuppCost").Value = SuppCost
                                Altset.Fields("SuppFOB").Value = FOBCost
                                If Trim(VELVATIX.getO(velvatixO, 1, "Reference")) > "" Then Altset.Fields("SuppInv").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Reference")), Altset.Fields("SuppInv").Size)
                                Altset.Fields("SuppDate").Value = VelvatixDate
                                If VELVATIX.UpdateRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                            End If
                        End If
                    End If
                    ' A matching SOInv row for supplier, order and part is marked "GIMP" with the
                    ' invoice, date, quantity and price; with no row, nothing happens.
                    If Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")) > "" Then
                        SOInvSet.Seek("=", SupplierNo, (Trim(VELVATIX.getO(velvatixO, 1, "OrderNo"))), (Trim(PartNo)))
                        If Not SOInvSet.NoMatch Then
                            If VELVATIX.EditRec(SOInvSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                            SOInvSet.Fields("InvoiceNumber").Value = Trim(VELVATIX.getO(velvatixO, 1, "Reference"))
                            SOInvSet.Fields("DateSupplied").Value = DueDate
                            SOInvSet.Fields("QtySupplied").Value = PurchaseQty
                            SOInvSet.Fields("PriceSupplied").Value = SuppCost
                            SOInvSet.Fields("Status").Value = "GIMP"
                            If VELVATIX.UpdateRec(SOInvSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                        End If
                    End If
                    ' The stock line carries the header's "GI"+batch ID, and Lne holds the import
                    ' line index.
                    If VELVATIX.AddNewRec(GIStkSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                    GIStkSet.Fields("TrnType").Value = "GI"
                    GIStkSet.Fields("Reference").Value = SupplierNo

                    ' This is a text comparison: a line Reference of "" or "0" is not greater than
                    ' "0", so the header Reference is used instead.
                    If Trim(VELVATIX.getO(stkO, i, "Reference")) > "0" Then
                        GIStkSet.Fields("InvNo").Value = Trim(Left(VELVATIX.getO(stkO, i, "Reference"), GIStkSet.Fields("InvNo").Size))
                    Else
                        GIStkSet.Fields("InvNo").Value = Trim(Left(Trim(VELVATIX.getO(velvatixO, 1, "Reference")) & "", GIStkSet.Fields("InvNo").Size))
                    End If
                    GIStkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
                    GIStkSet.Fields("DueDate").Value = DueDate
                    GIStkSet.Fields("Part").Value = Trim(PartNo)
                    If Trim(VELVATIX.getO(stkO, i, "Desc")) > "" Then GIStkSet.Fields("Desc").Value = Trim(Left(VELVATIX.getO(stkO, i, "Desc"), GIStkSet.Fields("Desc").Size))
                    If Trim(VELVATIX.getO(stkO, i, "OrderNo")) > "" Then GIStkSet.Fields("OrderNo").Value = Left(VELVATIX.getO(stkO, i, "OrderNo"), GIStkSet.Fields("OrderNo").Size)
                    GIStkSet.Fields("Supp").Value = PurchaseQty
                    GIStkSet.Fields("FOB").Value = FOBCost
                    GIStkSet.Fields("DutyRate").Value = Duty
                    GIStkSet.Fields("Price").Value = SuppCost
                    GIStkSet.Fields("Nett").Value = ProdNet
                    GIStkSet.Fields("Lne").Value = i
                    GIStkSet.Fields("Instkqty").Value = StockQty
                    GIStkSet.Fields("WHQty").Value = NewCsgnQty
                    If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then GIStkSet.Fields("Grpcode").Value = Left(Prodset.Fields("GrpCode").Value & "", GIStkSet.Fields("Grpcode").Size)
                    If Trim(Prodset.Fields("Location").Value & "") > "" Then GIStkSet.Fields("Location").Value = Left(Prodset.Fields("Location").Value & "", GIStkSet.Fields("Location").Size)
                    ' Transfer areas are recorded only for consignment imports that have a
                    ' receiving area.
                    If CsgnYN = True And CsgnList > "" Then
                        GIStkSet.Fields("FromArea").Value = CsgnList
                        GIStkSet.Fields("ToArea").Value = CsgnGI
                    End If
                    GIStkSet.Fields("EnteredFrom").Value = "GIM"
                    GIStkSet.Fields("BatchNo").Value = recBatchNo
                    SerNo = Trim(VELVATIX.getO(stkO, i, "SerialNo"))
                    ' SerialNo keeps the first serial followed by "+" when more follow, so
                    ' "A1,A2,A3" gives "A1+". SerialNumbers keeps the whole list cut to the column
                    ' size.
                    If SerNo > "" Then
                        LastSerLen = InStr(SerNo, ",")
                        If LastSerLen > 0 Then
                            GIStkSet.Fields("SerialNo").Value = Left(Mid(SerNo, 1, LastSerLen - 1) & "+", GIStkSet.Fields("SerialNo").Size)
                        Else
                            GIStkSet.Fields("SerialNo").Value = Left(SerNo, GIStkSet.Fields("SerialNo").Size)
                        End If
                        GIStkSet.Fields("SerialNumbers").Value = Left(SerNo, GIStkSet.Fields("SerialNumbers").Size)
                        ' Each comma-separated serial gets its own SerialNumbers row. For "A1,A2"
                        ' the comma writes "A1", and the last character "2" is appended to "A" and
                        ' written as "A2". Fragments are not trimmed.
                        If Businfoset.Fields("GITrackSerialNumbers").Value = True Then
                            SerialNumbersetA = Pbsdb.OpenTable("SerialNumbers")
                            Strl = ""
                            LastSerLen = 0
                            For SerLoc = 1 To Len(SerNo)
                                NextSer = Mid(SerNo, SerLoc, 1)
                                'if end of serial number or end of SerialNo string then write serial number record
                                If NextSer = "," Or SerLoc = Len(SerNo) Then
                                    If SerLoc = Len(SerNo) Then
                                        Strl = Strl & NextSer
                                    End If
                                    LastSerLen = LastSerLen + 1
                                    VELVATIX.AddNewRec(SerialNumbersetA)
                                    SerialNumbersetA.Fields("SerialNumber").Value = Strl
                                    SerialNumbersetA.Fields("Part").Value = Trim(VELVATIX.getO(stkO, i, "Part"))
                                    SerialNumbersetA.Fields("SuppCode").Value = VELVATIX.getO(velvatixO, 1, "SuppCode")
                                    SerialNumbersetA.Fields("PurchaseDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
                                    SerialNumbersetA.Fields("PurchaseInvoice").Value = VELVATIX.getO(velvatixO, 1, "InvNo")
                                    SerialNumbersetA.Fields("Reference").Value = VELVATIX.getO(velvatixO, 1, "OrderNo")
                                    VELVATIX.UpdateRec(SerialNumbersetA)
                                    Strl = ""
                                Else
                                    Strl = Strl & NextSer
                                End If
                            Next 'end of serial number
                        End If
                    End If
                    ' The stock line is saved after any serial rows.
                    If VELVATIX.UpdateRec(GIStkSet) = False Then Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                End If
            Next
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function SOReduce(ByVal PartNumber As String, ByVal Qty As Single, ByVal Price As Double, ByVal applied As Single, ByVal Orderno As String, ByVal UID As Long, ByVal Lne As Integer) As Boolean

        Dim CostCentre As String, SQty As Single
        Try
            CostCentre = CsgnList
            'note this will only run rarely and therefore can be read direct from the server 
            StkOrderSet.Seek("=", UID)
            If Not StkOrderSet.NoMatch Then
                ' With header Backorders 0 the order line is closed: the reduction is the whole
                ' outstanding Ord, whatever quantity arrived.
                If Val(VELVATIX.getO(velvatixO, 1, "Backorders")) = 0 Then
                    SQty = Val(StkOrderSet.Fields("Ord").Value & "")
                    If VELVATIX.EditRec(StkOrderSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
                    StkOrderSet.Fields("Ord").Value = 0
                    StkOrderSet.Fields("Supp").Value = 0
                    StkOrderSet.Fields("Nett").Value = 0
                    If VELVATIX.UpdateRec(StkOrderSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
                Else
                    If VELVATIX.EditRec(StkOrderSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)

                    ' Otherwise the reduction is the received quantity capped at what is
                    ' outstanding, and never below 0. Ord 10 with Qty 4 reduces by 4, leaving 6
                    ' and Nett 6 × Price; Ord 3 with Qty 5 reduces by 3, leaving 0.
                    If Val(StkOrderSet.Fields("Ord").Value & "") >= Qty Then
                        SQty = Qty
                    Else
                        SQty = Val(StkOrderSet.Fields("Ord").Value & "")
                        If SQty < 0 Then SQty = 0
                    End If
                    StkOrderSet.Fields("Ord").Value = Val(StkOrderSet.Fields("Ord").Value & "") - SQty
                    StkOrderSet.Fields("Nett").Value = Val(StkOrderSet.Fields("Ord").Value & "") * Val(StkOrderSet.Fields("Price").Value & "")
                    StkOrderSet.Fields("Supp").Value = 0
                    If VELVATIX.UpdateRec(StkOrderSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
                End If
            End If
            ' Prodset must already be on PartNumber's record from the caller's seek. SuppOrdVal is
            ' revalued at LastCost, which StkUpdate may have just replaced.
            If SQty > 0 Then
                If VELVATIX.EditRec(Prodset) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
                Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - SQty
                Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                If VELVATIX.UpdateRec(Prodset) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
            End If
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function DeleteBackOrders() As Boolean
        Try
            Dim SQty As Single, CostCentre As String, StockOrderSet As DAO.Recordset
            Dim sSql As String
            Dim FoundTrans As Boolean = False
            'note this will only run rarely and therefore can be read direct from the server 
            If BackOrders = 1 Then Return True

            CostCentre = CsgnList
            If Val(VELVATIX.getO(velvatixO, 1, "OrderNo")) > 0 Then
                ' A parameterized query on PBO StkTrans for ID "SO"+OrderNo with an outstanding
                ' Ord.
                sSql = "PARAMETERS pID Text ( 255 ); SELECT * FROM stktrans WHERE ID = [pID] and Ord > 0 "
                Dim OrderQuery As DAO.QueryDef = Pbodb.CreateQueryDef("", sSql)
                OrderQuery.Parameters("pID").Value = "SO" & Trim(VELVATIX.getO(velvatixO, 1, "OrderNo"))
                StockOrderSet = OrderQuery.OpenRecordset()
                If StockOrderSet.RecordCount > 0 Then FoundTrans = True
            Else
                Return True
            End If
            If FoundTrans = True Then
                StockOrderSet.MoveFirst()
                Dim bOrd As Single
                Do While StockOrderSet.EOF = False
                    ' Each line's old Ord is captured before zeroing and subtracted from the
                    ' product's and the receiving area's SuppOrdQty; values are recomputed at each
                    ' row's LastCost.
                    bOrd = Val(StockOrderSet.Fields("Ord").Value & "")
                    If VELVATIX.EditRec(StockOrderSet) = False Then Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                    StockOrderSet.Fields("Ord").Value = 0
                    StockOrderSet.Fields("Nett").Value = 0
                    StockOrderSet.Fields("Supp").Value = 0
                    If VELVATIX.UpdateRec(StockOrderSet) = False Then Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                    Prodset.Seek("=", StockOrderSet.Fields("Part").Value & "")
                    If Not Prodset.NoMatch Then
                        If VELVATIX.EditRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                        Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - bOrd
                        Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                        If VELVATIX.UpdateRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                    End If
                    If CsgnYN = True Then

                        CsgnSet.Seek("=", StockOrderSet.Fields("Part").Value & "", CostCentre)
                        If Not CsgnSet.NoMatch Then
                            If VELVATIX.EditRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - bOrd
                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(CsgnSet.Fields("LastCost").Value & "")
                            If VELVATIX.UpdateRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                        End If
                    End If
                    StockOrderSet.MoveNext()
                Loop
            End If
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Public Function addCsgn(ByVal CGPart As String) As Single
        Dim TransSet As DAO.Recordset
        ' In Jet Like patterns "*" is the wildcard and "%" is literal, so areas whose names
        ' contain "%" are left out of the sum.
        Dim PartQuery As DAO.QueryDef = Pbsdb.CreateQueryDef("", "PARAMETERS pPart Text ( 255 ); Select * from ProdCsgn where Part=[pPart] and Area Not Like '*%*' ")
        PartQuery.Parameters("pPart").Value = CGPart
        TransSet = PartQuery.OpenRecordset()
        Dim StockQty As Single, LastCost As Single
        LastCost = 0
        StockQty = 0
        ' With no rows the result is 0, which StkUpdate stores as the product's InStkQty.
        If TransSet.RecordCount > 0 Then
            TransSet.MoveFirst()
            Do While TransSet.EOF = False
                StockQty = StockQty + Val(TransSet.Fields("InStkQty").Value & "")
                TransSet.MoveNext()
            Loop
        End If
        Return StockQty
    End Function
    ''' <summary>
    ''' Adds qty to the ProdLcn row for part, area and location, creating the row if needed. Area is
    ''' "" for non-consignment stock, and a blank location does nothing. LastUpdated takes the
    ''' machine clock, not VelvatixDate.
    ''' </summary>
    Public Function updateLcn(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        Try
            If Trim(lcn) = "" Then Return True
            Dim TblSet As DAO.Recordset
            ' ProdLcn is opened afresh on every call.
            TblSet = Pbsdb.OpenRecordset("ProdLcn")
            TblSet.Index = "Part"

            ' Seek passes part, area and location, so the "Part" index on ProdLcn has those three
            ' columns in that order.
            TblSet.Seek("=", Part, Area, lcn)
            If Not TblSet.NoMatch Then
                If VELVATIX.EditRec(TblSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
            Else
                If VELVATIX.AddNewRec(TblSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
                TblSet.Fields("Part").Value = Part
                TblSet.Fields("CsgnArea").Value = Area
                TblSet.Fields("Location").Value = lcn
            End If
            TblSet.Fields("InStkQty").Value = Val(TblSet.Fields("InStkQty").Value & "") + qty
            TblSet.Fields("LastUpdated").Value = Now
            If VELVATIX.UpdateRec(TblSet) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Set by NextBatchNo during InfoUpdate; every BatchNo field and every "GI" ID written later in
    ''' the import takes this value.
    ''' </summary>
    Private recBatchNo As Double
    Public Function NextBatchNo(UpdateCounter As Integer) As Long
        ' A per-area counter is used when CsgnGI is set and BusInfo.CsgnInvoiceNumbers is on;
        ' otherwise the global Info.Recbatchno is used. With Recbatchno 41 the result is 42, and
        ' 42 is stored back. The write happens inside ProcessUpdate's transaction, so a failed
        ' import rolls it back.
        If CsgnGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            Dim CsgnAreaSet As DAO.Recordset
            CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
            CsgnAreaSet.Index = "Area"

            CsgnAreaSet.Seek("=", CsgnGI)
            If Not CsgnAreaSet.NoMatch Then
                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value) + 1
                ' Integer = True compares with -1, so only -1 saves the counter; 0 or 1 only reads
                ' the next number.
                If UpdateCounter = True Then
                    VELVATIX.EditRec(CsgnAreaSet)
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    VELVATIX.UpdateRec(CsgnAreaSet)
                End If
            Else
                ' An unknown area gives batch 0 and stores nothing.
                recBatchNo = 0
            End If
            CsgnAreaSet.Close()
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value) + 1
            If UpdateCounter = True Then
                If VELVATIX.EditRec(Infoset) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If VELVATIX.UpdateRec(Infoset) = False Then Throw New Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
            End If
        End If
        Return recBatchNo
    End Function
    ''' <summary>
    ''' Clears the UID on every import line, then hands each open order line, oldest DueDate first,
    ''' to the first unmatched import line with the same StoredPart and OrderNo. Each order line
    ''' goes to at most one import line. Two import lines for the same part and order get the two
    ''' oldest order lines. stkO, velvatixO and the recordsets must already be loaded.
    ''' </summary>
    Public Function MatchOrders(ID As String) As Boolean
        Try
            ' Every UID is reset to "0" first so that matches from an earlier call do not survive.
            For linenumber As Integer = 1 To stkO.Length - 1
                VELVATIX.putO(stkO, linenumber, "UID", "0")
            Next
            Dim SQL As String
            Dim TmpSet As DAO.Recordset
            ' With MultiSupplierGI, open orders from every supplier are considered; otherwise only
            ' those whose Reference equals the header SuppCode. Both lists are sorted by DueDate,
            ' oldest first.
            If Businfoset.Fields("MultiSupplierGI").Value = True Then
                SQL = "SELECT * From Stktrans where Trntype ='SO' and Ord>0  Order By DueDate"
                TmpSet = Pbodb.OpenRecordset(SQL)
            Else
                SQL = "PARAMETERS pSupp Text ( 255 ); SELECT * From Stktrans where Trntype ='SO' and Ord>0 and Reference = [pSupp]  Order By DueDate"
                Dim SuppQuery As DAO.QueryDef = Pbodb.CreateQueryDef("", SQL)
                SuppQuery.Parameters("pSupp").Value = Trim(VELVATIX.getO(velvatixO, 1, "SuppCode"))
                TmpSet = SuppQuery.OpenRecordset()
            End If
            If TmpSet.RecordCount > 0 Then
                TmpSet.MoveFirst()
                Do While TmpSet.EOF = False
                    For linenumber As Integer = 1 To stkO.Length - 1
                        ' The line's StoredPart, not Part, is compared with the order line's Part,
                        ' together with OrderNo, both trimmed.
                        If Trim(VELVATIX.getO(stkO, linenumber, "StoredPart")) = Trim(TmpSet.Fields("Part").Value & "") And _
                        Trim(VELVATIX.getO(stkO, linenumber, "OrderNo")) = Trim(TmpSet.Fields("OrderNo").Value & "") And _
                         Val(VELVATIX.getO(stkO, linenumber, "UID")) = 0 Then
                            ' Val then Trim turns the UID into plain digits, so "00123" is stored
                            ' as "123".
                            VELVATIX.putO(stkO, linenumber, "UID", Trim(Val(TmpSet.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next
                    TmpSet.MoveNext()
                Loop
            End If
            TmpSet.Close()
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Public Function Round5090(ByVal temp As Double)
        'this function will set the cents of any amount to 50 or 90
        'only the cents will be changed; the amount of dollars will remain unchanged
        '  eg  7.37 will round to 7.50
        '      6.63 will round to 6.90
        Dim dollar As Integer, cent As Integer
        ' Int floors and the cent value is rounded to Integer: 7.37 gives 37, then 50, so 7.50;
        ' 10.00 gives 10.50. For negatives, -1.2 gives dollar -2 and cent 80, so -1.10. No return
        ' type is declared, so the result is returned as Object.
        dollar = Int(temp)
        cent = (temp - Int(temp)) * 100
        If cent <= 50 Then cent = 50 Else cent = 90
        Return dollar + (cent / 100)
    End Function
End Class

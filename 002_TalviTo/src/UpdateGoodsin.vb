' Applies a goods-in transaction, passed as an encoded string in dxTransaction, to either a pair
' of Access databases through DAO or a SQL Server connection through the VELVATIX helpers.
' ProcessTransaction decodes the escape sequences, splits the string into a header table
' (velvatixO) and a stock-line table (stkO), then picks the DAO or SQL path from dbLocation. Each
' path loads header flags into shared class fields and then runs the info, stock, transaction,
' supplier or consignment-transfer, and back-order steps in that order inside one transaction.
' Progress goes out through the Status property, and failures are caught and reported as a Status
' text starting with "!" rather than thrown.
Imports System.IO

Partial Public Class UpdateGoodsin

    ''' <summary>
    ''' Raised only from the Status setter, and only when the new text differs from the current one.
    ''' </summary>
    Public Event StatusChanged As StatusChangedEventHandler

#Region "Private variables"

    'Database location
    Private _dbLocation As String
    ''' <summary>
    ''' The encoded transaction text; it must be set before ProcessTransaction is called.
    ''' </summary>
    Private _dxTransaction As String
    Private _Status As String
    ''' <summary>
    ''' On the DAO path, zero means the raw transaction is stored through VELVATIX.StorePostingData;
    ''' any other value is written to BusInfo.LastPostingUID instead.
    ''' </summary>
    Private _PostingUID As Double

    'Private Variables during class exetution

    Private velvatixO() As String
    ''' <summary>
    ''' Row arrays for the header table (velvatixO) and the stock-line table (stkO), filled by
    ''' ProcessTransaction before either update path reads them.
    ''' </summary>
    Private stkO() As String
    Private VELVATIXDateDT, DueDateDT, EntryDateDT, PayDateDT As Date
    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private SupplierDS As New DataSet
    ''' <summary>
    ''' Shared scratch strings: q builds the supplier query and s collects the SQL script text;
    ''' ProcessTransaction declares its own local s, which hides this field there.
    ''' </summary>
    Private s, c, q As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    ''' <summary>
    ''' Passed as ";pwd=" in the DAO connect string for both .Mdb files and to StorePostingData.
    ''' </summary>
    Private dbPwd As String = "<db-password>"
    Private dbOpen As Boolean = False

    'recordsets

    Private DBEngine As DAO.DBEngine = New DAO.DBEngineClass, Pbsdb, Pbodb As DAO.Database

    ''' <summary>
    ''' Opened together by OpenRecordsets and closed by CloseRecordsets; the DAO update helpers
    ''' share them for the length of one UpdateGoodsInDAO call.
    ''' </summary>
    Private Infoset, Pbsinfoset, Businfoset, Prodset, PGrphSet As DAO.Recordset
    Private CsgnGrphSet, GIStkSet, VelvatixSet, PboSet, Suppset As DAO.Recordset
    Private SGrphset, Altset, CsgnSet, InvPmtSet, SOInvSet, StkOrderSet As DAO.Recordset
    Private GLInfoset, GLSet, GLTrnset, GLGrphset, GLTypeSet As DAO.Recordset


#End Region


#Region "Public Properties"
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal Value As String)
            _dbLocation = Value
        End Set
    End Property

    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal Value As String)
            _dxTransaction = Value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal Value As String)
            ' The comparison runs before the assignment, so setting the same text twice raises the
            ' event once; a first assignment of "" raises nothing, because VB compares a Nothing
            ' string as equal to "".
            If Value <> _Status Then
                RaiseEvent StatusChanged(Value)
            End If
            _Status = Value
        End Set
    End Property

    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal Value As Double)
            _PostingUID = Value
        End Set
    End Property

#End Region

    Public Sub ProcessTransaction()
        Dim tablesO() As String, s As String

        Try
            s = _dxTransaction
            ' Any non-empty string sorts after "", so this is a non-empty test; a Nothing value
            ' also compares as "" and falls to the Empty branch.
            If s > "" Then
                ' Order matters: "~~" is replaced before "~|", so "~~|" becomes a table separator
                ' followed by a literal "|", not "~" plus a row separator.
                s = s.Replace("^", "&")
                s = s.Replace("~~", VELVATIX.splitTables)
                s = s.Replace("~_", VELVATIX.splitColumns)
                s = s.Replace("~|", VELVATIX.splitRows)

                ' CChar keeps only the first character of each separator. Table 0 holds the header
                ' rows and table 1 the stock lines; if there is no second table, the index error
                ' is caught below and reported through Status.
                tablesO = s.Split(CChar(VELVATIX.splitTables))
                velvatixO = tablesO(0).Split(CChar(VELVATIX.splitRows))
                stkO = tablesO(1).Split(CChar(VELVATIX.splitRows))

                ' Any value other than "sqlserver", in any case, is taken as the folder
                ' holding VELVATIX.Mdb and PBO.Mdb.
                If LCase(dbLocation) = "sqlserver" Then
                    UpdateGoodsInSQL()
                Else
                    UpdateGoodsInDAO()
                End If

            Else
                ' Reported through Status only; no database is opened in this case.
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub

    'Recordsets are created and persist throughout this class

    Dim CsgnWH As String
    ''' <summary>
    ''' Per-run values copied from the header rows or settings tables by whichever update path runs;
    ''' they keep their values between calls until overwritten.
    ''' </summary>
    Dim VelvatixDate, CsgnGI, CsgnIE As String
    Dim Mth, Yr As Integer
    ''' <summary>
    ''' A non-empty CsgnFrom sends the run down the consignment-transfer branch instead of the
    ''' stock, transaction and supplier steps.
    ''' </summary>
    Dim CsgnFrom, CsgnIEFrom, CsgnList As String
    Dim Recall As String
    Dim VELVATIXUser As String
    Dim DueDate, AuthCode, SupplierCode As String
    Dim DelDocket, KitMfg, GITfr, BackOrders As Integer
    ''' <summary>
    ''' -1 while a transaction is open, 0 otherwise; the DAO error handler reads it to decide
    ''' whether to roll back.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Dim CsgnYN, DontUpdateSupplier, UpdateCurrentCost, rc As Boolean
    Dim GSTIncPrice As Boolean
    Dim RoundTo, PrimaryGSTRate As Single

    Dim recBatchNo As Double

    ''' <summary>
    ''' Uses the local Access databases; the whole update commits or rolls back as one DAO workspace
    ''' transaction.
    ''' </summary>
    Private Sub UpdateGoodsInDAO()
        Try
            'Set adjustments to default  & Update from DX transaction
            DBBeginTrans = 0
            ' This must come before the Info fields are read; if it fails, CloseRecordsets still
            ' works because every Close uses ?. and skips recordsets that were never opened.
            OpenRecordsets()
            CsgnGI = VELVATIX.getO(velvatixO, 1, "CsgnGI")
            CsgnList = VELVATIX.getO(velvatixO, 1, "CsgnList")
            CsgnFrom = VELVATIX.getO(velvatixO, 1, "CsgnFrom")
            DelDocket = Val(VELVATIX.getO(velvatixO, 1, "DelDocket"))
            Recall = VELVATIX.getO(velvatixO, 1, "Recall")
            KitMfg = Val(VELVATIX.getO(velvatixO, 1, "KitMfg"))
            GITfr = Val(VELVATIX.getO(velvatixO, 1, "GITfr"))
            BackOrders = Val(VELVATIX.getO(velvatixO, 1, "BackOrders"))
            ' The flag is true only for "1" or "true" in any case; for example "True" gives True,
            ' while "yes" or an empty value gives False.
            If VELVATIX.getO(velvatixO, 1, "DontUpdateSupplier") = "1" Or LCase(VELVATIX.getO(velvatixO, 1, "DontUpdateSupplier")) = "true" Then
                DontUpdateSupplier = True
            Else : DontUpdateSupplier = False
            End If
            If VELVATIX.getO(velvatixO, 1, "UpdateCurrentCost") = "1" Or LCase(VELVATIX.getO(velvatixO, 1, "UpdateCurrentCost")) = "true" Then
                UpdateCurrentCost = True
            Else : UpdateCurrentCost = False
            End If
            'Get Info fields
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            VelvatixDate = Trim(Infoset.Fields("VelvatixDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            SupplierCode = Trim(VELVATIX.getO(velvatixO, 1, "SuppCode"))
            'Start Transaction                           
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Info..."
            If InfoUpdateDAO() = False Then Throw New System.Exception("Error-InfoUpdate " & VELVATIX.errorMessage)
            If CsgnFrom = "" Then
                Status = "Updating Products..."
                If StkUpdateDAO() = False Then Throw New System.Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                Status = "Updating Transaction..."
                If PbsupdateDAO() = False Then Throw New System.Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
                ' The supplier totals are left alone for kit manufacture and for header rows whose
                ' InvNo is exactly "DEL DKT".
                If KitMfg = 0 And VELVATIX.getO(velvatixO, 1, "InvNo") <> "DEL DKT" Then
                    Status = "Updating Supplier..."
                    If SuppUpdateDAO() = False Then Throw New System.Exception("Error-SuppUpdate " & VELVATIX.errorMessage)
                End If
            Else
                Status = "Updating Csgn Transfer..."
                If CsgnTfrUpdateDAO() = False Then Throw New System.Exception("Error-CsgnTfrUpdate " & VELVATIX.errorMessage)
            End If
            Status = "Updating BackOrders..."

            ' Runs on both the stock and consignment-transfer branches, still inside the same
            ' transaction.
            If DeleteBackOrdersDAO() = False Then Throw New System.Exception("Error-DeleteBackOrders() " & VELVATIX.errorMessage)

            Status = "Finalising Update ..."
            If PostingUID = 0 Then
                If VELVATIX.StorePostingData(_dbLocation, dbPwd, _dxTransaction, "GI") = False Then Throw New System.Exception("Error-Storing PostingData to VELVATIXPost " & VELVATIX.errorMessage)
            Else
                ' Moves back to the single settings row before editing it, since earlier steps may
                ' have moved the cursor.
                Businfoset.MoveFirst()
                VELVATIX.EditRec(Businfoset)
                Businfoset.Fields("LastPostingUID").Value = PostingUID
                VELVATIX.UpdateRec(Businfoset)
            End If
            ' DBBeginTrans is reset straight after the commit, so a later failure in
            ' CloseRecordsets cannot trigger a rollback of committed work.
            DBEngine.CommitTrans(0)
            DBBeginTrans = 0
            If CloseRecordsets() = False Then Throw New System.Exception("Error-Closing Recordsets " & VELVATIX.errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same steps against SQL Server, using datasets for settings and a script file for
    ''' the writes.
    ''' </summary>
    Private Sub UpdateGoodsInSQL()

        Try
            'Set adjustments to default  & Update from DX transaction
            DBBeginTrans = 0
            If VELVATIX.OpenConnection() = False Then Throw New System.Exception("Error-Closing Connection " & VELVATIX.errorMessage)
            ' Each settings table is read from its first row only, so each is expected to hold a
            ' single row.
            InfoDS = VELVATIX.getD("Select VelvatixDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PriceLvl2,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn,BaseCost,GLYN from Info")

            PbsinfoDS = VELVATIX.getD("Select GSTIncPrice,SupressKitTrn,MarkupHigherOnly,ROUnitQty,GIJCActiveTracking,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl,CodefieldasPart from VelvatixInfo")

            BusinfoDS = VELVATIX.getD("Select TrackSerialNumbers,AveVehicleCosts,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers,CurrCostOnlyPrefSupp from BusInfo")

            SupplierCode = Trim(VELVATIX.getO(velvatixO, 1, "SuppCode"))

            q = "Select SuppCode,BillTo,PurValMtd, PurValYtd, LastModified,BatchNo"
            q &= ",Phone,Fax,Account,[Current],ThirtyDays,SixtyDays,NinetyDays"
            q &= ",Future,GLCurrent,GL30Days,GL60Days,GL90Days,GLInvFuture,Total,NOGL,KitMfg"
            ' Single quotes in the supplier code are doubled so the value stays inside the SQL
            ' string literal; for example O'Neil becomes 'O''Neil'.
            q &= " from Supplier where SuppCode ='" & Replace(SupplierCode, "'", "''") & "'"
            SupplierDS = VELVATIX.getD(q)
            ' A missing supplier stops the run before any transaction text is written.
            If SupplierDS.Tables(0).Rows.Count = 0 Then Throw New System.Exception("Supplier " & SupplierCode & " not found...")

            VelvatixDate = Trim(InfoDS.Tables(0).Rows(0).Item("VelvatixDate"))
            CsgnYN = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnYN"))
            CsgnWH = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnWH"))
            RoundTo = Val(InfoDS.Tables(0).Rows(0).Item("RoundTo"))
            PrimaryGSTRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG"))
            GSTIncPrice = Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice"))
            ' The DueDate text is converted to Date implicitly; a value that cannot be parsed
            ' throws and ends up in the Status message.
            DueDateDT = VELVATIX.getO(velvatixO, 1, "DueDate")
            VELVATIXDateDT = InfoDS.Tables(0).Rows(0).Item("VelvatixDate")
            CsgnGI = VELVATIX.getO(velvatixO, 1, "CsgnGI")
            CsgnList = VELVATIX.getO(velvatixO, 1, "CsgnList")
            CsgnFrom = VELVATIX.getO(velvatixO, 1, "CsgnFrom")
            DelDocket = Val(VELVATIX.getO(velvatixO, 1, "DelDocket"))
            Recall = VELVATIX.getO(velvatixO, 1, "Recall")
            KitMfg = Val(VELVATIX.getO(velvatixO, 1, "KitMfg"))
            GITfr = Val(VELVATIX.getO(velvatixO, 1, "GITfr"))
            BackOrders = Val(VELVATIX.getO(velvatixO, 1, "BackOrders"))

            If VELVATIX.getO(velvatixO, 1, "DontUpdateSupplier") = "1" Or LCase(VELVATIX.getO(velvatixO, 1, "DontUpdateSupplier")) = "true" Then
                DontUpdateSupplier = True
            Else : DontUpdateSupplier = False
            End If
            If VELVATIX.getO(velvatixO, 1, "UpdateCurrentCost") = "1" Or LCase(VELVATIX.getO(velvatixO, 1, "UpdateCurrentCost")) = "true" Then
                UpdateCurrentCost = True
            Else : UpdateCurrentCost = False
            End If
            ' Checked before the transaction starts. For a recall of type "E", the order number is
            ' trimmed and prefixed with "SO" (for example " 123 " gives "SO123"), and a failed
            ' match aborts the run.
            If Recall = "E" Then If Not (MatchOrdersSQL("SO" & Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")))) Then Throw New System.Exception("Error Matching Orders." & VELVATIX.errorMessage)

            ' The writer is held on VELVATIX.w, where the later helpers can reach it; the file is
            ' read back and sent as one batch after COMMIT TRAN T1 is added.
            VELVATIX.w = File.CreateText("C:\GoodsIn_Update.SQL")
            'Start Transaction                           
            VELVATIX.putD("BEGIN TRAN T1")
            DBBeginTrans = -1
            Status = "Updating Info..."
            If InfoUpdateSQL() = False Then Throw New System.Exception("Error-InfoUpdate " & VELVATIX.errorMessage)
            If CsgnFrom = "" Then
                Status = "Updating Products..."
                If StkUpdateSQL() = False Then Throw New System.Exception("Error-StkUpdate " & VELVATIX.errorMessage)
                Status = "Updating Transaction..."
                If PbsupdateSQL() = False Then Throw New System.Exception("Error-VelvatixUpdate " & VELVATIX.errorMessage)
                If KitMfg = 0 And VELVATIX.getO(velvatixO, 1, "InvNo") <> "DEL DKT" Then
                    Status = "Updating Supplier..."
                    If SuppUpdateSQL() = False Then Throw New System.Exception("Error-SuppUpdate " & VELVATIX.errorMessage)
                End If
            Else
                Status = "Updating Csgn Transfer..."
                If CsgnTfrUpdateSQL() = False Then Throw New System.Exception("Error-CsgnTfrUpdate " & VELVATIX.errorMessage)
            End If
            Status = "Updating BackOrders..."
            If DeleteBackOrdersSQL() = False Then Throw New System.Exception("Error-DeleteBackOrders() " & VELVATIX.errorMessage)

            Status = "Finalising Update ..."
            VELVATIX.putD("COMMIT TRAN T1")
            VELVATIX.w.Close()
            Dim sr As StreamReader = File.OpenText("C:\GoodsIn_Update.SQL")
            Dim asCount As Integer = 0
            s = ""
            ' ReadLine drops the line breaks, so the lines are joined end to end into s with
            ' nothing between them.
            Do While sr.Peek() >= 0
                s &= sr.ReadLine()
                asCount += 1
            Loop
            sr.Close()
            ' A zero result from UpdateD is treated as failure, and the connection is then closed
            ' by the handler below.
            Dim i As Integer = VELVATIX.UpdateD(s)
            If i = 0 Then Throw New System.Exception("Error Updating SQL " & VELVATIX.errorMessage)
            If VELVATIX.CloseConnection() = False Then Throw New System.Exception("Error-Closing Connection " & VELVATIX.errorMessage)
            Status = "Completed..."

        Catch ex As Exception
            ' Closes the script writer if one was created and then the connection;
            ' CloseConnection's result is not checked here.
            If VELVATIX.w IsNot Nothing Then VELVATIX.w.Close()
            VELVATIX.CloseConnection()
            Status = "!" & ex.Message
        End Try

    End Sub

    Private Sub OpenRecordsets()

        ' Both database files must sit directly in the folder named by dbLocation.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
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
        PboSet = Pbodb.OpenRecordset("Pbstrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        ' An index must be set on a table-type DAO recordset before Seek can be used on it, so
        ' each lookup table gets the index its key uses.
        StkOrderSet.Index = "UID"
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
        ' Info, VELVATIXInfo and BusInfo are read from their first row, so they are treated as
        ' single-row settings tables.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

        'GLSet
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
    ''' Returns False and sets VELVATIX.errorMessage instead of throwing, so it can be called from an
    ''' error handler.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        ' Closes the recordsets before their databases; if any Close throws, the ones after it
        ' stay open and the message is stored in VELVATIX.errorMessage.
        Try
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

    ''' <summary>
    ''' Sets recBatchNo from NextBatchNoDAO unless DelDocket is 2.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        'Updates recBatchNo
        Try
            ' When DelDocket is 2, no batch number is drawn, and recBatchNo keeps whatever value
            ' an earlier call on this instance left in it.
            If DelDocket = 2 Then Return True
            recBatchNo = NextBatchNoDAO(-1)
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' SQL counterpart of InfoUpdateDAO: it follows the same DelDocket = 2 skip and sets recBatchNo
    ''' from NextBatchNoSQL.
    ''' </summary>
    Private Function InfoUpdateSQL() As Boolean
        Try
            If DelDocket = 2 Then Return True
            recBatchNo = NextBatchNoSQL(-1)
            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try

    End Function

End Class

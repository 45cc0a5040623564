' Posts one customer order, passed in as an escaped delimited string, either to two Access
' databases through DAO or to SQL Server through a generated script. ProcessTransaction unescapes
' and splits the string into header rows (velvatixO) and stock rows (stkO), then picks a path from
' dbLocation. Both paths run the same steps in the same order: read settings and header values,
' match orders on a recall "E", then the info, stock and transaction updates. Progress and errors
' are reported only through Status, which raises StatusChanged. A failure message starts with "!"
' and is not rethrown.
Imports System.IO

Partial Public Class UpdateCustomerOrder

    ''' <summary>
    ''' Rows of the first and second tables of the transaction string. ProcessTransaction fills them
    ''' before either update path reads them.
    ''' </summary>
    Private velvatixO() As String
    Private stkO() As String
    Private VELVATIXDateDT As DateTime
    Private DueDateDT As DateTime
    Private EntryDateDT As DateTime
    Private PayDateDT As DateTime
    ''' <summary>
    ''' These DataSets are filled only by the SQL path. The DAO path reads the matching recordsets
    ''' instead.
    ''' </summary>
    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private CustomerDS As New DataSet
    ''' <summary>
    ''' In the SQL path this holds the whole script text, built by reading the file back line by
    ''' line.
    ''' </summary>
    Private s As String
    Private c As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    ''' <summary>
    ''' Appended as ";pwd=" when opening both Access files, and passed to StorePostingData.
    ''' </summary>
    Private dbPwd As String = "<database-password>"
    Private dbOpen As Boolean = False
    ''' <summary>
    ''' Both databases are opened from this engine, so the transaction begun on it covers work in
    ''' Pbsdb and Pbodb together.
    ''' </summary>
    Private DBEngine As DAO.DBEngine = New DAO.DBEngine
    Private Pbsdb As DAO.Database
    Private Pbodb As DAO.Database
    Private Infoset As DAO.Recordset
    Private Pbsinfoset As DAO.Recordset
    Private Businfoset As DAO.Recordset
    Private Prodset As DAO.Recordset
    Private VelvatixSet As DAO.Recordset
    Private PboSet As DAO.Recordset
    Private Custset As DAO.Recordset
    Private Altset As DAO.Recordset
    Private CsgnSet As DAO.Recordset
    Private COInvSet As DAO.Recordset
    Private StkOrderSet As DAO.Recordset
    ''' <summary>
    ''' Set to -1 only while a transaction is open. The catch blocks test it to decide whether there
    ''' is anything to roll back.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private VelvatixDate As String
    Private CsgnWH As String
    Private CsgnIE As String
    Private CsgnFrom As String
    Private CsgnList As String
    Private Recall As String
    Private VELVATIXUser As String
    Private DueDate As String
    Private AuthCode As String
    Private CustomerCode As String
    Private OrderNo As String
    Private RefNote As String
    Private OrderStatus As String
    Private SalesMan As String
    Private Account As Integer
    Private BackOrders As Integer
    Private Scan As Integer
    Private StockOrder As Integer
    Private CsgnYN As Boolean
    Private rc As Boolean
    Private GSTIncPrice As Boolean
    Private recBatchNo As Double
    Private PackSlipNo As Double
    Private SubTotal As Double
    Private Freight As Double
    Private SalesTax As Double
    Private PartSalesTax As Double
    Private LabourSalesTax As Double
    Private Total As Double
    Private COGS As Double
    Private NSCOGS As Double
    Private Labour As Double
    Private FreightSalesTax As Double
    Private InvPaid As Double
    Private Invcost As Double
    Private InvProfit As Double
    Private Invlabour As Double
    Private InvParts As Double
    Private CashDiscRate As Double
    Private CashDiscAmount As Double
    Private Commrate As Double
    Private CommAmount As Double
    Private Tendered As Double
    Private Change As Double
    Private PrimaryGSTRate As Single
    Private PayDays As Integer
    Private QOType As String
    Private PayDate As String
    Private RetailTax As Single
    Private CurrArea As String
    Private KitUpdating As Integer
    Private PromoLine As Integer
    Private Items As Integer
    Private Paymethod As Integer
    Private AllowCashDisc As Integer
    Private BackOrderYN As Integer
    Private DontJump As Integer
    Private Jobactivated As Integer
    Private RetrievedFromQuote As Integer
    Private GSTInvPrice As Boolean
    Private ApplyInvoiceNo As String
    Private InvType As String
    Private LastRODate As String
    Private LastROInvoice As String
    Private CsgnQty As Single
    Private EntryDate As String
    Private COReference As String
    Private SalesTaxInc As Single
    Private RoundTo As Single
    Private Note As String

#Region " Public Properties "
    Public Event StatusChanged As StatusChangedEventHandler

    Private _dbLocation As String
    Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal Value As String)
            _dbLocation = Value
        End Set
    End Property

    Private _dxTransaction As String
    Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal Value As String)
            _dxTransaction = Value
        End Set
    End Property

    Private _Status As String
    Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal Value As String)
            ' The event is raised only on a real change and before the new value is stored.
            ' Because VB compares Nothing as equal to "", setting "" as the first value raises
            ' nothing.
            If Value <> _Status Then
                RaiseEvent StatusChanged(Value)
            End If
            _Status = Value
        End Set
    End Property

    ''' <summary>
    ''' Zero makes the DAO path store new posting data. Any other value is written to
    ''' BusInfo.LastPostingUID instead.
    ''' </summary>
    Private _PostingUID As Double
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal Value As Double)
            _PostingUID = Value
        End Set
    End Property
#End Region

#Region " Public Procedures "
    ''' <summary>
    ''' Entry point. Both dxTransaction and dbLocation must be set before the call. Any exception is
    ''' turned into a "!"-prefixed Status and is not rethrown.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim dxFields() As String

        Try
            Dim dxTransaction As String = _dxTransaction
            ' Both Nothing and "" fail this test, so nothing is split and no database is touched.
            If dxTransaction > "" Then

                ' "^" is mapped back to "&" first. Then the two-character escapes become the
                ' separators before any split. For example, "H1~_H2~|V1~_V2~~S1" gives velvatixO = {"H1
                ' col H2", "V1 col V2"} and stkO = {"S1"}.
                dxTransaction = dxTransaction.Replace("^", "&")
                dxTransaction = dxTransaction.Replace("~~", VELVATIX.splitTables)    'splittables
                dxTransaction = dxTransaction.Replace("~_", VELVATIX.splitColumns)    'splitcolumns
                dxTransaction = dxTransaction.Replace("~|", VELVATIX.splitRows)    'splitrows
                ' A string with no table separator has no dxFields(1). The exception that follows
                ' is caught below and reported through Status.
                dxFields = dxTransaction.Split(VELVATIX.splitTables)
                velvatixO = dxFields(0).Split(VELVATIX.splitRows)
                stkO = dxFields(1).Split(VELVATIX.splitRows)

                ' "sqlserver" in any case selects the SQL path. Any other value is taken as the
                ' folder holding VELVATIX.Mdb and PBO.Mdb.
                If LCase(dbLocation) = "sqlserver" Then

                    UpdateCustomerOrderSQL()

                Else

                    UpdateCustomerOrderDAO()

                End If

            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Uses header row 1 of velvatixO plus the Info, VELVATIXInfo and BusInfo rows. It then runs
    ''' the updates inside one DBEngine transaction, which is committed only after every step
    ''' returns True.
    ''' </summary>
    Private Sub UpdateCustomerOrderDAO()

        Try

            ' Reset first so that a failure before BeginTrans does not trigger a rollback in the
            ' catch block.
            DBBeginTrans = 0

            OpenRecordsets()

            ' Appending "" turns a DBNull field into an empty string, so Val returns 0 instead of
            ' raising an error.
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")

            CsgnFrom = Trim(getO(velvatixO, 1, "CsgnFrom"))
            CsgnList = Trim(getO(velvatixO, 1, "CsgnList"))
            Recall = Trim(getO(velvatixO, 1, "Recall"))
            Account = Val(getO(velvatixO, 1, "Account"))
            BackOrders = Val(getO(velvatixO, 1, "BackOrders"))
            CustomerCode = Trim(getO(velvatixO, 1, "CustCode"))
            RetrievedFromQuote = Val(getO(velvatixO, 1, "RetrievedFromQuote"))
            PackSlipNo = Val(getO(velvatixO, 1, "PackSlipNo"))
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            VelvatixDate = Trim(Infoset.Fields("VelvatixDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            GSTIncPrice = Pbsinfoset.Fields("GSTIncPrice").Value

            SubTotal = Val(getO(velvatixO, 1, "SubTotal"))
            Freight = Val(getO(velvatixO, 1, "Freight"))
            SalesTax = Val(getO(velvatixO, 1, "SalesTax"))
            Total = Val(getO(velvatixO, 1, "Total"))
            FreightSalesTax = Val(getO(velvatixO, 1, "FreightSalesTax"))

            StockOrder = Val(getO(velvatixO, 1, "StockOrder"))

            QOType = Trim(getO(velvatixO, 1, "QOType"))
            Note = Trim(getO(velvatixO, 1, "Note"))
            OrderNo = Trim(getO(velvatixO, 1, "OrderNo"))
            RefNote = Trim(getO(velvatixO, 1, "RefNote"))
            OrderStatus = Trim(getO(velvatixO, 1, "OrderStatus"))
            SalesMan = Trim(getO(velvatixO, 1, "SalesMan"))
            DueDate = Trim(getO(velvatixO, 1, "DueDate"))

            ' Order matching runs before the transaction starts. A failure here throws with
            ' DBBeginTrans still 0, so no rollback is attempted.
            If Recall = "E" Then
                If MatchOrdersDAO(Trim(getO(velvatixO, 1, "ID"))) = False Then
                    Throw New Exception("Error Matching Orders." + errorMessage)
                End If
            End If

            ' Each step returns False and leaves its reason in errorMessage. The Throw then jumps
            ' to the catch block, which rolls back every change made so far.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating Info..."
            If InfoUpdateDAO() = False Then
                Throw New Exception("Error-InfoUpdate " + errorMessage)
            End If

            Status = "Updating Products..."
            If StkUpdateDAO() = False Then
                Throw New Exception("Error-StkUpdate " + errorMessage)
            End If

            Status = "Updating Transactions..."
            If PbsupdateDAO() = False Then
                Throw New Exception("Error-VELVATIXUpdate " + errorMessage)
            End If

            Status = "Finalising Update ..."
            ' Either a new posting record is stored, or the supplied UID is recorded in BusInfo.
            ' Both happen inside the same transaction as the updates.
            If _PostingUID = 0 Then
                If StorePostingData(_dbLocation, dbPwd, _dxTransaction, "CO") = False Then
                    Throw New Exception("Error-Storing PostingData to VELVATIXPost " + errorMessage)
                End If
            Else
                Businfoset.MoveFirst()
                EditRec(Businfoset)
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
                UpdateRec(Businfoset)
            End If

            DBEngine.CommitTrans(0)
            ' Cleared right after the commit so that a later failure while closing cannot issue a
            ' Rollback with no open transaction.
            DBBeginTrans = 0

            If CloseRecordsets() = False Then
                Throw New Exception("Error-Closing Recordsets " + errorMessage)
            End If

            Status = "Completed..."
        Catch ex As Exception
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            ' Closing runs on both success and failure. Its own result is ignored here, so the
            ' first error message is the one that stays in Status.
            CloseRecordsets()
            Status = "!" + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Reads the settings through queries and builds the update script in
    ''' C:\CustomerOrder_Update.SQL between "BEGIN TRAN T1" and "COMMIT TRAN T1". It then reads the
    ''' whole file back and passes it to UpdateD as one string.
    ''' </summary>
    Private Sub UpdateCustomerOrderSQL()
        Dim x As Integer

        Try
            'Open Database
            If OpenConnection() = False Then
                Throw New Exception("Error-Closing Connection " + errorMessage)
            End If

            'Get Date
            InfoDS = getD("Select VelvatixDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn from Info")
            PbsinfoDS = getD("Select GSTIncPrice,SupressKitTrn,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateF,TaxRateG,TaxRateH,KitCheckStockLvl from VelvatixInfo")
            BusinfoDS = getD("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers from BusInfo")
            CustomerCode = Trim(getO(velvatixO, 1, "CustCode"))
            ' Single quotes in the code are doubled, so a code such as O'Neil stays inside the SQL
            ' literal. No matching row stops the posting before anything is written.
            CustomerDS = getD("Select CustCode,GSTExempt,Phone,Fax,ID,ABN,Terms from Customer where CustCode ='" & Replace(CustomerCode, "'", "''") & "'")
            If CustomerDS.Tables(0).Rows.Count = 0 Then
                Throw New Exception("Customer " & CustomerCode & " not found...")
            End If
            VelvatixDate = Trim(CStr(InfoDS.Tables(0).Rows(0).Item("VelvatixDate")))
            CsgnYN = Trim(CStr(InfoDS.Tables(0).Rows(0).Item("CsgnYN")))
            CsgnWH = Trim(CStr(InfoDS.Tables(0).Rows(0).Item("CsgnWH")))
            RoundTo = Val(InfoDS.Tables(0).Rows(0).Item("RoundTo"))
            PrimaryGSTRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG"))
            ' Any nonzero stored value counts as tax-inclusive pricing. For example, 1 or -1 gives
            ' True and 0 gives False.
            GSTIncPrice = Not (Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice")) = 0)
            ' Assigning the string to a DateTime converts it implicitly. Text that is not a date
            ' throws, and the catch below reports it.
            DueDateDT = getO(velvatixO, 1, "DueDate")
            VELVATIXDateDT = InfoDS.Tables(0).Rows(0).Item("VelvatixDate")
            CsgnFrom = Trim(getO(velvatixO, 1, "CsgnFrom"))
            CsgnList = Trim(getO(velvatixO, 1, "CsgnList"))
            Recall = Trim(getO(velvatixO, 1, "Recall"))
            Account = Val(getO(velvatixO, 1, "Account"))
            BackOrders = Val(getO(velvatixO, 1, "BackOrders"))
            RetrievedFromQuote = Val(getO(velvatixO, 1, "RetrievedFromQuote"))
            PackSlipNo = Val(getO(velvatixO, 1, "PackSlipNo"))
            SubTotal = Val(getO(velvatixO, 1, "SubTotal"))
            Freight = Val(getO(velvatixO, 1, "Freight"))
            SalesTax = Val(getO(velvatixO, 1, "SalesTax"))
            Total = Val(getO(velvatixO, 1, "Total"))
            FreightSalesTax = Val(getO(velvatixO, 1, "FreightSalesTax"))
            StockOrder = Val(getO(velvatixO, 1, "StockOrder"))
            QOType = Trim(getO(velvatixO, 1, "QOType"))
            Note = Trim(getO(velvatixO, 1, "Note"))
            OrderNo = Trim(getO(velvatixO, 1, "OrderNo"))
            RefNote = Trim(getO(velvatixO, 1, "RefNote"))
            OrderStatus = Trim(getO(velvatixO, 1, "OrderStatus"))
            SalesMan = Trim(getO(velvatixO, 1, "SalesMan"))
            DueDate = Trim(getO(velvatixO, 1, "DueDate"))

            If Recall = "E" Then
                If MatchOrdersSQL(Trim(getO(velvatixO, 1, "ID"))) = False Then
                    Throw New Exception("Error Matching Orders." + errorMessage)
                End If
            End If

            ' File.CreateText replaces any existing file, so the script from an earlier run is
            ' discarded.
            w = File.CreateText("C:\CustomerOrder_Update.SQL")
            putD("BEGIN TRAN T1")
            DBBeginTrans = -1

            Status = "Updating Info..."
            If InfoUpdateSQL() = False Then
                Throw New Exception("Error-InfoUpdate " + errorMessage)
            End If

            Status = "Updating Products..."
            If StkUpdateSQL() = False Then
                Throw New Exception("Error-StkUpdate " + errorMessage)
            End If

            Status = "Updating Transactions..."
            If PbsupdateSQL() = False Then
                Throw New Exception("Error-VELVATIXUpdate " + errorMessage)
            End If

            Status = "Finalising Update ..."
            putD("COMMIT TRAN T1")
            w.Close()

            Dim r As System.IO.StreamReader
            r = File.OpenText("C:\CustomerOrder_Update.SQL")
            x = 0
            s = ""
            ' ReadLine drops the line breaks, so the lines are joined with nothing between them. x
            ' counts the lines read but is overwritten by UpdateD's result.
            Do While r.Peek() >= 0
                s = s & r.ReadLine()
                x += 1
            Loop
            r.Close()

            x = UpdateD(s)
            ' A result of 0 from UpdateD is taken as a failed update.
            If x = 0 Then
                Throw New Exception("Error Updating SQL " & errorMessage)
            End If
            If CloseConnection() = False Then
                Throw New Exception("Error-Closing Connection " + errorMessage)
            End If

            Status = "Completed..."
        Catch ex As Exception
            If DBBeginTrans = -1 Then
            End If
            If w IsNot Nothing Then w.Close()
            CloseConnection()
            Status = "!" + ex.Message
        End Try
    End Sub

#End Region

#Region " Private Helper Procedures "
    ''' <summary>
    ''' Opens both Access files and the recordsets the DAO path uses. It positions the three
    ''' settings tables on their first row, which the later Fields reads depend on.
    ''' </summary>
    Private Sub OpenRecordsets()
        ' Both files open with the same password. PBO.Mdb holds its own VelvatixTrans and StkTrans
        ' tables.
        Pbsdb = DBEngine.OpenDatabase(dbLocation + "\" + "VELVATIX.Mdb", False, False, ";pwd=" + dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation + "\" + "PBO.Mdb", False, False, ";pwd=" + dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        VelvatixSet = Pbsdb.OpenRecordset("Pbstrans")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        COInvSet = Pbsdb.OpenRecordset("COInv")
        PboSet = Pbodb.OpenRecordset("Pbstrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")

        ' Seek-style Index names work only on table-type recordsets. DAO gives that type by
        ' default when OpenRecordset is called on a local table.
        StkOrderSet.Index = "UID"
        PboSet.Index = "ID"
        COInvSet.Index = "COPart"
        Prodset.Index = "Part"
        CsgnSet.Index = "Part"
        Custset.Index = "CustCode"

        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub

    ''' <summary>
    ''' The ?. operator skips any set left Nothing when OpenRecordsets failed partway. Recordsets
    ''' are closed before the two databases that own them.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset?.Close()
            Pbsinfoset?.Close()
            Businfoset?.Close()
            Prodset?.Close()
            VelvatixSet?.Close()
            CsgnSet?.Close()
            Altset?.Close()
            StkOrderSet?.Close()
            PboSet?.Close()
            COInvSet?.Close()
            Pbsdb?.Close()
            Pbodb?.Close()

            CloseRecordsets = True
        Catch ex As Exception
            errorMessage = ex.Message
            CloseRecordsets = False
        End Try
    End Function

#Region " InfoUpdate "
    ''' <summary>
    ''' A recall that did not come from a quote keeps the PackSlipNo from the header. Otherwise the
    ''' next number is taken from the "O" order series, or the "Q" series for quotes, and the
    ''' business prefix is stripped.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean

        Try

            Infoset.MoveFirst()
            ' VB's And evaluates both sides, so getO is called even when RetrievedFromQuote is
            ' nonzero.
            If Trim(getO(velvatixO, 1, "Recall")) > "" And RetrievedFromQuote = 0 Then
                Return True
            Else
                If QOType <> "Q" Then
                    ' Mid starts one character past the prefix. For example, prefix "AB" and
                    ' series value "AB1042" give Mid(..., 3) = "1042", which is stored in
                    ' PackSlipNo as 1042.
                    PackSlipNo = Mid(NextNumberSeriesDAO("O", -1), Len(Trim(Businfoset.Fields("Prefix").Value & "")) + 1)
                Else
                    PackSlipNo = Mid(NextNumberSeriesDAO("Q", -1), Len(Trim(Businfoset.Fields("Prefix").Value & "")) + 1)
                End If
            End If

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same rule as InfoUpdateDAO, but the BusInfo prefix is read with a new query on each call
    ''' instead of from a recordset.
    ''' </summary>
    Private Function InfoUpdateSQL() As Boolean

        Try

            If Trim(getO(velvatixO, 1, "Recall")) > "" And RetrievedFromQuote = 0 Then
                Return True
            Else
                If QOType <> "Q" Then
                    ' With an empty prefix Len is 0 and Mid starts at 1, so the whole series value
                    ' is kept. For example, "1042" gives 1042.
                    PackSlipNo = Mid(NextNumberSeriesSQL("O", -1), Len(Trim(getD("Select Prefix from BusInfo").Tables(0).Rows(0)("Prefix") & "")) + 1)
                Else
                    PackSlipNo = Mid(NextNumberSeriesSQL("Q", -1), Len(Trim(getD("Select Prefix from BusInfo").Tables(0).Rows(0)("Prefix") & "")) + 1)
                End If
            End If

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

#End Region

End Class

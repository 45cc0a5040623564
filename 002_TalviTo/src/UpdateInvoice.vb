Imports Microsoft.VisualBasic.DateAndTime
Imports System.Globalization.DateTimeFormatInfo
Imports System.Math
Imports System.IO
Imports DAO

Partial Public Class UpdateInvoice
    'All Subs and Functions to Update and entered Invoice

    Public Event StatusChanged As StatusChangedEventHandler

    'vars from XML transactions files
    Dim _dbLocation As String
    Dim _dxTransaction As String
    Dim _Status As String
    Dim _PostingUID As Double
    Dim velvatixO() As String
    Dim stkO() As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim VELVATIXDateDT As DateTime
    Dim DueDateDT As DateTime
    Dim EntryDateDT As DateTime
    Dim PayDateDT As DateTime
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim CustomerEmail As String = ""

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
        Set(ByVal value As String)
            ' The event is raised only when the text changes and before the field is stored. A
            ' handler that reads Status still sees the previous value, and setting the same text
            ' twice raises nothing.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value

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


    Dim dbPwd As String = "DB_PASSWORD_PLACEHOLDER"
    Dim dbOpen As Boolean = False
    Dim s As String
    Dim c As String

    Dim DBEngine As DAO.DBEngine = New DAO.DBEngineClass

    Dim Pbsdb As Database
    Dim Pbodb As Database

    Dim Infoset As Recordset
    Dim Pbsinfoset As Recordset
    Dim Businfoset As Recordset
    Dim Prodset As Recordset
    Dim PGrphSet As Recordset
    Dim CsgnGrphSet As Recordset
    Dim StkSet As Recordset
    Dim VelvatixSet As Recordset
    Dim PboSet As Recordset
    Dim Custset As Recordset
    Dim CGrphset As Recordset
    Dim Altset As Recordset
    Dim KitInvset As Recordset
    Dim CsgnSet As Recordset
    Dim Markupset As Recordset
    Dim Grpset As Recordset
    Dim InvPmtSet As Recordset
    Dim PrceSet As Recordset
    Dim COInvSet As Recordset
    Dim BOSet As Recordset
    Dim GLInfoset As Recordset
    Dim GLSet As Recordset
    Dim GLTrnset As Recordset
    Dim GLGrphset As Recordset
    Dim GLTypeSet As Recordset

    Dim DBBeginTrans As Integer

    Dim Mth As Integer
    Dim Yr As Integer
    Dim VelvatixDate As String
    Dim CsgnWH As String
    Dim CsgnIE As String
    Dim CsgnFrom As String
    Dim CsgnList As String
    Dim Recall As String
    Dim VELVATIXUser As String
    Dim Account As Integer
    Dim BackOrders As Integer
    Dim Scan As Integer
    Dim CsgnYN As Boolean

    Dim TrackSerialNumbers As Boolean
    Dim DontUpdateSupplier As Integer
    Dim UpdateCurrentCost As Integer




    Dim rc As Integer
    Dim recBatchNo As Double

    'Transaction amounts
    Dim InvoiceNo As Double
    Dim SubTotal As Double
    Dim Freight As Double
    Dim SalesTax As Double
    Dim PartSalesTax As Double
    Dim LabourSalesTax As Double
    Dim Total As Double
    Dim COGS As Double
    Dim NSCOGS As Double
    Dim Labour As Double
    Dim FreightSalesTax As Double
    Dim InvPaid As Double
    Dim Invcost As Double
    Dim InvProfit As Double
    Dim InvLabour As Double
    Dim InvParts As Double
    Dim CashDiscRate As Double
    Dim CashDiscAmount As Double 'make it negative for the sqlcall
    Dim Commrate As Double
    Dim CommAmount As Double
    Dim Tendered As Double
    Dim Change As Double

    Dim PrimaryGSTRate As Single
    Dim PayDays As Integer
    Dim COQT As String
    Dim PayDate As String
    Dim RetailTax As Single
    Dim CurrArea As String
    Dim KitUpdating As Integer
    Dim PromoLine As Integer 'FLAG TO TEST FOR PROMOTION ON LINE ITEM
    Dim Items As Integer 'NUMBER OF LINE ITEMS
    Dim Paymethod As Integer
    Dim AllowCashDisc As Integer
    Dim BackOrderYN As Integer
    Dim DontJump As Integer
    Dim Jobactivated As Integer
    Dim GSTInvPrice As Integer
    Dim ApplyInvoiceNo As String
    Dim InvType As String
    Dim LastRODate As String
    Dim LastROInvoice As String
    Dim CsgnQty As Single
    Dim EntryDate As String
    Dim COReference As String
    Dim SalesTaxInc As Single 'Promotion sales tax if sales tax is inc
    Dim RoundTo As Single
    Dim Note As String


    ''' <summary>
    ''' The steps run in a fixed order: info, then stock, customers, transactions, order deletion,
    ''' customer orders, kits and finally the posting record. Only the transaction-and-commit stage
    ''' is undone by Rollback.
    ''' </summary>
    Private Sub UpdateInvoiceDAO()

        Try
            'Rollback all writes to Database if there are any problems.
            DBBeginTrans = 0



            'Open all Database Recordsets in reusable Module
            OpenRecordsets()

            'get required information from global variables and global recordsets
            PrimaryGSTRate = Val(Pbsinfoset!TaxRateG & "")
            CsgnIE = getO(velvatixO, 1, "CsgnIE")
            CsgnList = getO(velvatixO, 1, "CsgnList")
            Recall = getO(velvatixO, 1, "Recall")
            Account = Val(getO(velvatixO, 1, "Account"))
            BackOrders = Val(getO(velvatixO, 1, "BackOrders"))
            Scan = Val(getO(velvatixO, 1, "Scan"))
            CsgnWH = Val(Infoset!CsgnWH & "") 'WHERE ITEMS ARE CONSIGNED FROM
            VelvatixDate = Trim(Infoset!VelvatixDate & "")
            CsgnYN = Infoset!CsgnYn & ""
            GSTInvPrice = Pbsinfoset!GSTIncPrice
            SubTotal = Val(getO(velvatixO, 1, "SubTotal"))
            Freight = Val(getO(velvatixO, 1, "Freight"))
            SalesTax = Val(getO(velvatixO, 1, "SalesTax"))
            Total = Val(getO(velvatixO, 1, "Total"))
            FreightSalesTax = Val(getO(velvatixO, 1, "FreightSalesTax"))
            EntryDateDT = getO(velvatixO, 1, "EntryDate")
            PayDateDT = getO(velvatixO, 1, "PayDate")
            PayDate = Trim(getO(velvatixO, 1, "PayDate"))
            DueDateDT = getO(velvatixO, 1, "DueDate")
            VELVATIXDateDT = Infoset!VELVATIXDate
            Note = Trim(getO(velvatixO, 1, "Note"))
            EntryDate = Trim(getO(velvatixO, 1, "EntryDate"))
            COReference = Trim(getO(velvatixO, 1, "COReference"))
            InvType = Trim(getO(velvatixO, 1, "InvType"))

            ' A Null RoundTo reads as 0 through the same conversion.
            RoundTo = Val(Infoset.Fields("RoundTo").Value & "")


            'Match Orders before updating ie Remove Sales from order and reduce back orders quantitites
            If Recall = "E" And Not InvType = "X" Then
                ' This runs before BeginTrans, so anything it writes is outside the Rollback in
                ' the Catch below.
                If Not MatchOrdersDAO("CO" + Trim(getO(velvatixO, 1, "PackSlip"))) Then
                    Throw New Exception("Error Matching Orders." & errorMessage)
                End If
            End If

            'Update Details Processing
            '-------------------------
            DBEngine.BeginTrans() 'Backout all Database writes if any problems occur.
            DBBeginTrans = True
            Status = "Updating Info..."

            If Not InfoUpdateDAO() Then
                Throw New Exception("Error-InfoUpdate " & errorMessage)
            End If

            ' Type "X" is a consignment invoice. Its stock comes from the CsgnFrom value, while
            ' other types use CsgnIE, and it never updates the customer.
            If InvType = "X" Then
                Status = "Updating Csgn Products..."
                CsgnFrom = getO(velvatixO, 1, "CsgnFrom") 'WHERE ITEMS ARE CONSIGNED FROM BUYING CENTRE
                If Not CsgnStkUpdateDAO() Then
                    Throw New Exception("Error-CsgnUpdate " & errorMessage)
                End If
            Else
                Status = "Updating Products..."
                CsgnFrom = getO(velvatixO, 1, "CsgnIE") 'WHERE ITEMS ARE CONSIGNED FROM 
                If Not StkUpdateDAO() Then
                    Throw New Exception("Error-StkUpdate " & errorMessage)
                End If
            End If

            If Not InvType = "X" Then
                Status = "Updating Customers..."
                If Not CustomerUpdateDAO() Then
                    Throw New Exception("Error-CustUpdate " & errorMessage)
                End If
            Else
                'Set Pick to True on Order if related to stock items
                If Val(getO(stkO, 1, "UID")) > 0 Then
                    ' Doubling single quotes keeps the order number inside the SQL string literal.
                    ' Only orders whose first stock row has a positive UID are marked picked.
                    Pbodb.Execute("Update Pbstrans set Picked = True where ID='SO" & Trim(getO(velvatixO, 1, "OrderNo")).Replace("'", "''") & "'")
                End If
            End If

            Status = "Updating Transactions..."
            If Not PbsupdateDAO() Then
                Throw New Exception("Error-VELVATIXUpdate " & errorMessage)
            End If

            Status = "Deleting Order ..."
            If Not VelvatixDeleteDAO() Then
                Throw New Exception("Error-VELVATIXDelete " & errorMessage)
            End If

            'Set lastord and firstord for customer ( use active order date in VELVATIX )
            If Not DeleteCustOrdersDAO() Then
                Throw New Exception("Error-DeleteCustOrders " & errorMessage)
            End If

            'UPDATE KITS STUFF
            Status = "Updating Kits..."
            If Infoset!AutoKit = True Then
                If Not UpdateKitsDAO() Then
                    Throw New Exception("Error-UpdateKits " & errorMessage)
                End If
            End If

            Status = "Finalising Update ..."


            ' A zero PostingUID stores the whole transaction through VELVATIX.StorePostingData. A
            ' non-zero one records that UID as LastPostingUID on the first BusInfo row.
            If _PostingUID = 0 Then
                If Not VELVATIX.StorePostingData(_dbLocation, dbPwd, _dxTransaction, "IE") Then
                    Throw New Exception("Error-Storing PostingData to VELVATIXPost " & errorMessage)
                End If
            Else
                ' EditRec and UpdateRec bracket this change on the first BusInfo row. It happens
                ' inside the open transaction, so the Rollback undoes it.
                Businfoset.MoveFirst()
                EditRec(Businfoset)
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
                UpdateRec(Businfoset)
            End If

            'COMMIT ALL TRANSACTIONS
            DBEngine.CommitTrans(0)
            ' Clearing the flag right after the commit keeps the Catch from calling Rollback when
            ' only the closing of recordsets fails, because no transaction is open by then.
            DBBeginTrans = 0 'CLEAR IT IN CASE OF USER ERROR BELOW
            If Not CloseRecordsets() Then
                Throw New Exception("Error-Closing Recordsets " & errorMessage)
            End If


            Status = "Completed..."

        Catch ex As Exception
            ' An Integer that is assigned True holds -1, so this test matches only after
            ' BeginTrans has run and before the flag is reset following CommitTrans.
            If DBBeginTrans = True Then DBEngine.Rollback() 'undo DB writes
            CloseRecordsets()
            ' A leading "!" marks a failed posting for listeners. The recordsets are closed first
            ' so the database files are released.
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' This follows the same step order as the Access path, but each step writes SQL into a script
    ''' file instead of changing the database.
    ''' </summary>
    Private Sub UpdateInvoiceSQL()

        Try

            If Not OpenConnection() Then
                Throw New Exception("Error-Closing Connection " & errorMessage)
            End If

            InfoDS = getD("Select VelvatixDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn from Info")
            PbsinfoDS = getD("Select GSTIncPrice,SupressKitTrn,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl from VelvatixInfo")
            BusinfoDS = getD("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers from BusInfo")

            ' Each settings table must return at least one row. An empty table throws here, and
            ' the Catch reports the error.
            VelvatixDate = Trim(InfoDS.Tables(0).Rows(0).Item("VelvatixDate"))
            CsgnYN = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnYN"))
            CsgnWH = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnWH"))
            RoundTo = Val(InfoDS.Tables(0).Rows(0).Item("RoundTo"))

            PrimaryGSTRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG"))
            GSTInvPrice = Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice")) 'FLAG TO INDICATE PRICES IN INVOICE ENTRY INCLUDE GST
            TrackSerialNumbers = (Val(BusinfoDS.Tables(0).Rows(0).Item("TrackSerialNumbers")) <> 0)

            CsgnIE = getO(velvatixO, 1, "CsgnIE")
            CsgnList = getO(velvatixO, 1, "CsgnList")
            Recall = getO(velvatixO, 1, "Recall")
            Account = Val(getO(velvatixO, 1, "Account"))
            BackOrders = Val(getO(velvatixO, 1, "BackOrders"))
            Scan = Val(getO(velvatixO, 1, "Scan"))
            SubTotal = Val(getO(velvatixO, 1, "SubTotal"))
            Freight = Val(getO(velvatixO, 1, "Freight"))
            SalesTax = Val(getO(velvatixO, 1, "SalesTax"))
            Total = Val(getO(velvatixO, 1, "Total"))
            FreightSalesTax = Val(getO(velvatixO, 1, "FreightSalesTax"))
            Note = Trim(getO(velvatixO, 1, "Note"))
            DueDateDT = getO(velvatixO, 1, "DueDate")
            EntryDateDT = getO(velvatixO, 1, "EntryDate")
            If IsDate(getO(velvatixO, 1, "PayDate")) Then PayDateDT = getO(velvatixO, 1, "PayDate")
            VELVATIXDateDT = InfoDS.Tables(0).Rows(0).Item("VelvatixDate")

            COReference = Trim(getO(velvatixO, 1, "COReference"))
            InvType = Trim(getO(velvatixO, 1, "InvType"))

            'Match Orders before updating ie Remove Sales from order and reduce back orders quantitites
            If Recall = "E" And Not InvType = "X" Then
                If Not MatchOrdersSQL("CO" + Trim(getO(velvatixO, 1, "PackSlip"))) Then
                    Throw New Exception("Error Matching Orders." & errorMessage)
                End If
            End If

            'create update statment in SQL script file.
            w = File.CreateText("C:\Invoice_Update.SQL")

            'Update Details Processing
            '-------------------------
            Status = "Updating Info..."

            ' The script is one batch wrapped in BEGIN TRAN and COMMIT TRAN T1, so the server
            ' applies all of its statements or none.
            putD("BEGIN TRAN T1")
            DBBeginTrans = True 'Backout all Database writes if any problems occur.

            If Not InfoUpdateSQL() Then
                Throw New Exception("Error-InfoUpdate " & errorMessage)
            End If

            If InvType = "X" Then
                Status = "Updating Csgn Products..."
                CsgnFrom = getO(velvatixO, 1, "CsgnFrom") 'WHERE ITEMS ARE CONSIGNED FROM BUYING CENTRE
                If Not CsgnStkUpdateSQL() Then
                    Throw New Exception("Error-CsgnUpdate " & errorMessage)
                End If
            Else
                Status = "Updating Products..."
                CsgnFrom = getO(velvatixO, 1, "CsgnIE")  'WHERE ITEMS ARE CONSIGNED FROM
                If Not StkUpdateSQL() Then
                    Throw New Exception("Error-StkUpdate " & errorMessage)
                End If
            End If

            If Not InvType = "X" Then
                Status = "Updating Customers..."
                If Not CustomerUpdateSQL() Then
                    Throw New Exception("Error-CustUpdate " & errorMessage)
                End If
            Else
                'Set Pick to True on Order if related to stock items
                If Val(getO(stkO, 1, "UID")) > 0 Then
                    putD("Update Pbstrans set Picked = 1 where ID='SO" & Trim(getO(velvatixO, 1, "OrderNo")).Replace("'", "''") & "'")
                End If
            End If

            Status = "Updating Transactions..."
            If Not PbsupdateSQL() Then
                Throw New Exception("Error-VELVATIXUpdate " & errorMessage)
            End If

            Status = "Deleting Order ..."
            If Not VelvatixDeleteSQL() Then
                Throw New Exception("Error-VELVATIXDelete " & errorMessage)
            End If

            If Not DeleteCustOrdersSQL() Then
                Throw New Exception("Error-DeleteCustOrders " & errorMessage)
            End If


            'UPDATE KITS STUFF
            Status = "Updating Kits..."
            If InfoDS.Tables(0).Rows(0).Item("AutoKit") = True Then
                If Not UpdateKitsSQL() Then
                    Throw New Exception("Error-UpdateKits " & errorMessage)
                End If
            End If

            Status = "Finalising Update ..."

            If _PostingUID = 0 Then
            End If

            'COMMIT ALL TRANSACTIONS
            putD("COMMIT TRAN T1")
            w.Close()
            Dim objReader As StreamReader
            Dim intCounter As Integer
            ' The script is read back from the same file it was written to, which must be closed
            ' first.
            objReader = File.OpenText("C:\Invoice_Update.SQL")
            intCounter = 0
            s = ""
            ' ReadLine drops the line breaks, so the lines are joined end to end. Every statement
            ' written by putD has to parse when run against its neighbours.
            Do While objReader.Peek() >= 0
                s = s & objReader.ReadLine()
                intCounter = intCounter + 1
            Loop
            objReader.Close()
            Dim retValue As Integer
            ' Nothing reaches the server before this call. A failure anywhere earlier leaves the
            ' SQL Server data untouched, and a return of 0 counts as failure.
            retValue = UpdateD(s)
            If retValue = 0 Then
                Throw New Exception("Error Updating SQL " & errorMessage)
            End If
            If Not CloseConnection() Then
                Throw New Exception("Error-Closing Connection " & errorMessage)
            End If

            Status = "Completed..."

        Catch ex As Exception
            If DBBeginTrans = True Then
            End If
            If w IsNot Nothing Then w.Close()
            CloseConnection()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Trans(0) holds the invoice header rows and Trans(1) holds the stock lines. A transaction
    ''' with fewer than two tables throws on Trans(1), and the Catch reports it through Status.
    ''' </summary>
    Sub ProcessTransaction()
        'Purpose : Processing Invoice Transaction and call other subs to update database
        'Accepts : Global Variables and Current Transaction in Preperation for Update Process
        'Date : November 07

        Dim Trans() As String
        Dim transText As String

        Try

            transText = _dxTransaction
            ' A null or empty transaction reports a status and parses nothing. VB compares Nothing
            ' as an empty string, so it fails this test.
            If transText > "" Then

                ' "^" becomes "&" before any split. A literal "^" in the data therefore comes out
                ' as "&".
                transText = transText.Replace("^", "&")
                ' The two-character markers become the split characters here. "~~" is replaced
                ' first, so a run such as "~~|" becomes a table break followed by "|" and not "~"
                ' followed by a row break.
                transText = transText.Replace("~~", splitTables)
                transText = transText.Replace("~_", splitColumns)
                transText = transText.Replace("~|", splitRows)

                'Parse out tables into array cells Trans(0), Trans(1) etc
                Trans = transText.Split(splitTables)

                'Parse out orders into array cells - TransOrders(0),TransOrders(1) etc
                velvatixO = Trans(0).Split(splitRows)

                'Parse out stock items into array cells
                stkO = Trans(1).Split(splitRows)

                ' The match on "sqlserver" ignores case. Any other value is treated as a folder
                ' that holds VELVATIX.Mdb and PBO.Mdb.
                If LCase(dbLocation) = "sqlserver" Then
                    'Update Invoice Process
                    UpdateInvoiceSQL()
                Else
                    'Update Invoice Process
                    UpdateInvoiceDAO()
                End If

            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            Status = "!" & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Both databases are opened with the same password. Every recordset stays open until
    ''' CloseRecordsets runs.
    ''' </summary>
    Private Sub OpenRecordsets()
        'Purpose : Open Dao Locations and Recordsets for VELVATIX and PBO
        'Accepts : Global Variables and Current Transaction in Preperation for Update Process
        'Returns : Void
        'Date : November 07

        'Open Locations
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        'open required recordsets
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        VelvatixSet = Pbsdb.OpenRecordset("Pbstrans")
        StkSet = Pbsdb.OpenRecordset("Stktrans")
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        CGrphset = Pbsdb.OpenRecordset("CustGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        Markupset = Pbsdb.OpenRecordset("Markup")
        Grpset = Pbsdb.OpenRecordset("Group")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        PrceSet = Pbsdb.OpenRecordset("CustPrce") 'Used For Customer Cost and Special
        COInvSet = Pbsdb.OpenRecordset("COInv") 'Used For Controlled Stock Items
        PboSet = Pbodb.OpenRecordset("Pbstrans")
        BOSet = Pbodb.OpenTable("StkTrans")
        KitInvset = Pbsdb.OpenTable("Kit")

        'Set Recordset Indexes 
        COInvSet.Index = "COPart"
        ' Each Index set here selects the key used when the recordset is searched. Changing an
        ' index name changes which field a search matches on.
        PrceSet.Index = "CustGrp" 'Can be used to search fo CustPart or CustGroup
        Prodset.Index = "Part"
        Custset.Index = "CustCode"
        StkSet.Index = "UID"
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

        'set recordsets to beginning
        Infoset.MoveFirst()
        ' These are positioned on the first row because fields are read from them directly,
        ' without a search.
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

        'open variables used by auto posting only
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
    ''' A Close that fails does not stop the rest. The function then returns False, with the first
    ''' failure's message held in errorMessage.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        'Purpose : Close all record sets to avoid an error when the invoice has  finised posting
        'Accepts : Global Variables and Current Transaction
        'Returns : True Or False Depending on whether all record sets closed correctly
        'Date : November 07

        Dim failed As Boolean = False
        Try
            CloseDAO(Infoset, failed)
            CloseDAO(Pbsinfoset, failed)
            CloseDAO(Businfoset, failed)
            CloseDAO(Prodset, failed)
            CloseDAO(VelvatixSet, failed)
            CloseDAO(StkSet, failed)
            CloseDAO(Custset, failed)
            CloseDAO(PGrphSet, failed)
            CloseDAO(CsgnSet, failed)
            CloseDAO(CsgnGrphSet, failed)
            CloseDAO(CGrphset, failed)
            CloseDAO(Altset, failed)
            CloseDAO(Markupset, failed)
            CloseDAO(PrceSet, failed)
            CloseDAO(GLInfoset, failed)
            CloseDAO(GLSet, failed)
            CloseDAO(GLTrnset, failed)
            CloseDAO(GLGrphset, failed)
            CloseDAO(GLTypeSet, failed)
            CloseDAO(PboSet, failed)
            CloseDAO(Grpset, failed)
            CloseDAO(InvPmtSet, failed)
            CloseDAO(COInvSet, failed)
            CloseDAO(BOSet, failed)
            CloseDAO(Pbsdb, failed)
            CloseDAO(Pbodb, failed)
            Return Not failed

        Catch ex As Exception
            'an error message
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Sub CloseDAO(ByVal obj As Object, ByRef failed As Boolean)
        If obj Is Nothing Then Return
        Try
            obj.Close()
        Catch ex As Exception
            If Not failed Then errorMessage = ex.Message
            failed = True
        End Try
    End Sub


End Class

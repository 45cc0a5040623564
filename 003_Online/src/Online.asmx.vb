Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Exposes web methods that hand a client's delimited transaction string to a TalviTo update
    ''' object, write client data to a CSV file, return a sample of product rows as DataSet XML, and
    ''' return query results as a "~_" and "~|" delimited string. Each method reports failure as
    ''' text starting with "!" instead of throwing, so callers only need to test the first
    ''' character. The seven dxUpdate methods share one flow: default the folder, reject an empty
    ''' transaction, set dbLocation, dxTransaction and PostingUID, call ProcessTransaction, then
    ''' read Status. GetCDX reads an ini file through getServer to pick the query path, and dbPwd is
    ''' passed to both DAO opens in CheckVELVATIXDatav30.
    ''' </summary>
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    ' The message of TalviTo's EditRec/UpdateRec/AddNewRec/DeleteRec (module VELVATIX) that failed last
    Private ReadOnly Property errorMessage As String
        Get
            Return VELVATIX.errorMessage
        End Get
    End Property
    Dim CustomerEmail As String = ""
    ''' <summary>
    ''' Appended as ";pwd=" to the connect string of both DAO OpenDatabase calls in
    ''' CheckVELVATIXDatav30.
    ''' </summary>
    Dim dbPwd As String = "<database password>"
    Dim dbOpen As Boolean = False

    ''' <summary>
    ''' Reads only the first character of the first line of the ini file in the application base
    ''' directory, upper-cased. It returns an empty string when the file is absent or its first line
    ''' is empty, so GetCDX sends every such case down the OleDb path.
    ''' </summary>
    Private Function getServer() As String
        ' connections to server... C for SQLEXP, O for Access
        Dim connectionFile As String
        Dim ServerType As String = "" '  returns "C" for SQLEXP and "O" for Jet/Access
        connectionFile = System.AppDomain.CurrentDomain.BaseDirectory & "PeachWebServer.ini"
        If File.Exists(connectionFile) Then
            Dim myfile As StreamReader = File.OpenText(connectionFile)
            ' ReadLine gives Nothing on an empty file, and appending "" turns that into an empty
            ' string before Mid takes its one character.
            ServerType = UCase(Mid(myfile.ReadLine & "", 1, 1))
            myfile.Close()
        End If
        getServer = ServerType
    End Function


    <WebMethod()> _
    Public Function AVersion() As String
        AVersion = "Online Version is 18th March 2010"
    End Function


    ''' <summary>
    ''' Returns "Success" or a message starting with "!". An empty DBLocation falls back to the
    ''' fixed folder, and exceptions from TalviTo are caught and returned as "!" plus their message.
    ''' </summary>
    <WebMethod()> _
    Public Function dxUpdateGI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String


        Dim GI As New TalviTo.UpdateGoodsin

        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            ' The GoTo jumps to the exit label with the return value already set, so nothing is
            ' handed to TalviTo for an empty transaction.
            If dx = "" Then dxUpdateGI = "! dxTransaction empty ..." : GoTo ex

            GI.dbLocation = DBLocation
            GI.dxTransaction = dx
            GI.PostingUID = PostingUID
            GI.ProcessTransaction()
            ' Only the first character of Status is tested. Any status not starting with "!"
            ' counts as success, and its text is not returned.
            If Mid(GI.Status, 1, 1) = "!" Then dxUpdateGI = GI.Status : GoTo ex
            dxUpdateGI = "Success"
        Catch ex As Exception
            dxUpdateGI = "!" & ex.Message
        End Try
' This is the shared exit point for both early jumps. No cleanup runs here, so the value assigned
' before the jump is what the caller receives.
ex:

    End Function

    ''' <summary>
    ''' Same flow as dxUpdateGI, driving TalviTo.UpdateInvoice.
    ''' </summary>
    <WebMethod()> _
    Public Function dxUpdateIE(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String


        Dim CN As New TalviTo.UpdateInvoice

        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdateIE = "! dxTransaction empty ..." : GoTo ex

            CN.dbLocation = DBLocation
            CN.dxTransaction = dx
            CN.PostingUID = PostingUID
            CN.ProcessTransaction()
            If Mid(CN.Status, 1, 1) = "!" Then dxUpdateIE = CN.Status : GoTo ex
            dxUpdateIE = "Success"
        Catch ex As Exception
            dxUpdateIE = "!" & ex.Message
        End Try
ex:

    End Function


    ''' <summary>
    ''' Same flow as dxUpdateGI, driving TalviTo.UpdateSupplierOrder.
    ''' </summary>
    <WebMethod()> _
    Public Function dxUpdateSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String


        Dim SO As New TalviTo.UpdateSupplierOrder

        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdateSO = "! dxTransaction empty ..." : GoTo ex

            SO.dbLocation = DBLocation
            SO.dxTransaction = dx
            SO.PostingUID = PostingUID
            SO.ProcessTransaction()
            If Mid(SO.Status, 1, 1) = "!" Then dxUpdateSO = SO.Status : GoTo ex
            dxUpdateSO = "Success"
        Catch ex As Exception
            dxUpdateSO = "!" & ex.Message
        End Try
ex:

    End Function

    ''' <summary>
    ''' Same flow as dxUpdateGI, driving TalviTo.UpdateCustomerOrder.
    ''' </summary>
    <WebMethod()> _
    Public Function dxUpdateCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        Dim CO As New TalviTo.UpdateCustomerOrder

        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdateCO = "! dxTransaction empty ..." : GoTo ex

            CO.dbLocation = DBLocation
            CO.dxTransaction = dx
            CO.PostingUID = PostingUID
            CO.ProcessTransaction()
            If Mid(CO.Status, 1, 1) = "!" Then dxUpdateCO = CO.Status : GoTo ex

            dxUpdateCO = "Success"
        Catch ex As Exception
            dxUpdateCO = "!" & ex.Message
        End Try
ex:

    End Function

    ''' <summary>
    ''' Same flow as dxUpdateGI, driving TalviTo.UpdatePOS.
    ''' </summary>
    <WebMethod()> _
    Public Function dxUpdatePOS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String


        Dim POS As New TalviTo.UpdatePOS

        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdatePOS = "! dxTransaction empty ..." : GoTo ex

            POS.dbLocation = DBLocation
            POS.dxTransaction = dx
            POS.PostingUID = PostingUID
            POS.ProcessTransaction()
            If Mid(POS.Status, 1, 1) = "!" Then dxUpdatePOS = POS.Status : GoTo ex
            dxUpdatePOS = "Success"
        Catch ex As Exception
            dxUpdatePOS = "!" & ex.Message
        End Try
ex:

    End Function

    ''' <summary>
    ''' Same flow as dxUpdateGI, driving TalviTo.UpdateCashOpen.
    ''' </summary>
    <WebMethod()> _
    Public Function dxUpdateCR(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String


        Dim CR As New TalviTo.UpdateCashOpen

        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then dxUpdateCR = "! dxTransaction empty ..." : GoTo ex

            CR.dbLocation = DBLocation
            CR.dxTransaction = dx
            CR.PostingUID = PostingUID
            CR.ProcessTransaction()
            If Mid(CR.Status, 1, 1) = "!" Then dxUpdateCR = CR.Status : GoTo ex
            dxUpdateCR = "Success"
        Catch ex As Exception
            dxUpdateCR = "!" & ex.Message

        End Try

ex:

    End Function

    ''' <summary>
    ''' Same flow as dxUpdateGI, driving TalviTo.UpdatePmtOpen.
    ''' </summary>
    <WebMethod()> _
    Public Function dxUpdateSP(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String


        Dim CP As New TalviTo.UpdatePmtOpen

        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdateSP = "! dxTransaction empty ..." : GoTo ex

            CP.dbLocation = DBLocation
            CP.dxTransaction = dx
            CP.PostingUID = PostingUID
            CP.ProcessTransaction()
            If Mid(CP.Status, 1, 1) = "!" Then dxUpdateSP = CP.Status : GoTo ex
            dxUpdateSP = "Success"
        Catch ex As Exception
            dxUpdateSP = "!" & ex.Message
        End Try
ex:

    End Function


    ''' <summary>
    ''' Same flow as dxUpdateGI, driving TalviTo.UpdateGoodsImport.
    ''' </summary>
    <WebMethod()> _
    Public Function dxUpdateGIM(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        Dim IMG As New TalviTo.UpdateGoodsImport

        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdateGIM = "! dxTransaction empty ..." : GoTo ex

            IMG.dbLocation = DBLocation
            IMG.dxTransaction = dx
            IMG.PostingUID = PostingUID
            IMG.ProcessTransaction()

            If Mid(IMG.Status, 1, 1) = "!" Then dxUpdateGIM = IMG.Status : GoTo ex
            dxUpdateGIM = "Success"
        Catch ex As Exception
            dxUpdateGIM = "!" & ex.Message
        End Try
ex:

    End Function

    ''' <summary>
    ''' Turns a client string, with cells split by "~_" and rows by "~|", into comma-separated lines
    ''' written to DBLocation\filename. For example, "A~_B~|C~_D" writes the two lines "A,B" and
    ''' "C,D".
    ''' </summary>
    <WebMethod()> _
    Public Function CreateCSV(ByVal filename As String, ByVal DBLocation As String, ByVal dx As String, ByVal AppendYN As Boolean) As String
        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            Dim xCOMMA$ = Chr(149)
            Dim xTAB$ = Chr(151)
            Dim xCR$ = Chr(155)

            ' The two-character escapes are first mapped to single marker characters so that
            ' String.Split can cut on one character. "~~" must go first: in "a~~_b" it becomes the
            ' comma marker followed by "_", whereas replacing "~_" first would read that text as a
            ' cell break.
            dx = dx.Replace("~~", xCOMMA)
            dx = dx.Replace("~_", xTAB)
            dx = dx.Replace("~|", xCR)

            Dim dxRows() As String = dx.Split(xCR)
            Dim dxCols() As String
            Dim RowCtr As Single
            Dim colCtr As Single
            Dim LstRow As Single
            Dim LstCol As Single
            Dim newRow As String
            Dim flMode
            ' False overwrites or creates the file. True appends to it, and FileMode.Append also
            ' creates the file when it does not yet exist.
            If AppendYN = False Then
                flMode = IO.FileMode.Create
            Else
                flMode = IO.FileMode.Append
            End If

            ' The path is built by plain concatenation, so filename is taken relative to
            ' DBLocation with no separator check.
            Using Fstream As New IO.FileStream(DBLocation & "\" & filename, flMode)
                Using fileWrite As New IO.StreamWriter(Fstream)

                    LstRow = dxRows.GetUpperBound(0)

                    For RowCtr = 0 To LstRow
                        ' Commas already inside the data become spaces, so a cell such as "x,y" is
                        ' written as "x y" and cannot add an extra CSV column.
                        dxRows(RowCtr) = dxRows(RowCtr).Replace(",", " ")
                        dxCols = dxRows(RowCtr).Split(xTAB)
                        LstCol = dxCols.GetUpperBound(0)
                        newRow = ""
                        For colCtr = 0 To LstCol
                            ' A comma is added only once newRow holds text, so empty leading cells
                            ' add no separator. For example, a row of "" then "B" is written as
                            ' "B".
                            If newRow > "" Then newRow = newRow & ","
                            newRow = newRow & dxCols(colCtr)
                        Next
                        fileWrite.WriteLine(newRow)
                    Next

                    fileWrite.Close()
                End Using
            End Using
            CreateCSV = "Success"


        Catch ex As Exception
            CreateCSV = "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Opens VELVATIX.Mdb and PBO.Mdb read-only through DAO and reads the company name from Info.
    ''' It then returns up to MaxRecs rows of "Select Part from Product" as DataSet XML, each row
    ''' stamped with that name.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckVELVATIXDatav30(ByVal DBLocation As String) As String

        Dim pDS As New DataSet
        Dim cWS As New DAO.DBEngineClass

        Dim dt As New DataTable("ServerMessage")
        Dim dbsuccess As New DataColumn("Success", GetType(Boolean))
        Dim dbnote As New DataColumn("Note", GetType(String))
        Dim dbSQL As New DataColumn("SQL", GetType(String))
        Dim dbRecs As New DataColumn("Records", GetType(Integer))
        Dim SQLstmt As String = "Select Part from Product"
        Dim DBTable As String = "Product"
        Dim DBCode As Integer = 0
        Dim MaxRecs As Integer = 10
        Dim i As Integer
        Dim CoName As String
        Dim SrchRow As Integer
        Dim RowStr As String = "dsVELVATIX"
        Dim dsName As String

        Try

            ' A "./" prefix is resolved against the application base directory. For example,
            ' "./data/co1" becomes the base directory plus "data\co1".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location with no backslash is treated as dotted. For example, "data.co1" becomes
            ' "data\co1", and "co1", which has no dot, becomes "\co1".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            Dim activeDB As DAO.Database = Nothing
            Dim peachDB As DAO.Database = Nothing
            Dim RS As DAO.Recordset = Nothing
            Dim fld As DAO.Field
            Dim xType As Integer
            Dim xName As String
            Dim dt1 As DataTable
            Dim dr As DataRow
            Dim col1 As DataColumn

            Try
                CoName = ""
                peachDB = cWS.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
                activeDB = cWS.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)
                RS = peachDB.OpenRecordset("Select Name from Info")
                If RS.RecordCount > 0 Then RS.MoveFirst() : CoName = RS.Fields("Name").Value & ""
                ' DBCode is fixed at 0 here, so the query always runs against VELVATIX.Mdb and
                ' activeDB is only opened and closed.
                If DBCode = 0 Then
                    RS = peachDB.OpenRecordset(SQLstmt)
                Else
                    RS = activeDB.OpenRecordset(SQLstmt)
                End If
                ' DAO's RecordCount counts only the rows visited so far. MoveLast makes it the
                ' full total before it is used in the DataSet name.
                If RS.RecordCount > 0 Then RS.MoveLast() : RS.MoveFirst()
                ' The DataSet name carries the full row count even though at most MaxRecs rows are
                ' copied. For example, 250 products give "dsVELVATIX250" with 10 rows.
                dsName = RowStr + RS.RecordCount.ToString
                pDS = New DataSet(dsName)
                dt1 = New DataTable(DBTable)
                For Each fld In RS.Fields
                    xType = fld.Type
                    xName = fld.Name
                    col1 = New DataColumn(xName)
                    col1.DataType = Type.GetType("System.String")
                    ' Dates map to DateTime; Long, Currency, Single and Double all map to Double;
                    ' Boolean maps to Boolean. Every other DAO type stays String.
                    If RS.Fields(xName).Type = DAO.DataTypeEnum.dbDate Then col1.DataType = Type.GetType("System.DateTime")
                    If RS.Fields(xName).Type = DAO.DataTypeEnum.dbLong Or RS.Fields(xName).Type = DAO.DataTypeEnum.dbCurrency Or RS.Fields(xName).Type = DAO.DataTypeEnum.dbSingle Or RS.Fields(xName).Type = DAO.DataTypeEnum.dbDouble Then col1.DataType = Type.GetType("System.Double")
                    If RS.Fields(xName).Type = DAO.DataTypeEnum.dbBoolean Then col1.DataType = Type.GetType("System.Boolean")
                    col1.ColumnName = xName
                    dt1.Columns.Add(col1)
                Next
                dt1.Columns.Add("CoName", Type.GetType("System.String"))
                pDS.Tables.Add(dt1)
                SrchRow = 0
                If RS.RecordCount > 0 Then
                    RS.MoveFirst()
                    Do While Not RS.EOF
                        ' The counter is raised before the test, so rows 1 to 10 are added and the
                        ' 11th ends the loop.
                        SrchRow = SrchRow + 1 : If SrchRow > MaxRecs Then Exit Do
                        dr = dt1.NewRow()
                        For Each fld In RS.Fields
                            xName = fld.Name : dr(xName) = RS.Fields(xName).Value
                        Next
                        dr("CoName") = CoName
                        dt1.Rows.Add(dr)
                        RS.MoveNext()
                    Loop
                End If

            Finally
                ' The Finally block closes whatever was opened even when a query fails, and the
                ' exception then reaches the outer Catch, which returns the "!" message.
                If RS IsNot Nothing Then RS.Close()
                If peachDB IsNot Nothing Then peachDB.Close()
                If activeDB IsNot Nothing Then activeDB.Close()
            End Try
            CheckVELVATIXDatav30 = pDS.GetXml

        Catch ex As Exception
            CheckVELVATIXDatav30 = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' When the ini's first letter is "C", the request goes to GetSQLDX1. Any other letter, or no
    ''' file at all, goes to the OleDb path in GetOLEDX.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCDX(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        ' send selected database server records to the client as a DXtransaction

        If getServer() = "C" Then
            GetCDX = GetSQLDX1(SrchSQL, CountSQL, DBLocation, db)
        Else
            GetCDX = GetOLEDX(SrchSQL, CountSQL, DBLocation, db)
        End If
    End Function
    ''' <summary>
    ''' Runs SrchSQL through OleDb against the file DBLocation\db and flattens the result into text.
    ''' Cells are joined by "~_" and rows by "~|", and a header row of column names comes first.
    ''' </summary>
    Private Function GetOLEDX(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        ' send selected database server records to the client as a DXtransaction
        Dim pDS As New DataSet
        Try
            Dim dxCMD As New OleDb.OleDbCommand

            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' Unlike CheckVELVATIXDatav30, an empty location here means the application base
            ' directory, not a fixed folder.
            If DBLocation = "" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            Dim douCTR As Integer
            Dim db_conn As String
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For douCTR = 1 To Len(DBLocation)
                    If Mid(DBLocation, douCTR, 1) = "." Then
                        Mid(DBLocation, douCTR, 1) = "\"
                    End If
                Next
            End If
            ' The client sends "^" in place of "&" in the file name and in SrchSQL, and "`" in
            ' place of "<" in SrchSQL. CountSQL is used as received.
            For douCTR = 1 To Len(db)
                If Mid(db, douCTR, 1) = "^" Then Mid(db, douCTR, 1) = "&"
            Next
            For douCTR = 1 To Len(SrchSQL)
                If Mid(SrchSQL, douCTR, 1) = "^" Then Mid(SrchSQL, douCTR, 1) = "&"
                If Mid(SrchSQL, douCTR, 1) = "`" Then Mid(SrchSQL, douCTR, 1) = "<"
            Next
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            db_conn = JetConnString(DBLocation & db, True)

            Dim conn As New OleDb.OleDbConnection(db_conn)
            Dim Records As Integer
            Records = 0
            ' CountSQL is optional. When given, the first cell of its first row becomes the total
            ' that is reported instead of the fetched row count.
            If CountSQL > "" Then
                Dim pDS1 As New DataSet
                Dim adp1 As New OleDb.OleDbDataAdapter(CountSQL, conn)
                adp1.Fill(pDS1, "tbl")
                Records = pDS1.Tables(0).Rows(0).Item(0)
            End If
            Dim SQLstmt As String = SrchSQL
            Dim adp As New OleDb.OleDbDataAdapter(SQLstmt, conn)
            adp.Fill(pDS, "tbl")
            conn.Close()
            Dim CellCount As Integer
            Dim LstCol As Integer
            Dim LstRow As Integer
            Dim RowCtr As Integer
            Dim colCtr As Integer
            LstCol = pDS.Tables(0).Columns.Count
            LstRow = pDS.Tables(0).Rows.Count

            ' vCell holds one extra slot, index 0, for the count, and vRow holds one extra line
            ' for the header. With 2 columns and 3 rows, that is 3 cells per line and 4 lines.
            Dim vCell(LstCol) As String
            Dim vRow(LstRow) As String
            Dim iChr As Integer
            ' Cell 0 is set once and never reset, so the same count leads the header and every
            ' data row.
            If Records > 0 Then vCell(0) = Records Else vCell(0) = LstRow
            For CellCount = 0 To LstCol - 1
                vCell(CellCount + 1) = pDS.Tables(0).Columns(CellCount).ColumnName
            Next
            vRow(0) = Join(vCell, "~_")
            For RowCtr = 0 To LstRow - 1
                For CellCount = 0 To LstCol - 1
                    vCell(CellCount + 1) = pDS.Tables(0).Rows(RowCtr).Item(CellCount) & ""
                    ' These replacements keep data from forming the "~_" and "~|" separators and
                    ' remove nulls. For example, the value "a_b|c" is sent as "a~b:c".
                    If InStr(vCell(CellCount + 1), "_") > 0 Or InStr(vCell(CellCount + 1), Chr(0)) > 0 Or InStr(vCell(CellCount + 1), "|") > 0 Or InStr(vCell(CellCount + 1), "^") > 0 Then
                        For iChr = 1 To Len(vCell(CellCount + 1))
                            If Mid(vCell(CellCount + 1), iChr, 1) = "_" Then Mid(vCell(CellCount + 1), iChr, 1) = "~"
                            If Mid(vCell(CellCount + 1), iChr, 1) = "|" Then Mid(vCell(CellCount + 1), iChr, 1) = ":"
                            If Mid(vCell(CellCount + 1), iChr, 1) = Chr(0) Then Mid(vCell(CellCount + 1), iChr, 1) = " "
                            If Mid(vCell(CellCount + 1), iChr, 1) = "^" Then Mid(vCell(CellCount + 1), iChr, 1) = "&"
                        Next
                    End If
                Next
                vRow(RowCtr + 1) = Join(vCell, "~_")
            Next
            Dim Rtnstr As String
            ' With columns Part and Qty, one row (A1, 5) and no CountSQL, the result is
            ' "1~_Part~_Qty~|1~_A1~_5".
            Rtnstr = Join(vRow, "~|")
            GetOLEDX = Rtnstr

        Catch ex As Exception
            GetOLEDX = "!" & ex.Message
        End Try
    End Function

End Class

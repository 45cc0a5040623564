Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Data
Imports DAO
Imports System.Web
Imports System.Data.OleDb.OleDbParameter

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Every error, including a failed count query, comes back as the text "!" followed by the
    ''' exception message instead of being thrown. Callers must test the first character.
    ''' </summary>
    Private Function GetSQLDX1(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        ' SQL Server Compact only opens a connection inside an ASP.NET-hosted process after this
        ' AppDomain flag is set, so it must run before MyConnection.Open.
        AppDomain.CurrentDomain.SetData("SQLServerCompactEditionUnderWebHosting", True)
        ' An empty db name falls back to a fixed default .sdf file name.
        If db = "" Then db = "velvatix.sdf"
        Dim MyCommand As System.Data.SqlServerCe.SqlCeCommand
        Dim MyConnection As System.Data.SqlServerCe.SqlCeConnection
        Dim dbconstring As String
        Dim datapath, retData As String
        ' The database folder is chosen from DBLocation. Empty means BaseDirectory\App_Data. "."
        ' means BaseDirectory itself. A bare name with no backslash is placed under the drive
        ' root, taken as the first three characters of BaseDirectory. Anything else is used as a
        ' full folder. For example, BaseDirectory "C:\site\" and DBLocation "data" give "C:\data\"
        ' plus db.
        If DBLocation = "" Then
            datapath = AppDomain.CurrentDomain.BaseDirectory + "App_Data\" & db
        ElseIf DBLocation = "." Then
            datapath = AppDomain.CurrentDomain.BaseDirectory & db
        ElseIf InStr(DBLocation, "\") = 0 Then
            datapath = Mid(AppDomain.CurrentDomain.BaseDirectory, 1, 3) & DBLocation & "\" & db
        Else
            datapath = DBLocation & "\" & db
        End If
        ' The path is lowercased and any ".mdb" is switched to ".sdf". A caller that names a Jet
        ' catalog therefore reaches the compact file of the same name.
        datapath = LCase(datapath)
        datapath = datapath.Replace(".mdb", ".sdf")

        ' The whole query, string literals included, is lowercased before it runs. For LIKE
        ' queries, only a * sitting next to a quote becomes %, so "like '*abc*'" becomes "like
        ' '%abc%'".
        SrchSQL = LCase(SrchSQL)
        If InStr(SrchSQL, "like") > 0 Then
            SrchSQL = SrchSQL.Replace("'*", "'%")
            SrchSQL = SrchSQL.Replace("*'", "%'")
        End If

        ' The builder quotes the data source when the path holds a quote or semicolon, so the path
        ' cannot break the connection string.
        Dim csb As New System.Data.Common.DbConnectionStringBuilder
        csb("Data Source") = datapath
        csb("LCID") = 1033
        dbconstring = csb.ConnectionString
        MyConnection = New System.Data.SqlServerCe.SqlCeConnection(dbconstring)

        Dim LastX, StrTop, SrchN, RestofSrch As String
        Dim SrchX, Result As Integer
        ' "top n" is rewritten as "top (n)" unless the parentheses are already there. Trace of
        ' "select top 10 * from t": SrchX is 8, StrTop is "select top ", RestofSrch is "10 * from
        ' t", SrchN is "10", and the result is "select top (10) * from t".
        If InStr(SrchSQL, " top ") > 0 And InStr(SrchSQL, "top (") = 0 Then
            SrchX = InStr(SrchSQL, " top ") + 1
            StrTop = Mid(SrchSQL, 1, SrchX + 3)
            RestofSrch = Trim(Mid(SrchSQL, SrchX + 3, Len(SrchSQL)))
            Result = InStr(RestofSrch, " ")
            SrchN = Trim(Mid(RestofSrch, 1, Result))
            LastX = Trim(Mid(RestofSrch, Result + 1, Len(SrchSQL)))
            SrchSQL = StrTop & "(" & SrchN & ") " & LastX
        End If
        Dim ds As New DataSet
        Try
            Dim reccount As Integer = 0
            If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
            ' The optional count query is filled first and its first cell becomes reccount. The
            ' tables are then cleared so the main query's results land in Tables(0).
            If CountSQL > "" Then
                MyCommand = New System.Data.SqlServerCe.SqlCeCommand(CountSQL, MyConnection)
                Dim MyAdapterCount As New System.Data.SqlServerCe.SqlCeDataAdapter(MyCommand)
                MyAdapterCount.Fill(ds, "RefParts")
                reccount = ds.Tables(0).Rows(0).Item(0)
                ds.Tables.Clear()
            End If
            MyCommand = New System.Data.SqlServerCe.SqlCeCommand(SrchSQL, MyConnection)
            Dim MyAdapter As New System.Data.SqlServerCe.SqlCeDataAdapter(MyCommand)

            ' Both arrays get one extra slot because VB array bounds are upper indexes. RecNo
            ' holds a leading count cell plus one cell per column. StrArray holds a header line
            ' plus one line per row.
            MyAdapter.Fill(ds, "RefParts")
            Dim iCols As Integer = ds.Tables(0).Columns.Count
            Dim iRows As Integer = ds.Tables(0).Rows.Count
            Dim RecNo(iCols) As String
            Dim StrArray(iRows) As String
            'loop for columns
            If reccount > 0 Then
                RecNo(0) = reccount
            Else
                RecNo(0) = iRows
            End If
            For i = 0 To iCols - 1
                RecNo(i + 1) = ds.Tables(0).Columns(i).ColumnName
            Next
            ' The header line is the count followed by the column names, joined by "~_".
            StrArray(0) = String.Join("~_", RecNo)
            For t As Integer = 0 To iRows - 1
                'looping for each row 
                For j As Integer = 0 To iCols - 1
                    ' Concatenating with "" turns DBNull into an empty string. Each "_" is
                    ' replaced in place with "~", "|" with ":", a NUL with a space and "^" with
                    ' "&". A value can then never contain the "~_" or "~|" separators.
                    RecNo(j + 1) = ds.Tables(0).Rows(t).Item(j) & ""
                    If InStr(RecNo(j + 1), "_") > 0 Or InStr(RecNo(j + 1), vbNullChar) > 0 Or InStr(RecNo(j + 1), "|") > 0 Or InStr(RecNo(j + 1), "^") > 0 Then
                        For ln = 1 To Len(RecNo(j + 1))
                            If Mid(RecNo(j + 1), ln, 1) = "_" Then Mid(RecNo(j + 1), ln, 1) = "~"
                            If Mid(RecNo(j + 1), ln, 1) = "|" Then Mid(RecNo(j + 1), ln, 1) = ":"
                            If Mid(RecNo(j + 1), ln, 1) = vbNullChar Then Mid(RecNo(j + 1), ln, 1) = " "
                            If Mid(RecNo(j + 1), ln, 1) = "^" Then Mid(RecNo(j + 1), ln, 1) = "&"
                        Next
                    End If
                Next
                ' RecNo(0) is never overwritten inside the loop, so every data line also starts
                ' with the count cell.
                StrArray(t + 1) = String.Join("~_", RecNo)
            Next
            ' Lines are joined by "~|". A count of 5 with columns A and B and one row (x, y_z)
            ' gives "5~_A~_B~|5~_x~_y~z".
            retData = String.Join("~|", StrArray)
            If MyConnection.State = ConnectionState.Open Then MyConnection.Close()
            GetSQLDX1 = retData
        Catch ex As Exception
            If MyConnection.State = ConnectionState.Open Then MyConnection.Close()
            GetSQLDX1 = "!" + ex.Message
        End Try
    End Function

    <WebMethod()> _
    Public Function GetCatalogListDX(ByVal DBLocation As String) As String
        Try
            ' "./sub/dir" is resolved under BaseDirectory as "sub\dir", and an empty value means
            ' BaseDirectory itself.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            ' A location with no backslash uses dots as separators. A name with no dot gets a
            ' leading "\", so "data" becomes "\data", while "c:.data" becomes "c:\data".
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            ' A trailing backslash is forced so the folder and file names join correctly.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"
            Dim dirInfo As System.IO.DirectoryInfo
            Dim file As System.IO.FileInfo
            Dim FilesInfo() As System.IO.FileInfo
            Dim retdata, filename As String
            retdata = ""
            Dim narray As String = ""
            dirInfo = New System.IO.DirectoryInfo(DBLocation)
            ' Only *.mdb files are listed; a missing folder throws and is reported as "!" plus the
            ' message.
            FilesInfo = dirInfo.GetFiles("*.mdb")
            retdata = ""
            Dim c As Integer = 0
            ' The reply starts with a fixed header line: "1", "Catalog", "Lines". Because retdata
            ' is never empty after this, every file line is preceded by "~|".
            retdata = "1" & "~_Catalog" & "~_Lines"
            For Each file In FilesInfo
                filename = file.Name
                ' icat.mdb is skipped whatever its case, and c numbers only the files that are
                ' listed.
                If LCase(filename) <> "icat.mdb" Then
                    Dim extin As Integer = InStr(filename, ".")
                    If retdata > "" Then retdata = retdata + "~|"
                    filename = filename.Replace(vbNullChar, " ")
                    c = c + 1
                    ' Each line is the number, the name up to its first dot, and the file size in
                    ' bytes. A 2048-byte "A.mdb" listed first gives "1~_A~_2048".
                    retdata = retdata & Trim(Str(c)) & "~_" & Mid(filename, 1, extin - 1) & "~_" & file.Length
                End If
            Next
            GetCatalogListDX = retdata
            Exit Function

        Catch ex As Exception
            GetCatalogListDX = "!" + ex.Message
            Exit Function
        End Try
    End Function

    <WebMethod()> _
    Public Function GetFieldsDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim daoEngine As DAO.DBEngine = New DAO.DBEngineClass
        Dim retdata As String = ""
        Dim db1 As DAO.Database = Nothing
        Dim rs As DAO.Recordset = Nothing
        Try
            ' "." stands for BaseDirectory. Dotted names with no backslash follow the same
            ' dot-to-backslash rule as GetCatalogListDX, and an empty location falls back to a
            ' fixed folder.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For t = 1 To Len(DBLocation)
                    If Mid(DBLocation, t, 1) = "." Then Mid(DBLocation, t, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"
            ' The client sends "^" in place of "&" and "`" in place of "<". Both are restored in
            ' place before the SQL is used.
            For g = 1 To Len(SrchSQL)
                If Mid(SrchSQL, g, 1) = "^" Then Mid(SrchSQL, g, 1) = "&"
                If Mid(SrchSQL, g, 1) = "`" Then Mid(SrchSQL, g, 1) = "<"
            Next
            Dim pSrch As String
            ' The Jet file is opened through DAO, not exclusive and read-only, with the shared
            ' password.
            db1 = daoEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            ' The count query is the original text from "from " onward, cut before "order by".
            ' "select a from t where x=1 order by a" becomes "Select Count (*) from t where x=1".
            ' SQL without "from " gives a start of 0, which makes Mid throw, and the error is
            ' returned as "!" plus the message.
            Dim SrchStr As Integer = InStr(LCase(SrchSQL), "from ")
            Dim Order_by As Integer = InStr(LCase(SrchSQL), "order by")
            If Order_by > 0 Then
                pSrch = "Select Count (*) " & Mid(SrchSQL, SrchStr, Order_by - SrchStr - 1)
            Else
                pSrch = "Select Count (*) " & Mid(SrchSQL, SrchStr)
            End If
            rs = db1.OpenRecordset(pSrch)
            Dim reccount As String = 0
            If rs.RecordCount > 0 Then reccount = rs.Fields(0).Value
            rs.Close()
            ' DAO reports RecordCount only for the records visited so far, so moving to the last
            ' record makes the count complete.
            rs = db1.OpenRecordset(SrchSQL)
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast()
            End If
            Dim t1 As Integer = rs.Fields.Count
            Dim rl As Integer = rs.RecordCount
            Dim narry(t1) As String
            Dim narraySize(t1) As String
            Dim narraySize1(t1) As String
            Dim narray(2) As String
            Dim pos As Integer = 0
            Dim field As DAO.Field
            ' The reply is three lines joined by "~|": field names, DAO type codes and field
            ' sizes. Each line is prefixed by the count from the Count(*) query.
            narry(pos) = Trim(Str(reccount))
            For Each field In rs.Fields
                pos += 1
                narry(pos) = field.Name
            Next
            narray(0) = String.Join("~_", narry)
            pos = 0
            narraySize(pos) = Trim(Str(reccount))
            For Each field In rs.Fields
                pos += 1
                narraySize(pos) = Trim(field.Type)
            Next
            pos = 0
            narraySize1(pos) = Trim(Str(reccount))
            narray(1) = String.Join("~_", narraySize)
            For Each field In rs.Fields
                pos += 1
                narraySize1(pos) = Trim(field.Size)
            Next
            narray(2) = String.Join("~_", narraySize1)
            retdata = String.Join("~|", narray)
            rs.Close()
            db1.Close()
            GetFieldsDX = retdata
        Catch ex As Exception
            Dim retmessage As String = "!" + ex.Message
            ' Recordset and database are closed on the error path before "!" plus the message is
            ' returned.
            CloseQuietly(rs, db1)
            GetFieldsDX = retmessage
        End Try
    End Function

    <WebMethod()> _
    Public Function GetCDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal db As String) As DataSet
        Dim Dset As New DataSet
        Try
            Dim excmnd As New OleDbCommand
            ' An empty location is replaced before the "./" check. The remaining rules match those
            ' of GetCatalogListDX.
            If DBLocation = "" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For t = 1 To Len(DBLocation)
                    If Mid(DBLocation, t, 1) = "." Then Mid(DBLocation, t, 1) = "\"
                Next
            End If
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"
            ' This read opens Jet in Share Deny Write mode.
            Dim db_con As String = JetConnString(DBLocation & db, True)
            Dim db_accessConnection As New OleDbConnection(db_con)
            Dim StrSrch As String
            StrSrch = SrchSQL
            Dim db_accessDataAdapter As New OleDbDataAdapter(StrSrch, db_accessConnection)
            ' Fill opens and closes the connection itself, filling a table named by SrchTbl.
            db_accessDataAdapter.Fill(Dset, SrchTbl)
            db_accessConnection.Close()
            GetCDS = Dset
            Exit Function
        Catch loexc As Exception
            ' Failures are not thrown. The returned DataSet carries the first 50 characters of the
            ' error in DataSetName, so callers must check that name.
            Dset.DataSetName = Mid(loexc.Message, 1, 50)
            GetCDS = Dset
            Exit Function
        End Try
    End Function

    <WebMethod()> _
    Public Function UpdateCDX(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim db_accessConnection As OleDbConnection = Nothing
        Try
            Dim excmnd As New OleDbCommand
            ' Unlike GetCDS, the "./" form is resolved before an empty location defaults to
            ' BaseDirectory.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For y As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, y, 1) = "." Then Mid(DBLocation, y, 1) = "\"
                Next
            End If
            ' The database name and the SQL both have "^" turned back into "&", and the SQL also
            ' has "`" turned back into "<". This mirrors the encoding used by GetFieldsDX.
            For v As Integer = 1 To Len(db)
                If Mid(db, v, 1) = "^" Then Mid(db, v, 1) = "&"
            Next
            For y As Integer = 1 To Len(UpdateSQL)
                If Mid(UpdateSQL, y, 1) = "^" Then Mid(UpdateSQL, y, 1) = "&"
                If Mid(UpdateSQL, y, 1) = "`" Then Mid(UpdateSQL, y, 1) = "<"
            Next

            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"
            ' Writes open Jet without Share Deny Write.
            Dim db_con As String = JetConnString(DBLocation & db, False)
            db_accessConnection = New OleDbConnection(db_con)
            db_accessConnection.Open()
            Dim olecmnd1 As New OleDbCommand(UpdateSQL, db_accessConnection)
            ' A single non-query statement runs. The reply is "Success" or "!" plus the error
            ' message.
            olecmnd1.ExecuteNonQuery()
            db_accessConnection.Close()
            UpdateCDX = "Success"
            Exit Function
        Catch loexc As Exception
            If db_accessConnection IsNot Nothing Then db_accessConnection.Close()
            UpdateCDX = "!" + loexc.Message
            Exit Function
        End Try
    End Function

    <WebMethod()> _
    Public Function GetCData(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal SrchTbl As String, ByVal db As String, ByVal DBLocation As String) As DataSet
        Dim Dset As New DataSet
        Try
            Dim excmnd As New OleDbCommand
            If DBLocation = "" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For t = 1 To Len(DBLocation)
                    If Mid(DBLocation, t, 1) = "." Then Mid(DBLocation, t, 1) = "\"
                Next
            End If
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"
            Dim db_con As String = JetConnString(DBLocation & db, True)
            Dim db_accessConnection As New OleDbConnection(db_con)

            Dim reccount As Integer
            ' The count query goes into its own DataSet, so Tables(0) of Dset is always the main
            ' result. The count query must return at least one row, or Rows(0) throws.
            If CountSQL > "" Then
                Dim Dset1 As New DataSet
                Dim db_accessDataAdapter1 As New OleDbDataAdapter(CountSQL, db_accessConnection)
                db_accessDataAdapter1.Fill(Dset1, SrchTbl)
                reccount = Dset1.Tables(0).Rows(0).Item(0)
                db_accessConnection.Close()
            End If

            Dim StrSrch As String
            StrSrch = SrchSQL
            Dim db_accessDataAdapter As New OleDbDataAdapter(StrSrch, db_accessConnection)

            db_accessDataAdapter.Fill(Dset, SrchTbl)
            db_accessConnection.Close()

            ' Null cells in string-typed columns become a single space. Nulls in other column
            ' types are left as they are.
            For f = 0 To Dset.Tables(0).Columns.Count - 1
                For g = 0 To Dset.Tables(0).Rows.Count - 1
                    If IsDBNull(Dset.Tables(0).Rows(g).Item(f)) AndAlso Dset.Tables(0).Columns(f).DataType Is GetType(String) Then
                        Dset.Tables(0).Rows(g).Item(f) = " "
                    End If
                Next
            Next

            ' A positive count overwrites the "Make" column of the first row with Str(reccount),
            ' which adds a leading space, as in " 42". This needs a "Make" column and at least one
            ' row; otherwise the error surfaces through DataSetName.
            If reccount > 0 Then Dset.Tables(0).Rows(0).Item("Make") = Str(reccount)

            db_accessConnection.Close()

            GetCData = Dset

            Exit Function
        Catch loexc As Exception
            ' As in GetCDS, the first 50 characters of the error message travel back in
            ' DataSetName.
            Dset.DataSetName = Mid(loexc.Message, 1, 50)
            GetCData = Dset
            Exit Function
        End Try
    End Function

    ' The Jet connection string for a database file: the builder quotes a path that holds ' or ;
    Private Function JetConnString(ByVal file As String, ByVal shareDenyWrite As Boolean) As String
        Dim csb As New OleDbConnectionStringBuilder
        csb.Provider = "Microsoft.JET.OLEDB.4.0"
        csb.DataSource = file
        csb("Jet OLEDB:Database Password") = dbPwd
        ' Share Deny Write lets other connections read but not write while this one is open. Read
        ' methods pass True; UpdateCDX passes False.
        If shareDenyWrite Then csb("Mode") = "Share Deny Write"
        Return csb.ConnectionString
    End Function

End Class

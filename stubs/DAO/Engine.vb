' Stand-in for Microsoft DAO 3.6 (the COM library "DAO": DBEngine, Database, Recordset, Field, QueryDef,
' TableDefs/Indexes) as 002_TalviTo and 003_Online call it, over SQLite files through Mono.Data.Sqlite.
' A .Mdb file is an SQLite file; a DAO index X on table T is the SQLite index "T.X"; column types are the
' Jet names (BIT, BYTE, SHORT, LONG, COUNTER, CURRENCY, SINGLE, DOUBLE, DATETIME, TEXT(n), MEMO).
' Written from the callers (shared/notes/dao-api.md lists every member and call form).
'
' Engines and transactions: as in Jet, every DBEngine shares one workspace, here one per thread (the web host
' runs requests on several threads). The workspace keeps one connection per file; BeginTrans/CommitTrans/
' Rollback act on every file it holds, and a file opened inside a transaction joins it. A connection closes
' when its last Database closes outside a transaction.
Imports System.Collections.Generic
Imports System.IO
Imports Mono.Data.Sqlite

Namespace DAO

    ''' <summary>DAO field type codes. A class of constants, not an Enum: PDARequest.aspx.vb imports
    ''' DAO.DataTypeEnum, and an Enum would bring in System.Enum.Format over VB's Format.</summary>
    Public NotInheritable Class DataTypeEnum
        ''' <summary>
        ''' Only these ten type codes are defined here, while DAO's DataTypeEnum also has others
        ''' such as dbBinary, dbLongBinary and dbGUID.
        ''' </summary>
        Public Const dbBoolean As Integer = 1
        Public Const dbByte As Integer = 2
        Public Const dbInteger As Integer = 3
        Public Const dbLong As Integer = 4
        Public Const dbCurrency As Integer = 5
        Public Const dbSingle As Integer = 6
        Public Const dbDouble As Integer = 7
        Public Const dbDate As Integer = 8
        Public Const dbText As Integer = 10
        Public Const dbMemo As Integer = 12
    End Class

    ''' <summary>
    ''' Only dbOpenSnapshot is defined here, while DAO also has dbOpenTable, dbOpenDynaset,
    ''' dbOpenForwardOnly and dbOpenDynamic. OpenRecordset ignores its Type argument anyway.
    ''' </summary>
    Public Enum RecordsetTypeEnum
        dbOpenSnapshot = 4
    End Enum

    Public Class DBEngine

        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Options As Object = Nothing,
                                     Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Connect As Object = Nothing) As Database
            ' Exclusive, read-only and the ";pwd=" connect string have no meaning for an SQLite file.
            Return New Database(Workspace.Current.Open(Jet.MapPath(Name)), Name)
        End Function

        Public Sub BeginTrans()
            Workspace.Current.Trans("begin")
        End Sub

        ''' <summary>
        ''' The Option argument is ignored. In DAO, dbForceOSFlush makes the commit wait until the
        ''' data is flushed to disk.
        ''' </summary>
        Public Sub CommitTrans(Optional ByVal [Option] As Integer = 0)
            Workspace.Current.Trans("commit")
        End Sub

        Public Sub Rollback()
            Workspace.Current.Trans("rollback")
        End Sub
    End Class

    Public Class DBEngineClass
        Inherits DBEngine
    End Class

    ''' <summary>The files open on this thread, one connection each, and the depth of BeginTrans.</summary>
    Friend Class Workspace
        <ThreadStatic> Private Shared cur As Workspace
        Private ReadOnly files As New List(Of DbFile)
        Private depth As Integer

        Friend Shared ReadOnly Property Current As Workspace
            Get
                If cur Is Nothing Then cur = New Workspace
                Return cur
            End Get
        End Property

        Friend Function Open(ByVal path As String) As DbFile
            Dim f = files.Find(Function(x) x.Path = path)
            If f Is Nothing Then
                If Not File.Exists(path) Then Throw Jet.Err(3024, "Could not find file '" & path & "'.")
                f = New DbFile(path, Me)
                files.Add(f)
                For d = 1 To depth
                    f.Exec(TransSql("begin", d))
                Next
            End If
            f.Refs += 1
            Return f
        End Function

        Friend Sub Release(ByVal f As DbFile)
            f.Refs -= 1
            Sweep()
        End Sub

        Private Sub Sweep()
            If depth > 0 Then Return
            For Each f In files.FindAll(Function(x) x.Refs <= 0)
                f.Cn.Close()
                files.Remove(f)
            Next
        End Sub

        Friend Sub Trans(ByVal op As String)
            If op = "begin" Then
                depth += 1
            ElseIf depth = 0 Then
                Throw Jet.Err(3034, "You tried to commit or rollback a transaction without first beginning a transaction.")
            End If
            ' Files are taken in the order they were opened, so two threads lock them in the same order.
            For Each f In files
                If op = "rollback" Then
                    Try
                        f.Exec(TransSql(op, depth))
                        If depth > 1 Then f.Exec("RELEASE t" & depth)
                    Catch ex As SqliteException     ' SQLite may already have rolled back after an error
                    End Try
                Else
                    f.Exec(TransSql(op, depth))
                End If
            Next
            If op <> "begin" Then
                depth -= 1
                Sweep()
            End If
        End Sub

        Private Shared Function TransSql(ByVal op As String, ByVal d As Integer) As String
            Select Case op
                Case "begin" : Return If(d = 1, "BEGIN IMMEDIATE", "SAVEPOINT t" & d)
                Case "commit" : Return If(d = 1, "COMMIT", "RELEASE t" & d)
                Case Else : Return If(d = 1, "ROLLBACK", "ROLLBACK TO t" & d)
            End Select
        End Function
    End Class

    ''' <summary>One column as declared: DAO type code, size, AutoNumber, default value.</summary>
    Friend Class Col
        Friend Name As String, Type As Integer, Size As Integer, Counter As Boolean, Dflt As Object = DBNull.Value

        Friend Sub New(ByVal name As String, ByVal decl As String)
            Me.Name = name
            Dim d = If(decl, "").ToUpperInvariant().Trim()
            Dim n = 0
            Dim p = d.IndexOf("("c)
            If p >= 0 Then
                Integer.TryParse(d.Substring(p + 1).TrimEnd(")"c, " "c), n)
                d = d.Substring(0, p).Trim()
            End If
            Select Case d
                Case "BIT", "BOOLEAN", "YESNO", "LOGICAL" : Type = 1 : Size = 1
                Case "BYTE", "TINYINT" : Type = 2 : Size = 1
                Case "SHORT", "SMALLINT" : Type = 3 : Size = 2
                Case "LONG", "INT", "INTEGER" : Type = 4 : Size = 4
                Case "COUNTER", "AUTOINCREMENT" : Type = 4 : Size = 4 : Counter = True
                Case "CURRENCY", "MONEY" : Type = 5 : Size = 8
                Case "SINGLE", "REAL" : Type = 6 : Size = 4
                Case "DOUBLE", "FLOAT", "NUMERIC" : Type = 7 : Size = 8
                Case "DATETIME", "DATE" : Type = 8 : Size = 8
                Case "MEMO", "LONGTEXT" : Type = 12 : Size = 0
                Case "" : Type = 0                      ' an expression: typed from its values
                Case Else : Type = 10 : Size = If(n > 0, n, 255)
            End Select
        End Sub
    End Class

    ''' <summary>One SQLite file and its connection, shared by every Database opened on it in a workspace.</summary>
    Friend Class DbFile
        Friend ReadOnly Path As String, Cn As SqliteConnection, Ws As Workspace
        Friend Refs As Integer
        Private ReadOnly tables As New Dictionary(Of String, List(Of Col))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal p As String, ByVal w As Workspace)
            Path = p : Ws = w
            Cn = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = p, .Version = 3}.ConnectionString)
            Cn.Open()
            Exec("PRAGMA busy_timeout=30000")
        End Sub

        Friend Function Cmd(ByVal sql As String, ByVal args As IDictionary(Of String, Object)) As SqliteCommand
            Dim c = Cn.CreateCommand()
            c.CommandText = sql
            If args IsNot Nothing Then
                For Each a In args
                    c.Parameters.AddWithValue(a.Key, a.Value)
                Next
            End If
            Return c
        End Function

        Friend Function Exec(ByVal sql As String, Optional ByVal args As IDictionary(Of String, Object) = Nothing) As Integer
            Using c = Cmd(sql, args)
                Return c.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Scalar(ByVal sql As String, Optional ByVal args As IDictionary(Of String, Object) = Nothing) As Object
            Using c = Cmd(sql, args)
                Return c.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Runs a query; returns its rows as raw values and fills names and declared types.</summary>
        Friend Function Query(ByVal sql As String, ByVal args As IDictionary(Of String, Object),
                              ByVal names As List(Of String), ByVal decls As List(Of String)) As List(Of Object())
            Dim rows As New List(Of Object())
            Using c = Cmd(sql, args), r = c.ExecuteReader()
                If names IsNot Nothing Then
                    For i = 0 To r.FieldCount - 1
                        names.Add(r.GetName(i))
                        decls.Add(r.GetDataTypeName(i))
                    Next
                End If
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    For i = 0 To r.FieldCount - 1
                        If r.IsDBNull(i) Then
                            row(i) = DBNull.Value
                        Else
                            Try
                                row(i) = r.GetValue(i)
                            Catch ex As FormatException      ' a date not in the stored form
                                row(i) = r.GetString(i)
                            End Try
                        End If
                    Next
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Function

        ''' <summary>The real name of a table or view (any case), or Nothing.</summary>
        Friend Function TableName(ByVal name As String) As String
            Dim t = Scalar("SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE",
                           New Dictionary(Of String, Object) From {{"@n", Jet.Unbracket(name)}})
            Return If(t Is Nothing OrElse TypeOf t Is DBNull, Nothing, CStr(t))
        End Function

        ''' <summary>A table's columns (PRAGMA table_info), kept for the life of the connection.</summary>
        Friend Function Columns(ByVal table As String) As List(Of Col)
            Dim cols As List(Of Col) = Nothing
            If tables.TryGetValue(table, cols) Then Return cols
            cols = New List(Of Col)
            For Each r In Query("PRAGMA table_info([" & table & "])", Nothing, Nothing, Nothing)
                Dim c As New Col(CStr(r(1)), r(2) & "")
                If Not TypeOf r(4) Is DBNull Then c.Dflt = Jet.Literal(CStr(r(4)))
                cols.Add(c)
            Next
            tables(table) = cols
            Return cols
        End Function

        ''' <summary>The column names of the SQLite index "table.index", in index order.</summary>
        Friend Function IndexColumns(ByVal table As String, ByVal index As String) As List(Of String)
            Dim nm = Scalar("SELECT name FROM sqlite_master WHERE type = 'index' AND name = @n COLLATE NOCASE",
                            New Dictionary(Of String, Object) From {{"@n", table & "." & index}})
            If nm Is Nothing OrElse TypeOf nm Is DBNull Then Throw Jet.Err(3800, "'" & index & "' is not an index in this table.")
            Return Query("PRAGMA index_info([" & CStr(nm) & "])", Nothing, Nothing, Nothing).
                OrderBy(Function(r) CLng(r(0))).Select(Function(r) CStr(r(2))).ToList()
        End Function
    End Class

    Public Class Database
        Friend ReadOnly File As DbFile
        Private closed As Boolean
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal f As DbFile, ByVal path As String)
            File = f : Name = path
        End Sub

        ''' <summary>A table name gives a table-type recordset (Index/Seek); SQL gives an updatable dynaset.</summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing,
                                      Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            ' Type, Options and LockEdit are ignored, unlike DAO. So dbOpenSnapshot, dbReadOnly or
            ' dbForwardOnly still give the same recordset: a table name gives a table-type one and
            ' SQL an updatable dynaset.
            Dim oneWord = Not Name.Trim().Any(AddressOf Char.IsWhiteSpace)
            Dim t = If(oneWord, File.TableName(Name.Trim()), Nothing)
            If t IsNot Nothing Then Return New Recordset(Me, t)
            If oneWord Then Throw Jet.Err(3078, "The Microsoft Jet database engine cannot find the input table or query '" & Name & "'.  Make sure it exists and that its name is spelled correctly.")
            Return New Recordset(Me, Name, Nothing)
        End Function

        Public Function OpenTable(ByVal Name As String, Optional ByVal Options As Object = Nothing) As Recordset
            Return OpenRecordset(Name)
        End Function

        Public Function CreateDynaset(ByVal Source As String, Optional ByVal Options As Object = Nothing) As Recordset
            Return OpenRecordset(Source)
        End Function

        ''' <summary>
        ''' In DAO this gives a read-only snapshot. This stub returns the same updatable recordset
        ''' as OpenRecordset.
        ''' </summary>
        Public Function CreateSnapshot(ByVal Source As String, Optional ByVal Options As Object = Nothing) As Recordset
            Return OpenRecordset(Source)
        End Function

        ''' <summary>
        ''' Options are ignored, so dbFailOnError has no effect here. A failing statement always
        ''' raises the SqliteException from Exec instead of a Jet error.
        ''' </summary>
        Public Sub Execute(ByVal Query As String, Optional ByVal Options As Object = Nothing)
            Dim pars As New List(Of String)
            File.Exec(Jet.Translate(Query, pars))
        End Sub

        ''' <summary>
        ''' The name is ignored. In DAO a non-empty name saves the query in the database's
        ''' QueryDefs, while here every QueryDef is temporary and holds only its translated SQL.
        ''' </summary>
        Public Function CreateQueryDef(Optional ByVal Name As String = "", Optional ByVal SQLText As String = "") As QueryDef
            Return New QueryDef(Me, SQLText)
        End Function

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return New TableDefs(Me)
            End Get
        End Property

        Public Sub Close()
            If closed Then Return
            closed = True
            File.Ws.Release(File)
        End Sub
    End Class

    ''' <summary>A temporary query (CreateQueryDef("", sql)) with the parameters of its PARAMETERS header.</summary>
    Public Class QueryDef
        Private ReadOnly db As Database, sql As String
        Public ReadOnly Property Parameters As New Parameters

        Friend Sub New(ByVal d As Database, ByVal text As String)
            db = d
            Dim names As New List(Of String)
            sql = Jet.Translate(text, names)
            For Each n In names
                Parameters.List.Add(New Parameter With {.Name = n})
            Next
        End Sub

        Private Function Args() As Dictionary(Of String, Object)
            Dim a As New Dictionary(Of String, Object)
            For Each p In Parameters.List
                a("@" & p.Name) = Jet.ToDb(If(p.Value, DBNull.Value))
            Next
            Return a
        End Function

        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing,
                                      Optional ByVal LockEdit As Object = Nothing) As Recordset
            Return New Recordset(db, sql, Args(), True)
        End Function

        Public Sub Execute(Optional ByVal Options As Object = Nothing)
            db.File.Exec(sql, Args())
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Parameters
        Friend ReadOnly List As New List(Of Parameter)

        Default Public ReadOnly Property Item(ByVal Index As Object) As Parameter
            Get
                If TypeOf Index Is String Then
                    Dim p = List.Find(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If p Is Nothing Then Throw Jet.Err(3265, "Item not found in this collection.")
                    Return p
                End If
                Return List(CInt(Index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
    End Class

    Public Class Parameter
        Public Property Name As String
        Private v As Object

        Public Property Value As Object
            Get
                Return v
            End Get
            Set(ByVal value As Object)
                v = Jet.Unwrap(value)
            End Set
        End Property
    End Class

    Public Class TableDefs
        Private ReadOnly db As Database

        Friend Sub New(ByVal d As Database)
            db = d
        End Sub

        Default Public ReadOnly Property Item(ByVal Name As Object) As TableDef
            Get
                Dim t = db.File.TableName(CStr(Name))
                If t Is Nothing Then Throw Jet.Err(3265, "Item not found in this collection.")
                Return New TableDef(db, t)
            End Get
        End Property
    End Class

    Public Class TableDef
        Private ReadOnly db As Database
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal d As Database, ByVal t As String)
            db = d : Name = t
        End Sub

        Public ReadOnly Property Indexes As Indexes
            Get
                Return New Indexes(db, Name)
            End Get
        End Property
    End Class

    Public Class Indexes
        Private ReadOnly db As Database, table As String

        Friend Sub New(ByVal d As Database, ByVal t As String)
            db = d : table = t
        End Sub

        Default Public ReadOnly Property Item(ByVal Name As Object) As Index
            Get
                Dim cols = db.File.IndexColumns(table, CStr(Name))
                Return New Index(CStr(Name), New Fields(cols.Select(Function(c) New Field(c)).ToList()))
            End Get
        End Property
    End Class

    Public Class Index
        Public ReadOnly Property Name As String
        Public ReadOnly Property Fields As Fields

        Friend Sub New(ByVal n As String, ByVal f As Fields)
            Name = n : Fields = f
        End Sub
    End Class

End Namespace

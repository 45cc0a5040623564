' Stand-in for Microsoft SQL Server Compact (System.Data.SqlServerCe): the .sdf named by Data Source is an SQLite file
' (Mono.Data.Sqlite), its path mapped (\ to /, drive letter dropped, names matched without regard to case).
' Only what Online calls: SqlCeConnection(cs) State/Open/Close, SqlCeCommand(sql, cn) Parameters.AddWithValue,
' SqlCeDataAdapter(cmd) Fill(ds, table). SQL CE's "top (n)" becomes SQLite's "limit n"; @name parameters stay.
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Private ReadOnly source As String
        Private inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            source = b("Data Source")
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(inner Is Nothing, ConnectionState.Closed, inner.State)
            End Get
        End Property

        Public Sub Open()
            Db().Open()
        End Sub

        Public Sub Close()
            If inner IsNot Nothing Then inner.Close()
        End Sub

        Friend Function Db() As SqliteConnection
            If inner Is Nothing Then
                Dim f = MapPath(source)
                ' A missing file throws FileNotFoundException here, on Open or when Fill first
                ' builds a command. SQL Server Compact reports the same message as a
                ' SqlCeException instead, so code that catches only SqlCeException would not catch
                ' this one.
                If Not File.Exists(f) Then Throw New FileNotFoundException("The database file cannot be found. Check the path to the database. [ Data Source = " & source & " ]", f)
                inner = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = f}.ConnectionString)
            End If
            Return inner
        End Function

        ' \ to /, drive letter dropped, each name matched without regard to case
        Private Shared Function MapPath(ByVal p As String) As String
            p = Regex.Replace(p.Replace("\", "/"), "^[A-Za-z]:", "")
            Dim cur = If(p.StartsWith("/"), "/", "")
            For Each part In p.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim d = If(cur = "", ".", cur), hit = Path.Combine(cur, part)
                If Not File.Exists(hit) AndAlso Not Directory.Exists(hit) AndAlso Directory.Exists(d) Then
                    For Each e In Directory.GetFileSystemEntries(d)
                        If String.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase) Then hit = Path.Combine(cur, Path.GetFileName(e))
                    Next
                End If
                cur = hit
            Next
            Return cur
        End Function
    End Class

    Public Class SqlCeCommand
        Private ReadOnly sql As String, cn As SqlCeConnection
        Public ReadOnly Property Parameters As New SqlCeParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            sql = commandText
            cn = connection
        End Sub

        Friend Function Make() As SqliteCommand
            Dim c = New SqliteCommand(sql, cn.Db())
            Dim m = Regex.Match(sql, "\btop\s*\(\s*(\d+)\s*\)", RegexOptions.IgnoreCase)
            If m.Success Then c.CommandText = sql.Remove(m.Index, m.Length).Trim().TrimEnd(";"c) & " LIMIT " & m.Groups(1).Value
            For Each p In Parameters
                c.Parameters.AddWithValue(p.ParameterName, p.Value)
            Next
            Return c
        End Function
    End Class

    Public Class SqlCeParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    Public Class SqlCeParameterCollection
        Inherits Collections.ObjectModel.Collection(Of SqlCeParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqlCeParameter
            Dim p As New SqlCeParameter With {.ParameterName = parameterName, .Value = value}
            Add(p)
            Return p
        End Function
    End Class

    Public Class SqlCeDataAdapter
        Private ReadOnly cmd As SqlCeCommand

        Public Sub New(ByVal selectCommand As SqlCeCommand)
            cmd = selectCommand
        End Sub

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return New SqliteDataAdapter(cmd.Make()).Fill(dataSet, srcTable)
        End Function
    End Class

End Namespace

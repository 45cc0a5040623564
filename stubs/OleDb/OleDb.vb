' Stand-in for System.Data.OleDb (the .NET OLE DB provider), compiled into Online from source: VB binds these types
' before Mono's System.Data.OleDb, which throws "not implemented" and then ends the process from its finalizer.
' Only what Online calls: OleDbConnection(cs) Open/Close, OleDbCommand([sql, cn]) CommandText/Connection/Parameters/
' ExecuteNonQuery, OleDbDataAdapter(sql, cn) SelectCommand/Fill(ds, table), Parameters.AddWithValue,
' OleDbConnectionStringBuilder Provider/DataSource/Item/ConnectionString.
' Provider=Microsoft.Jet.OLEDB.4.0 (or ACE): the Data Source .mdb is an SQLite file (Mono.Data.Sqlite); its path is
' mapped (\ to /, drive letter dropped, names matched without regard to case) and the Jet SQL is translated
' (Like '*' to '%', Top n to Limit n, True/False to -1/0). Provider=SQLOLEDB: handed on to System.Data.SqlClient.
' ? parameters are bound by position in both.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String
        Private inner As DbConnection
        Friend IsJet As Boolean

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Sub Open()
            If Db().State <> ConnectionState.Open Then inner.Open()
        End Sub

        Public Sub Close()
            If inner IsNot Nothing Then inner.Close()
        End Sub

        Friend Function Db() As DbConnection
            If inner IsNot Nothing Then Return inner
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim prov As Object = Nothing, src As Object = Nothing
            b.TryGetValue("Provider", prov)
            If (prov & "").ToUpperInvariant().StartsWith("SQLOLEDB") Then
                b.Remove("Provider")
                b.Remove("Network Library") ' DBMSSOCN (TCP) is SqlClient's own way; Mono's rejects the keyword
                inner = New SqlClient.SqlConnection(b.ConnectionString)
            Else
                IsJet = True
                b.TryGetValue("Data Source", src)
                Dim f = MapPath(src & "")
                If Not File.Exists(f) Then Throw New FileNotFoundException("Could not find file '" & src & "'.", f)
                inner = New Mono.Data.Sqlite.SqliteConnection(New Mono.Data.Sqlite.SqliteConnectionStringBuilder With {.DataSource = f}.ConnectionString)
            End If
            Return inner
        End Function

        ' \ to /, drive letter dropped, each name matched without regard to case
        Friend Shared Function MapPath(ByVal p As String) As String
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

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Make().ExecuteNonQuery()
        End Function

        ' the provider's command: ? to @p1, @p2 ... (outside quoted text) and, for Jet, its SQL in SQLite's words
        Friend Function Make() As DbCommand
            Dim cn = Connection.Db(), c = cn.CreateCommand(), n = 0, lim = ""
            Dim parts = CommandText.Trim().TrimEnd(";"c).Split("'"c)
            For i = 0 To parts.Length - 1
                If i Mod 2 = 1 Then
                    If Connection.IsJet AndAlso Regex.IsMatch(parts(i - 1), "\blike\s*$", RegexOptions.IgnoreCase) Then parts(i) = parts(i).Replace("*", "%")
                    Continue For
                End If
                Dim s = parts(i), q = s.IndexOf("?")
                Do While q >= 0
                    n += 1
                    s = s.Substring(0, q) & "@p" & n & s.Substring(q + 1)
                    q = s.IndexOf("?")
                Loop
                If Connection.IsJet Then
                    s = Regex.Replace(s, "\bTrue\b", "-1", RegexOptions.IgnoreCase)
                    s = Regex.Replace(s, "\bFalse\b", "0", RegexOptions.IgnoreCase)
                    Dim m = Regex.Match(s, "\btop\s+(\d+)\s", RegexOptions.IgnoreCase)
                    If m.Success Then lim = " LIMIT " & m.Groups(1).Value : s = s.Remove(m.Index, m.Length)
                End If
                parts(i) = s
            Next
            c.CommandText = String.Join("'", parts) & lim
            For k = 0 To Parameters.Count - 1
                Dim p = c.CreateParameter()
                p.ParameterName = "@p" & (k + 1)
                p.Value = Parameters(k).Value
                c.Parameters.Add(p)
            Next
            Return c
        End Function
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits Collections.ObjectModel.Collection(Of OleDbParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim p As New OleDbParameter With {.ParameterName = parameterName, .Value = value}
            Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim a As New Adapter With {.SelectCommand = SelectCommand.Make()}
            Return a.Fill(dataSet, srcTable)
        End Function

        Private Class Adapter
            Inherits DbDataAdapter
        End Class
    End Class

    ' the connection string builder: Provider and Data Source set as properties, other keywords by name
    Public Class OleDbConnectionStringBuilder
        Inherits DbConnectionStringBuilder

        Public WriteOnly Property Provider As String
            Set(ByVal value As String)
                Me("Provider") = value
            End Set
        End Property

        Public WriteOnly Property DataSource As String
            Set(ByVal value As String)
                Me("Data Source") = value
            End Set
        End Property
    End Class

End Namespace

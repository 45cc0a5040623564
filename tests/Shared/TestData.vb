Imports System.Diagnostics
Imports System.IO

' A fresh data folder made from the schema files, and sqlite3 to seed and read it back.
Public Module TestData

    Public ReadOnly Root As String = FindRoot()

    Private Function FindRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(d, "Enterprise.slnx"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function

    Public Function NewDataFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "enterprise-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each f As String In Directory.GetFiles(Path.Combine(Root, "002_TalviTo", "src", "Schema"), "*.sql")
            Sqlite(folder, Path.GetFileNameWithoutExtension(f), File.ReadAllText(f))
        Next
        Return folder
    End Function

    ' The folder moved under a name with an apostrophe and a semicolon, which a connection string must quote
    Public Function Renamed(folder As String) As String
        Directory.Move(folder, folder & " O'Neill;Shop")
        Return folder & " O'Neill;Shop"
    End Function

    ' Runs SQL on one database of the folder and gives the rows back, columns split by "|".
    Public Function Sqlite(folder As String, db As String, sql As String) As String
        Dim p As New ProcessStartInfo("sqlite3", """" & Path.Combine(folder, db) & """")
        p.RedirectStandardInput = True : p.RedirectStandardOutput = True : p.RedirectStandardError = True
        p.UseShellExecute = False
        Using proc As Process = Process.Start(p)
            proc.StandardInput.Write(sql)
            proc.StandardInput.Close()
            Dim output As String = proc.StandardOutput.ReadToEnd()
            Dim errors As String = proc.StandardError.ReadToEnd()
            proc.WaitForExit()
            If errors <> "" Then Throw New Exception(errors)
            Return output.TrimEnd()
        End Using
    End Function

    ' Turns a dx in the readable form used by the tests ("|" between columns, newline between rows,
    ' a blank line between tables) into the wire form (~_ ~| ~~).
    Public Function Dx(text As String) As String
        Dim tables = text.Replace(vbCr, "").Trim().Split(New String() {vbLf & vbLf}, StringSplitOptions.None)
        Return String.Join("~~", tables.Select(Function(t) String.Join("~|", t.Split(vbLf).Select(Function(r) r.Replace("|", "~_")))))
    End Function

End Module

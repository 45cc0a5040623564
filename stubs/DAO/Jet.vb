' Stand-in for Microsoft DAO 3.6 (see Engine.vb): Jet paths, errors, value conversions and the small
' Jet SQL to SQLite text translator (only the forms the code sends: LIKE with * and ?, Delete *, PARAMETERS,
' True/False, TOP n, unbracketed Desc and names starting with a digit).
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace DAO

    Friend Module Jet

        Friend Function Err(ByVal number As Integer, ByVal message As String) As Exception
            Dim e As New Runtime.InteropServices.COMException(message, &H800A0000 Or number)
            e.Source = "DAO.Database"
            Return e
        End Function

        ''' <summary>A Windows path to this file system: \ to /, drive letter dropped, names matched without case.</summary>
        Friend Function MapPath(ByVal p As String) As String
            p = p.Trim().Replace("\"c, "/"c)
            If p.Length >= 2 AndAlso p(1) = ":"c Then p = p.Substring(2)
            Dim cur = If(p.StartsWith("/"), "/", Directory.GetCurrentDirectory())
            For Each part In p.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim nxt = Path.Combine(cur, part)
                If Not File.Exists(nxt) AndAlso Not Directory.Exists(nxt) AndAlso Directory.Exists(cur) Then
                    Dim hit = Directory.GetFileSystemEntries(cur).FirstOrDefault(
                        Function(e) String.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase))
                    If hit IsNot Nothing Then nxt = hit
                End If
                cur = nxt
            Next
            Return cur
        End Function

        Friend Function Unbracket(ByVal s As String) As String
            Return s.Trim().TrimStart("["c).TrimEnd("]"c)
        End Function

        ''' <summary>A column default from PRAGMA table_info: a quoted string or a number; anything else is Null.</summary>
        Friend Function Literal(ByVal s As String) As Object
            s = s.Trim().Trim("("c, ")"c)
            If s.StartsWith("'") Then Return s.Substring(1, s.Length - 2).Replace("''", "'")
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            If s.Equals("TRUE", StringComparison.OrdinalIgnoreCase) Then Return -1
            If s.Equals("FALSE", StringComparison.OrdinalIgnoreCase) Then Return 0
            Return DBNull.Value
        End Function

        ''' <summary>A value given to DAO: a Field stands for its value; Nothing is Null.</summary>
        Friend Function Unwrap(ByVal v As Object) As Object
            While TypeOf v Is Field
                v = DirectCast(v, Field).Value
            End While
            Return If(v, DBNull.Value)
        End Function

        ''' <summary>A value as a field of DAO type t holds it (Jet's conversions; an impossible one fails).</summary>
        Friend Function ToJet(ByVal v As Object, ByVal t As Integer) As Object
            v = Unwrap(v)
            If TypeOf v Is DBNull Then Return v
            Try
                Select Case t
                    Case 1 : Return CBool(v)
                    Case 2 : Return CByte(v)
                    Case 3 : Return CShort(v)
                    Case 4 : Return CInt(v)
                    Case 5 : Return CDec(v)
                    Case 6 : Return CSng(v)
                    Case 7 : Return CDbl(v)
                    Case 8 : Return If(TypeOf v Is String, ParseDate(CStr(v)), If(IsNumeric(v), Date.FromOADate(CDbl(v)), CDate(v)))
                    Case 10, 12 : Return CStr(v)
                    Case Else : Return v
                End Select
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                Throw Err(3421, "Data type conversion error.")
            End Try
        End Function

        ''' <summary>Dates as stored, as the code writes them (dd/MM/yyyy in the current culture, dd/MMM/yyyy).</summary>
        Friend Function ParseDate(ByVal s As String) As Date
            Dim d As Date
            s = s.Trim()
            If Date.TryParseExact(s, {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d
            If Date.TryParseExact(s, {"d/MMM/yyyy", "d/MM/yyyy", "d/M/yyyy", "d/MMM/yyyy HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return CDate(s)
        End Function

        ''' <summary>A value as SQLite stores it: Yes/No as -1/0, dates as 'yyyy-MM-dd HH:mm:ss'.</summary>
        Friend Function ToDb(ByVal v As Object) As Object
            v = Unwrap(v)
            If TypeOf v Is Boolean Then Return If(CBool(v), -1L, 0L)
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
            Return v
        End Function

        Private ReadOnly Literals As New Regex("'(?:[^']|'')*'|[^']+")

        ''' <summary>Jet SQL to SQLite. Parameter names from a PARAMETERS header go to pars and become @name.</summary>
        Friend Function Translate(ByVal sql As String, ByVal pars As List(Of String)) As String
            Dim s = sql.Trim()
            Dim m = Regex.Match(s, "^PARAMETERS\s+(.*?);", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                For Each p In m.Groups(1).Value.Split(","c)
                    Dim n = Regex.Match(p.Trim(), "^\[([^\]]+)\]|^(\S+)")
                    pars.Add(If(n.Groups(1).Success, n.Groups(1).Value, n.Groups(2).Value))
                Next
                s = s.Substring(m.Length)
            End If
            Dim sb As New StringBuilder, top As String = Nothing
            For Each seg As Match In Literals.Matches(s)
                Dim t = seg.Value
                If t.StartsWith("'") Then
                    If Regex.IsMatch(sb.ToString(), "\bLIKE\s*$", RegexOptions.IgnoreCase) Then t = LikePattern(t)
                Else
                    t = Regex.Replace(t, "\bDELETE\s+\*\s*FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
                    t = Regex.Replace(t, "(?<![\[\w.])True\b", "-1", RegexOptions.IgnoreCase)
                    t = Regex.Replace(t, "(?<![\[\w.])False\b", "0", RegexOptions.IgnoreCase)
                    Dim tp = Regex.Match(t, "\bTOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
                    If tp.Success Then
                        top = tp.Groups(1).Value
                        t = t.Remove(tp.Index, tp.Length)
                    End If
                    ' Desc as a column name (not after a sort expression), and names such as 120Days.
                    t = Regex.Replace(t, "(?<=(^|[,(=]|\bSELECT|\bWHERE|\bAND|\bOR|\bBY|\bSET|\bNOT)\s*)Desc\b", "[Desc]", RegexOptions.IgnoreCase)
                    t = Regex.Replace(t, "(?<![\[\w.])(\d+[A-DF-Za-df-z_]\w*)", "[$1]")
                    For Each p In pars
                        t = Regex.Replace(t, "\[" & Regex.Escape(p) & "\]|(?<![\w@\[])" & Regex.Escape(p) & "\b", "@" & p, RegexOptions.IgnoreCase)
                    Next
                End If
                sb.Append(t)
            Next
            Dim r = sb.ToString().Trim().TrimEnd(";"c)
            If top IsNot Nothing Then r &= " LIMIT " & top
            Return r
        End Function

        ''' <summary>A Jet LIKE pattern literal: * and ? are wildcards, % and _ are plain characters.</summary>
        Private Function LikePattern(ByVal lit As String) As String
            Dim sb As New StringBuilder("'")
            For Each c In lit.Substring(1, lit.Length - 2)
                Select Case c
                    Case "*"c : sb.Append("%")
                    Case "?"c : sb.Append("_")
                    Case "%"c, "_"c, "\"c : sb.Append("\").Append(c)
                    Case Else : sb.Append(c)
                End Select
            Next
            Return sb.Append("' ESCAPE '\'").ToString()
        End Function
    End Module

End Namespace

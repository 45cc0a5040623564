Imports System.Web.Services
Imports System.Web.Services.Protocols

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Runs the caller's SQL against an Access file and returns the rows as XML: &lt;Data&gt;
    ''' holding one &lt;Record&gt; per row, with one element per field named after the column. It
    ''' returns an empty string when there are no rows, or "!" plus the error text. Values are
    ''' cleaned by type before escaping: Null or blank becomes one space, dates become dd/MM/yyyy,
    ''' and currency or single values get two decimals, e.g. 12.5 gives "12.50" and 0.5 gives ".50".
    ''' </summary>
    <WebMethod()> _
    Public Function GetXMLData(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim Res As String
        Dim dbEng As New DAO.DBEngine
        Dim XMLhdr As String = ""
        Dim dbs As DAO.Database = Nothing
        Dim rst As DAO.Recordset = Nothing
        Try
            ' The location is normalised as in UpdateDX, with two additions: "." alone means the
            ' base directory, and a trailing backslash is ensured so db can be appended directly.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ' The caller's "^" and backtick are turned back into "&" and "<".
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")
            ' Only this method defaults db to velvatix.mdb, and it opens the file writable, unlike
            ' GetDSX and GetPDX.
            If db = "" Then db = "velvatix.mdb"
            dbs = dbEng.OpenDatabase(DBLocation & db, False, False, ";pwd=" & dbPwd)
            ' The count query reuses the text from the first "from " up to just before "order by".
            ' For "Select a from T order by a" that is positions 10 to 15, giving "Select Count
            ' (*) from T". InStr takes the first occurrence anywhere in the text.
            Dim fromStart As Integer = InStr(LCase(SrchSQL), "from ")
            Dim orderBySt As Integer = InStr(LCase(SrchSQL), "order by")
            Dim getCntSQL As String
            If orderBySt > 0 Then getCntSQL = "Select Count (*) " & Mid(SrchSQL, fromStart, orderBySt - fromStart - 1) Else getCntSQL = "Select Count (*) " & Mid(SrchSQL, fromStart)
            rst = dbs.OpenRecordset(getCntSQL)
            Dim rstCnt As String = 0

            If rst.RecordCount > 0 Then rstCnt = rst(0).Value
            rst.Close()
            rst = dbs.OpenRecordset(SrchSQL)
            ' MoveLast fills in RecordCount, which for a DAO dynaset otherwise counts only the
            ' rows visited so far.
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                rst.MoveLast(0)
            End If
            Dim flCnt As Integer = rst.Fields.Count
            Dim recCnt As Integer = rst.RecordCount
            Dim row(flCnt) As String
            Dim rows(recCnt) As String
            Dim indx As Integer = 0
            Dim r As Integer
            Dim f As DAO.Field
            Dim spstr As String
            row(indx) = Trim(Str(rstCnt))
            r = 0
            XMLhdr = ""
            spstr = ""
            If rst.RecordCount > 0 Then
                spstr = "<Data>"
                rst.MoveFirst()
                Do While Not rst.EOF
                    r = r + 1
                    indx = 0
                    spstr += "<Record>" & XMLhdr
                    row(indx) = Trim(Str(r))
                    For Each f In rst.Fields
                        indx = indx + 1
                        ' Null, blank and values starting with Chr(0) all become a single space,
                        ' so an element is never empty.
                        If rst.Fields(f.Name).Value Is System.DBNull.Value Then
                            row(indx) = " "
                        Else
                            row(indx) = Trim(rst.Fields(f.Name).Value & "")
                            If Trim(rst.Fields(f.Name).Value & "") = "" Or Asc(rst.Fields(f.Name).Value & " ") = 0 Then row(indx) = " "
                        End If
                        ' The type checks then replace that text: a date column value that IsDate
                        ' rejects becomes a space, and a Null single or currency value becomes
                        ' "0.00".
                        If rst.Fields(f.Name).Type = DAO.DataTypeEnum.dbDate Then
                            If IsDate(rst.Fields(f.Name).Value) Then
                                row(indx) = Format(rst.Fields(f.Name).Value, "dd/MM/yyyy")
                            Else
                                row(indx) = " "
                            End If
                        ElseIf rst.Fields(f.Name).Type = (DAO.DataTypeEnum.dbByte Or
                                 DAO.DataTypeEnum.dbInteger Or DAO.DataTypeEnum.dbLong) Then
                            If rst.Fields(f.Name).Value Is System.DBNull.Value Then
                                row(indx) = "0"
                            Else
                                row(indx) = Format(Val(rst.Fields(f.Name).Value), "########0")
                            End If
                        ElseIf rst.Fields(f.Name).Type = (DAO.DataTypeEnum.dbSingle) Then
                            If rst.Fields(f.Name).Value Is System.DBNull.Value Then
                                row(indx) = "0.00"
                            Else
                                row(indx) = Format(Val(rst.Fields(f.Name).Value), "#########.#0")
                            End If
                        ElseIf rst.Fields(f.Name).Type = (DAO.DataTypeEnum.dbLong) Then
                            If rst.Fields(f.Name).Value Is System.DBNull.Value Then
                                row(indx) = "0"
                            Else
                                row(indx) = Format(Val(rst.Fields(f.Name).Value), "########0")
                            End If
                        ElseIf rst.Fields(f.Name).Type = (DAO.DataTypeEnum.dbCurrency) Then
                            If rst.Fields(f.Name).Value Is System.DBNull.Value Then
                                row(indx) = "0.00"
                            Else
                                row(indx) = Format(Val(rst.Fields(f.Name).Value), "#########.#0")
                            End If
                        End If

                        ' Embedded Chr(0) is replaced, and the value is escaped with
                        ' SecurityElement.Escape, so &, <, >, quotes and apostrophes in data do
                        ' not break the XML.
                        row(indx) = row(indx).Replace(Chr(0), " ")
                        spstr += "<" & f.Name & ">" & System.Security.SecurityElement.Escape(row(indx)) & "</" & f.Name & ">"
                    Next
                    spstr += XMLhdr & "</Record>" & XMLhdr
                    rst.MoveNext()
                Loop
                spstr += "</Data>"
            End If
            rst.Close()
            dbs.Close()
            Res = spstr
        Catch ex As Exception
            Dim errStr As String = "!" & ex.Message
            CloseQuietly(rst, dbs)
            Res = errStr
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Returns the query result as delimited text: records are joined by "~|" and fields by "~_".
    ''' Record 0 is "RecordCount" plus the column names, record 1 is the row count plus each
    ''' column's DAO type number, and each data record starts with its 1-based row number. An empty
    ''' SrchSQL runs a built-in query of the first 500 customers from c:\pbsvb\velvatix.mdb. No
    ''' return type is declared, so the result is typed Object.
    ''' </summary>
    <WebMethod()> _
    Public Function GetDSX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String)
        Dim dbEng As New DAO.DBEngine, XMLhdr As String = ""
        If SrchSQL = "" Then '' default test 
            SrchSQL = "Select top 500 CustCode,Name,Address1,Address2 from Customer Order By CustCode"
            DBLocation = "c:\pbsvb"
            db = "velvatix.mdb"
        End If
        Try
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")

            ' The third argument opens the file read-only.
            Dim dbs As DAO.Database = dbEng.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            Dim hasRecs As Long = 0
            Dim fromStart As Integer = InStr(LCase(SrchSQL), "from ")
            Dim orderBySt As Integer = InStr(LCase(SrchSQL), "order by")
            Dim getCntSQL As String
            If orderBySt > 0 Then getCntSQL = "Select Count (*) " & Mid(SrchSQL, fromStart, orderBySt - fromStart - 1) Else getCntSQL = "Select Count (*) " & Mid(SrchSQL, fromStart)
            Dim rst As DAO.Recordset = dbs.OpenRecordset(getCntSQL)
            ' The derived count decides the branch: zero rows gives "!Not Found...", which starts
            ' with "!" like an error, so callers see an empty result the same way as a failure.
            If rst.RecordCount > 0 Then hasRecs = rst(0).Value
            If hasRecs > 0 Then
                rst.Close()
                rst = dbs.OpenRecordset(SrchSQL)
                rst.MoveFirst()
                rst.MoveLast(0)
                If hasRecs = 0 Then hasRecs = rst.RecordCount
                rst.MoveFirst()

                Dim flCnt As Integer = rst.Fields.Count
                Dim recCnt As Integer = rst.RecordCount
                Dim row(flCnt) As String
                ' rows has recCnt + 2 slots: the two header records plus one per data row, with
                ' row r stored at r + 1.
                Dim rows(recCnt + 1) As String
                Dim indx As Integer = 0
                Dim r As Integer
                Dim f As DAO.Field

                indx = 0
                row(indx) = "RecordCount"
                For Each f In rst.Fields
                    indx = indx + 1
                    row(indx) = f.Name
                Next
                rows(0) = String.Join("~_", row)
                indx = 0
                row(indx) = Trim(Str(hasRecs))
                For Each f In rst.Fields
                    indx = indx + 1
                    row(indx) = rst.Fields(f.Name).Type
                Next
                rows(1) = String.Join("~_", row)

                r = 0
                rst.MoveFirst()
                Do While Not rst.EOF
                    r = r + 1
                    indx = 0
                    row(indx) = Trim(Str(r))
                    For Each f In rst.Fields
                        indx = indx + 1
                        ' Values are copied unformatted, with Null giving an empty string; Chr(0)
                        ' anywhere in the joined result is replaced by a space afterwards.
                        row(indx) = rst.Fields(f.Name).Value & ""
                    Next
                    rows(r + 1) = String.Join("~_", row)
                    rst.MoveNext()
                Loop
                XMLhdr = String.Join("~|", rows)
                XMLhdr = XMLhdr.Replace(Chr(0), " ")
            Else
                XMLhdr = "!Not Found..."
            End If
            rst.Close()
            dbs.Close()
            Return XMLhdr
        Catch ex As Exception
            Dim errStr As String = "!" & ex.Message
            Return errStr
        End Try
    End Function

    ''' <summary>
    ''' Returns the query result in the same "~|" and "~_" layout as GetDSX, but with a single
    ''' header record holding the count and column names. Values are formatted, and an extra PicYN
    ''' column is added when the first column is Part or CustCode. With no rows the result is an
    ''' empty string, not the header.
    ''' </summary>
    <WebMethod()>
    Public Function GetPDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim fldType As Integer
        Dim dbEng As New DAO.DBEngine, XMLhdr As String = ""
        Dim dbs As DAO.Database = Nothing
        Dim rst As DAO.Recordset = Nothing
        Try
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For c = 1 To Len(DBLocation)
                    If Mid(DBLocation, c, 1) = "." Then Mid(DBLocation, c, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            For c = 1 To Len(SrchSQL)
                If Mid(SrchSQL, c, 1) = "^" Then Mid(SrchSQL, c, 1) = "&"
                If Mid(SrchSQL, c, 1) = "`" Then Mid(SrchSQL, c, 1) = "<"
            Next
            ' db has no default here, and the file opens read-only.
            dbs = dbEng.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            Dim fromStart As Integer = InStr(LCase(SrchSQL), "from ")
            Dim orderBySt As Integer = InStr(LCase(SrchSQL), "order by")
            Dim getCntSQL As String
            If orderBySt > 0 Then getCntSQL = "Select Count (*) " & Mid(SrchSQL, fromStart, orderBySt - fromStart - 1) Else getCntSQL = "Select Count (*) " & Mid(SrchSQL, fromStart)
            rst = dbs.OpenRecordset(getCntSQL)
            Dim rstCnt As String = 0
            If rst.RecordCount > 0 Then rstCnt = rst(0).Value
            rst.Close()
            rst = dbs.OpenRecordset(SrchSQL)
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                rst.MoveLast(0)
            End If
            Dim flCnt As Integer = rst.Fields.Count
            Dim recCnt As Integer = rst.RecordCount
            ' row has room for the leading number, every field and the optional PicYN column; rows
            ' holds the header at 0 and data row r at index r.
            Dim row(flCnt + 1) As String
            Dim rows(recCnt) As String
            Dim indx As Integer = 0
            Dim r As Integer
            Dim f As DAO.Field
            row(indx) = Trim(Str(rstCnt))
            For Each f In rst.Fields
                indx = indx + 1
                row(indx) = f.Name
            Next
            Dim picY As Boolean = False
            Dim picR As Boolean = False
            ' PicYN is added only when the first selected column is Part or CustCode, compared
            ' case-insensitively; each row then reports whether a matching .jpg exists in the pics
            ' folder under the base directory.
            If LCase(row(1)) = "part" Then
                indx = indx + 1
                row(indx) = "PicYN"
                picY = True
            End If
            If LCase(row(1)) = "custcode" Then
                indx = indx + 1
                row(indx) = "PicYN"
                picR = True
            End If
            rows(0) = String.Join("~_", row)
            r = 0
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                Do While Not rst.EOF
                    r = r + 1
                    indx = 0
                    row(indx) = Trim(Str(r))
                    For Each f In rst.Fields
                        indx = indx + 1
                        fldType = rst.Fields(f.Name).Type
                        ' Values are formatted by DAO type number: type 1 becomes "-1" or "0",
                        ' type 8 becomes dd/MM/yy or empty when not a date, and types 3 to 7 show
                        ' "0" for zero or Null. Anything else is trimmed text.
                        If fldType = 1 Then
                            If rst.Fields(f.Name).Value = True Or rst.Fields(f.Name).Value = -1 Then
                                row(indx) = "-1"
                            Else
                                row(indx) = "0"
                            End If
                        ElseIf fldType = 8 Then
                            If IsDate(rst.Fields(f.Name).Value) Then
                                row(indx) = Format(rst.Fields(f.Name).Value, "dd/MM/yy")
                            Else
                                row(indx) = ""
                            End If
                        ElseIf fldType > 2 And fldType < 8 Then
                            row(indx) = Trim(rst.Fields(f.Name).Value & "")
                            If Val(rst.Fields(f.Name).Value & "") = 0 Then
                                row(indx) = "0"
                            End If
                        Else
                            row(indx) = Trim(rst.Fields(f.Name).Value & "")
                            ' In text values "_" becomes "-" and "|" becomes ":", so no value can
                            ' contain the "~_" or "~|" separators; Chr(0) becomes a space. For
                            ' example, "A_B|C" is sent as "A-B:C".
                            If InStr(row(indx), "_") > 0 Or InStr(row(indx), Chr(0)) > 0 Or InStr(row(indx), "|") > 0 Then
                                For c = 1 To Len(row(indx))
                                    If Mid(row(indx), c, 1) = "_" Then Mid(row(indx), c, 1) = "-"
                                    If Mid(row(indx), c, 1) = "|" Then Mid(row(indx), c, 1) = ":"
                                    If Mid(row(indx), c, 1) = Chr(0) Then Mid(row(indx), c, 1) = " "
                                Next
                            End If
                        End If
                    Next
                    If picY Then '' part
                        indx = indx + 1
                        ' Dir returns the file name when the picture exists and an empty string
                        ' otherwise, which sets Y or N.
                        If Dir(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(rst.Fields("Part").Value) & ".jpg") > "" Then
                            row(indx) = "Y"
                        Else
                            row(indx) = "N"
                        End If
                    End If
                    If picR Then ' custcode
                        indx = indx + 1
                        If Dir(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(rst.Fields("CustCode").Value) & ".jpg") > "" Then
                            row(indx) = "Y"
                        Else
                            row(indx) = "N"
                        End If
                    End If
                    rows(r) = String.Join("~_", row)
                    rst.MoveNext()
                Loop
                XMLhdr = String.Join("~|", rows)
            End If
            rst.Close()
            dbs.Close()
            GetPDX = XMLhdr
        Catch ex As Exception
            Dim errStr As String = "!" & ex.Message
            ' On error, whatever recordset and database are open go to CloseQuietly, and "!" plus
            ' the message is returned.
            CloseQuietly(rst, dbs)
            GetPDX = errStr
        End Try
    End Function

End Class

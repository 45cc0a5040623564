Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DAO
Imports DAO.DataTypeEnum
Imports System.Data.SqlServerCe

Imports Microsoft.Win32

''' <summary>
''' Answers a request by running the SQL passed in the query string against a DAO (Jet) database and
''' writing the rows back as one delimited string. Fields are joined with "~_" and rows with "~|".
''' Row 0 is a header that starts with the total match count and then gives the field names. Each
''' later row starts with its 1-based row number.
''' </summary>
Public Class PDARequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The query-string values are read by position, not by key: 0 is the SQL, 1 is the folder, 2
    ''' is the database file name and 3 is an optional area. An empty area sends the work to GetDX.
    ''' Any other area goes to GetLDX, which replaces stock quantities with per-area figures.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.ContentType = "text/xml"
        Dim lang As String
        Dim db As String
        Dim SrchSQL, DBLocation, area As String
        If Request.QueryString.Count > 2 Then
            SrchSQL = Request.QueryString(0)
            DBLocation = Request.QueryString(1)
            db = Request.QueryString(2)
            If Request.QueryString.Count > 3 Then area = Request.QueryString(3) Else area = ""
        Else
            ' This fixed query and database are used whenever fewer than three values arrive.
            ' Because area is then set, a bare request always goes through GetLDX.
            SrchSQL = "Select top 20 UID,Part,BarCode,Descr,Location,InStkQty,STUpdated from Product where (Part Like '1090*' or BarCode = 'spp') Order By Part"
            DBLocation = "c:\pbsvb"
            db = "Velvatix.mdb"
            area = "NSW"

        End If
        If area = "" Then
            lang = GetDX(SrchSQL, DBLocation, db, area)
        Else
            lang = GetLDX(SrchSQL, DBLocation, db, area)
        End If
        ' The body is either the delimited result, an empty string when nothing matched, or an
        ' error message prefixed with "!". A successful result begins with a digit, so callers can
        ' tell the cases apart by the first character.
        Response.Write(lang)
    End Sub

    ''' <summary>
    ''' Opens the database read-only (the third OpenDatabase argument) and builds the delimited
    ''' string described on the class. The count query and the data query run separately. The count
    ''' in the header can therefore differ from the number of rows sent back.
    ''' </summary>
    Function GetDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal area As String) As String
        Dim wrkspce As DAO.DBEngine
        wrkspce = New DAO.DBEngineClass
        Dim RetLang As String = ""
        Dim LnSufix As String = ""
        Dim LangTbl As DAO.Recordset
        Dim i As Integer
        Dim p1 As Integer
        Dim p2 As Integer
        Dim Dbs As DAO.Database
        Dim Col() As String
        Dim sql As String
        Dim RowData() As String
        Dim x As Integer
        Dim fld As Field
        Dim j As Integer
        Dim rowCount As String

        Try
            ' Folder rules: "." means the application's base folder. A value with no backslash is
            ' read as a dotted path, so "data.sub" becomes "data\sub\", and "data" (no dot)
            ' becomes "\data\". An empty value gets the fixed default folder, and a trailing
            ' backslash is always ensured.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory()
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ' Callers send "&" as "^" and "<" as "`", since a raw "&" would split the URL's query
            ' string; both are restored here before the SQL runs.
            SrchSQL = SrchSQL.Replace("^", "&")

            SrchSQL = SrchSQL.Replace("`", "<")
            Dbs = wrkspce.OpenDatabase(DBLocation & db, , True)
            ' The count query reuses the text from the first "from " up to just before "order by".
            ' With "Select top 20 a from T where x Order By a" this gives "Select Count (*) from T
            ' where x", so the count ignores "top 20". If the SQL has no "from ", p1 is 0, Mid
            ' throws, and the caller gets the "!" error text.
            p1 = InStr(LCase(SrchSQL), "from ")
            p2 = InStr(LCase(SrchSQL), "order by")

            If p2 > 0 Then
                sql = "Select Count (*) " & Mid(SrchSQL, p1, p2 - p1 - 1)
            Else
                sql = "Select Count (*) " & Mid(SrchSQL, p1)
            End If
            LangTbl = Dbs.OpenRecordset(sql)
            rowCount = 0
            If LangTbl.RecordCount > 0 Then
                rowCount = LangTbl.Fields(0).Value
            End If
            LangTbl = Dbs.OpenRecordset(SrchSQL)
            ' DAO's RecordCount only covers records visited so far. Moving to the last record
            ' makes it the full total, which sizes RowData below.
            If LangTbl.RecordCount > 0 Then
                LangTbl.MoveFirst()
                LangTbl.MoveLast()
            End If
            Dim cols As Integer
            Dim rows As Integer
            cols = LangTbl.Fields.Count
            rows = LangTbl.RecordCount
            ' Both arrays get one extra slot. Col(0) holds the count or row number and
            ' Col(1..cols) hold the fields. RowData(0) is the header and RowData(1..rows) are the
            ' data rows.
            ReDim Col(cols)
            ReDim RowData(rows)
            x = 0
            Col(x) = Trim(Str(rowCount))
            For Each fld In LangTbl.Fields
                x = x + 1
                Col(x) = fld.Name
            Next
            RowData(0) = Join(Col, "~_")
            i = 0
            ' With no records RetLang stays empty, so the header row is not returned either.
            If LangTbl.RecordCount > 0 Then
                LangTbl.MoveFirst()
                While Not LangTbl.EOF

                    i = i + 1
                    x = 0
                    Col(x) = Trim(Str(i))
                    For Each fld In LangTbl.Fields
                        x = x + 1
                        ' Null and blank values become a single space. The appended space keeps
                        ' Asc from failing on an empty string, and a value starting with a NUL
                        ' character also becomes a space.
                        If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                            Col(x) = " "
                        Else
                            Col(x) = Trim(LangTbl.Fields(fld.Name).Value & "")
                            If Trim(LangTbl.Fields(fld.Name).Value & "") = "" Or Asc(LangTbl.Fields(fld.Name).Value & " ") = 0 Then Col(x) = " "
                        End If
                        'Date
                        If LangTbl.Fields(fld.Name).Type = dbDate Then
                            If IsDate(LangTbl.Fields(fld.Name).Value) Then
                                Col(x) = Format(LangTbl.Fields(fld.Name).Value, "dd/MM/yyyy")
                            Else
                                Col(x) = " "
                            End If
                            'Double
                        ElseIf LangTbl.Fields(fld.Name).Type = dbDouble Then
                            If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                                Col(x) = "0"
                            Else
                                Col(x) = Format(Val(LangTbl.Fields(fld.Name).Value), "########0")
                            End If
                            'Single
                        ElseIf LangTbl.Fields(fld.Name).Type = dbSingle Then
                            If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                                Col(x) = "0.00"
                            Else
                                Col(x) = Format(Val(LangTbl.Fields(fld.Name).Value), "#########.#0")
                            End If
                            'Long
                        ElseIf LangTbl.Fields(fld.Name).Type = dbLong Then
                            If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                                Col(x) = "0"
                            Else
                                Col(x) = Format(Val(LangTbl.Fields(fld.Name).Value), "########0")
                            End If
                            'Currency
                        ElseIf LangTbl.Fields(fld.Name).Type = dbCurrency Then
                            If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                                Col(x) = "0.00"
                            Else
                                Col(x) = Format(Val(LangTbl.Fields(fld.Name).Value), "#########.#0")
                            End If
                        End If
                        ' Embedded NUL characters are turned into spaces so they cannot cut off or
                        ' corrupt the joined text.
                        Col(x) = Col(x).Replace(vbNullChar, " ")
                    Next
                    RowData(i) = Join(Col, "~_")
                    LangTbl.MoveNext()
                End While
                ' Example result: "57~_UID~_Part~|1~_10~_1090A~|2~_11~_1090B".
                RetLang = Join(RowData, "~|")
            End If
            LangTbl.Close()
            Dbs.Close()
            GetDX = RetLang

        Catch ex As Exception
            ' The database is closed on failure too, and the exception message comes back with a
            ' "!" prefix instead of being thrown.
            If Not Dbs Is Nothing Then Dbs.Close()
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Works like GetDX, but also opens the Info and ProdCsgn tables. If either table is missing,
    ''' the error is returned as "!" text. When the query reads the Product table and selects
    ''' InStkQty, each row's InStkQty is replaced by the ProdCsgn quantity for that part and the
    ''' given area.
    ''' </summary>
    Function GetLDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal area As String) As String
        Dim wrkspce As DAO.DBEngine
        Dim ProdCs As DAO.Recordset
        wrkspce = New DAO.DBEngineClass
        Dim RetLang As String = ""
        Dim LnSufix As String = ""
        Dim LangTbl As DAO.Recordset
        Dim i As Integer
        Dim p1 As Integer
        Dim p2 As Integer
        Dim Dbs As DAO.Database
        Dim Info As DAO.Recordset
        Dim Col() As String
        Dim sql As String
        Dim RowData() As String
        Dim x As Integer
        Dim fld As Field
        Dim stkIdx As Integer
        Dim inStkFldNo As Integer = 0
        Dim j As Integer
        Dim rowCount As String
        Dim OQty As Single
        Dim prt As String
        Try
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory()
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            SrchSQL = SrchSQL.Replace("^", "&")

            SrchSQL = SrchSQL.Replace("`", "<")
            Dbs = wrkspce.OpenDatabase(DBLocation & db, , True)
            Info = Dbs.OpenRecordset("Info")
            ProdCs = Dbs.OpenRecordset("ProdCsgn")
            ' Seek requires a table-type recordset with an index set. The Seek below passes part
            ' and then area, so the "Part" index must key on those fields in that order.
            ProdCs.Index = "Part"
            LnSufix = area


            p1 = InStr(LCase(SrchSQL), "from ")
            p2 = InStr(LCase(SrchSQL), "order by")
            If p2 > 0 Then
                sql = "Select Count (*) " & Mid(SrchSQL, p1, p2 - p1 - 1)
            Else
                sql = "Select Count (*) " & Mid(SrchSQL, p1)
            End If
            LangTbl = Dbs.OpenRecordset(sql)
            rowCount = 0
            If LangTbl.RecordCount > 0 Then
                rowCount = LangTbl.Fields(0).Value
            End If
            LangTbl = Dbs.OpenRecordset(SrchSQL)
            If LangTbl.RecordCount > 0 Then
                LangTbl.MoveFirst()
                LangTbl.MoveLast()
            End If
            Dim cols As Integer
            Dim rows As Integer
            cols = LangTbl.Fields.Count
            rows = LangTbl.RecordCount
            ReDim Col(cols)
            ReDim RowData(rows)
            inStkFldNo = 0
            x = 0
            Col(x) = Trim(Str(rowCount))
            For Each fld In LangTbl.Fields
                x = x + 1
                Col(x) = fld.Name
                ' Substitution applies only when a column is named InStkQty and "product" appears
                ' anywhere in the SQL, in any case. For the default query InStkQty is the sixth
                ' field, so inStkFldNo is 6. Otherwise it stays 0, which never equals x because
                ' fields start at 1.
                If LCase(Col(x)) = "instkqty" And InStr(LCase(SrchSQL), "product") > 0 Then
                    inStkFldNo = x
                End If
            Next
            RowData(0) = Join(Col, "~_")
            i = 0
            If LangTbl.RecordCount > 0 Then
                LangTbl.MoveFirst()
                While Not LangTbl.EOF

                    i = i + 1
                    x = 0
                    Col(x) = Trim(Str(i))
                    For Each fld In LangTbl.Fields
                        x = x + 1
                        If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                            Col(x) = " "
                        Else
                            Col(x) = Trim(LangTbl.Fields(fld.Name).Value & "")
                            If Trim(LangTbl.Fields(fld.Name).Value & "") = "" Or Asc(LangTbl.Fields(fld.Name).Value & " ") = 0 Then Col(x) = " "
                        End If
                        'Date
                        If LangTbl.Fields(fld.Name).Type = dbDate Then
                            If IsDate(LangTbl.Fields(fld.Name).Value) Then
                                Col(x) = Format(LangTbl.Fields(fld.Name).Value, "dd/MM/yyyy")
                            Else
                                Col(x) = " "
                            End If
                            'Double
                        ElseIf LangTbl.Fields(fld.Name).Type = dbDouble Then
                            If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                                Col(x) = "0"
                            Else
                                Col(x) = Format(Val(LangTbl.Fields(fld.Name).Value), "########0")
                            End If
                            'Single
                        ElseIf LangTbl.Fields(fld.Name).Type = dbSingle Then
                            If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                                Col(x) = "0.00"
                            Else
                                Col(x) = Format(Val(LangTbl.Fields(fld.Name).Value), "#########.#0")
                            End If
                            'Long
                        ElseIf LangTbl.Fields(fld.Name).Type = dbLong Then
                            If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                                Col(x) = "0"
                            Else
                                Col(x) = Format(Val(LangTbl.Fields(fld.Name).Value), "########0")
                            End If
                            'Currency
                        ElseIf LangTbl.Fields(fld.Name).Type = dbCurrency Then
                            If LangTbl.Fields(fld.Name).Value Is DBNull.Value Then
                                Col(x) = "0.00"
                            Else
                                Col(x) = Format(Val(LangTbl.Fields(fld.Name).Value), "#########.#0")
                            End If

                        End If
                        ' The current row must have a "Part" field, or the whole request fails
                        ' with "!" text. A missing ProdCsgn entry gives 0. The found quantity is
                        ' rounded to a whole number, so 7.6 becomes "8", and the row's own
                        ' InStkQty value is discarded.
                        If x = inStkFldNo Then
                            prt = Trim(LangTbl.Fields("Part").Value & "")
                            ProdCs.Seek("=", prt, LnSufix)
                            If Not ProdCs.NoMatch Then OQty = Val(ProdCs.Fields("InStkqty").Value & "") Else OQty = 0
                            Col(x) = Format(OQty, "########0")
                        End If
                        Col(x) = Col(x).Replace(vbNullChar, " ")
                    Next
                    RowData(i) = Join(Col, "~_")
                    LangTbl.MoveNext()
                End While
                RetLang = Join(RowData, "~|")
            End If
            LangTbl.Close()
            Dbs.Close()
            GetLDX = RetLang

        Catch ex As Exception
            If Not Dbs Is Nothing Then Dbs.Close()
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Calls Update(1) and retries on failure. Attempts with lp 0 to 3 are each followed by a
    ''' Delay, and a failure at lp 4 returns False. That makes at most five attempts.
    ''' </summary>
    Private Function UpdateRec(ByVal tbl As DAO.Recordset)
        Dim lp As Integer
        lp = 0
TryAgain:
        Try
            tbl.Update(1)
            Return True
        Catch ex As Exception
            If lp > 3 Then Return False Else Delay()
        End Try
        lp = lp + 1
        GoTo TryAgain
    End Function

    ''' <summary>
    ''' Uses the same five-attempt retry as UpdateRec, around AddNew.
    ''' </summary>
    Private Function AddNewRec(ByVal tbl As DAO.Recordset)
        Dim lp As Integer
        lp = 0
TryAgain:
        Try
            tbl.AddNew()
            Return True
        Catch ex As Exception
            If lp > 3 Then Return False Else Delay()
        End Try
        lp = lp + 1
        GoTo TryAgain
    End Function
    ''' <summary>
    ''' Uses the same five-attempt retry as UpdateRec, around Edit.
    ''' </summary>
    Private Function EditRec(ByVal tbl As DAO.Recordset)
        Dim lp As Integer
        lp = 0
TryAgain:
        Try
            tbl.Edit()
            Return True
        Catch ex As Exception
            If lp > 3 Then Return False Else Delay()
        End Try
        lp = lp + 1
        GoTo TryAgain
    End Function

    ''' <summary>
    ''' Uses the same five-attempt retry as UpdateRec, around Delete.
    ''' </summary>
    Private Function DeleteRec(ByVal tbl As DAO.Recordset)
        Dim lp As Integer
        lp = 0
TryAgain:
        Try
            tbl.Delete()
            Return True
        Catch ex As Exception
            If lp > 3 Then Return False Else Delay()
        End Try
        lp = lp + 1
        GoTo TryAgain
    End Function

    ''' <summary>
    ''' Spins until the rounded whole-second value of the time of day changes. That is at most about
    ''' one second. For example, starting at 100.4 s stores 100, and the wait ends just past 100.5
    ''' s, when CInt yields 101.
    ''' </summary>
    Private Sub Delay()
        Dim loopTime As Integer
        Dim Tim As Double
        loopTime = Now.TimeOfDay.TotalSeconds
        Do
            Tim = loopTime
        Loop While Tim = CInt(Now.TimeOfDay.TotalSeconds)
    End Sub

End Class

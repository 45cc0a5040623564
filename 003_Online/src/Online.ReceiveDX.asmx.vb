Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO
Imports System.DateTime
Imports DAO
Imports FishInfo
Imports ClubInfo
Partial Public Class Online
    Inherits System.Web.Services.WebService


    <WebMethod()> _
    Public Function receivedx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String

        ' Each call builds its own DAO engine, so no engine or database handle is shared between
        ' requests; the database opened from it is closed at the end of the Try or handed to
        ' CloseQuietly on failure.
        Dim dbVELVATIX As DAO.DBEngine = New DAO.DBEngineClass()
        Dim rPm, RecordLen As Integer
        Dim SRes, tt1 As String
        Dim rst As DAO.Recordset
        Dim rv() As String
        Dim stNames() As String
        'to hold recordset info
        Dim stColNames() As String
        Dim fld As DAO.Field
        Dim fd As Integer
        Dim dbP As DAO.Database
        Dim CntResults As Integer
        Dim SrchCnt As Long
        Dim SI, u As Integer
        Dim qSql As String
        Dim r As Integer
        Dim cPos As Integer

        Try

            SRes = ""

            ' A location with no backslash is read as a dotted path: every "." becomes "\", so
            ' "stores.main" turns into "stores\main". A name with no dot first gets a leading
            ' backslash, so "main" becomes "\main" and the file is looked for under the root of
            ' the current drive.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For RecordLen = 1 To Len(DBLocation)
                    If Mid(DBLocation, RecordLen, 1) = "." Then Mid(DBLocation, RecordLen, 1) = "\"
                Next RecordLen
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' The database is opened non-exclusive and read-only, with the password passed through
            ' the Jet connect string; only the folder comes from the caller, and the file name is
            ' fixed.
            dbP = dbVELVATIX.OpenDatabase(DBLocation & "\" & "VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)

            SrchCnt = 0

            If GetRecordCount = True Then

                ' The count query reuses the caller's text from "from " up to the character before
                ' "order by". For "Select a from T order by a", SI is 10 and r is 17, so Mid takes
                ' 6 characters and qSql becomes "Select Count (*) from T". Matching is done on
                ' lowercased text, while Mid copies the original casing.
                SI = InStr(LCase(SrchSQL), "from ")
                r = InStr(LCase(SrchSQL), "order by")

                If r > 0 Then
                    qSql = "Select Count (*) " & Mid(SrchSQL, SI, r - SI - 1)
                Else
                    qSql = "Select Count (*) " & Mid(SrchSQL, SI)
                End If

                rst = dbP.OpenRecordset(qSql)
                If rst.RecordCount > 0 Then
                    SrchCnt = Val(rst.Fields(0).Value)
                End If
                rst.Close()
            Else
                SrchCnt = 0
            End If

            rst = dbP.OpenRecordset(SrchSQL)

            ' DAO fills RecordCount only as far as records have been visited, so moving to the
            ' last row makes rPm the full row count that sizes stNames.
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                rst.MoveLast(0)
            End If

            'create arrays
            fd = rst.Fields.Count
            rPm = rst.RecordCount

            ' rv and stColNames get fd+1 slots (0 to fd) but only 0 to fd-1 are filled, so every
            ' joined line ends with one empty field. stNames gets slot 0 for the header plus one
            ' slot per row.
            ReDim rv(fd)
            ReDim stNames(rPm)
            ReDim stColNames(fd)
            u = 0
            For Each fld In rst.Fields
                rv(u) = fld.Name
                stColNames(u) = fld.Name
                u = u + 1
            Next

            ' When a count was requested, the header's first column name is replaced by the total
            ' from the count query, which is how the caller receives it.
            If GetRecordCount = True Then rv(0) = Trim(Str(SrchCnt))
            stNames(0) = String.Join("~" & "_", rv)

            CntResults = 0
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                Do Until rst.EOF
                    CntResults = CntResults + 1

                    For u = 0 To fd - 1
                        rv(u) = Trim(rst.Fields(stColNames(u)).Value & "")
                        ' Fields are joined with "~_" and rows with "~|". Replacing "_" and "|"
                        ' keeps those separators out of field values, so "A_B|C" is sent as
                        ' "A-B:C", and null characters become spaces.
                        If (InStr(rv(u), "_") > 0 Or InStr(rv(u), Chr(0)) > 0 Or InStr(rv(u), "|") > 0) Then 'condition is added to remove dirty characters after getting data from the access File
                            For cPos = 1 To Len(rv(u))
                                If Mid(rv(u), cPos, 1) = "_" Then Mid(rv(u), cPos, 1) = "-"
                                If Mid(rv(u), cPos, 1) = "|" Then Mid(rv(u), cPos, 1) = ":"
                                If Mid(rv(u), cPos, 1) = Chr(0) Then Mid(rv(u), cPos, 1) = " "
                            Next cPos
                        End If
                    Next

                    stNames(CntResults) = String.Join("~" & "_", rv)
                    rst.MoveNext()
                Loop

                ' This is reached only when rows exist, so a query with no rows returns an empty
                ' string rather than the header line.
                SRes = String.Join("~" & "|", stNames)

            End If
            rst.Close()
            dbP.Close()
            receivedx = SRes

        Catch ex As Exception
            tt1 = "!" & ex.Message
            receivedx = tt1
            ' Errors come back as text starting with "!" instead of as a SOAP fault.
            CloseQuietly(rst, dbP)
        End Try

    End Function

    ''' <summary>
    ''' The flow and output format match receivedx, but this method opens PBSREF.Mdb in the resolved
    ''' folder instead of VELVATIX.Mdb.
    ''' </summary>
    <WebMethod()> _
    Public Function receiverefdx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String

        Dim dbVELVATIX As DAO.DBEngine = New DAO.DBEngineClass()
        Dim rPm, RecordLen As Integer
        Dim SRes, tt1 As String
        Dim rst As DAO.Recordset
        Dim rv() As String
        Dim stNames() As String
        'to hold recordset info
        Dim stColNames() As String
        Dim fld As DAO.Field
        Dim fd As Integer
        Dim dbP As DAO.Database
        Dim CntResults As Integer
        Dim SrchCnt As Long
        Dim SI, u As Integer
        Dim qSql As String
        Dim r As Integer
        Dim cPos As Integer

        Try

            SRes = ""

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For RecordLen = 1 To Len(DBLocation)
                    If Mid(DBLocation, RecordLen, 1) = "." Then Mid(DBLocation, RecordLen, 1) = "\"
                Next RecordLen
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            dbP = dbVELVATIX.OpenDatabase(DBLocation & "\" & "PBSREF.Mdb", False, True, ";pwd=" & dbPwd)

            SrchCnt = 0

            If GetRecordCount = True Then

                SI = InStr(LCase(SrchSQL), "from ")
                r = InStr(LCase(SrchSQL), "order by")

                If r > 0 Then
                    qSql = "Select Count (*) " & Mid(SrchSQL, SI, r - SI - 1)
                Else
                    qSql = "Select Count (*) " & Mid(SrchSQL, SI)
                End If

                rst = dbP.OpenRecordset(qSql)
                If rst.RecordCount > 0 Then
                    SrchCnt = Val(rst.Fields(0).Value)
                End If
                rst.Close()
            Else
                SrchCnt = 0
            End If

            rst = dbP.OpenRecordset(SrchSQL)


            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                ' As in receivedx, MoveLast makes RecordCount cover every row before the arrays
                ' are sized.
                rst.MoveLast(0)
            End If

            'create arrays
            fd = rst.Fields.Count
            rPm = rst.RecordCount

            ReDim rv(fd)
            ReDim stNames(rPm)
            ReDim stColNames(fd)
            u = 0
            For Each fld In rst.Fields
                rv(u) = fld.Name
                stColNames(u) = fld.Name
                u = u + 1
            Next

            If GetRecordCount = True Then rv(0) = Trim(Str(SrchCnt))
            stNames(0) = String.Join("~" & "_", rv)

            CntResults = 0
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                Do Until rst.EOF
                    CntResults = CntResults + 1

                    For u = 0 To fd - 1
                        rv(u) = Trim(rst.Fields(stColNames(u)).Value & "")
                        If (InStr(rv(u), "_") > 0 Or InStr(rv(u), Chr(0)) > 0 Or InStr(rv(u), "|") > 0) Then 'condition is added to remove dirty characters after getting data from the access File
                            For cPos = 1 To Len(rv(u))
                                If Mid(rv(u), cPos, 1) = "_" Then Mid(rv(u), cPos, 1) = "-"
                                If Mid(rv(u), cPos, 1) = "|" Then Mid(rv(u), cPos, 1) = ":"
                                If Mid(rv(u), cPos, 1) = Chr(0) Then Mid(rv(u), cPos, 1) = " "
                            Next cPos
                        End If
                    Next

                    stNames(CntResults) = String.Join("~" & "_", rv)
                    rst.MoveNext()
                Loop

                SRes = String.Join("~" & "|", stNames)

            End If
            rst.Close()
            dbP.Close()
            receiverefdx = SRes

        Catch ex As Exception
            tt1 = "!" & ex.Message
            receiverefdx = tt1
            CloseQuietly(rst, dbP)
        End Try

    End Function



End Class

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState
Imports System.Data.OleDb

''' <summary>
''' Web service class exposing one method that runs a query against an Access database through DAO
''' and returns the rows as XML text, or an error message prefixed with "!".
''' </summary>
<System.Web.Services.WebService(Namespace:="http://PeachOnline/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> Public Class PeachData
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Password passed to DAO in the connect string of each OpenDatabase call made by GetXMLData.
    ''' </summary>
    Dim dbPwd As String = "YOUR_DB_PASSWORD"

    <WebMethod()> _
    Public Function GetXMLData(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim engine As New DAO.DBEngine
        Dim retValue As String = ""
        Dim DBName As DAO.Database = Nothing

        Try



            'Locate Database

            If DBLocation = "." Then
                ' "." means the application's base folder.
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(DBLocation, 2) = "./" Then
                ' "./data/sub" becomes the base folder followed by "data\sub": the two leading
                ' characters are dropped and forward slashes turn into backslashes.
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A non-empty value with no backslash is treated as a dotted path: "acme.data" becomes
            ' "acme\data", while a bare "acme" becomes "\acme", a folder at the root of the
            ' current drive.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            ' An empty location falls back to c:\pbsvb.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            ' Ensures a trailing backslash so the database file name can be appended directly.
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If

            'Update Special characters
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")

            If db = "" Then db = "velvatix.mdb"

            ' The database is opened non-exclusive (False) and read-only (True).
            DBName = engine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)

            ' Builds a count query from the FROM clause onward, cutting off any ORDER BY. For
            ' "select a from t order by a", startIDX is 10 and orderIDX is 17, so Mid takes 6
            ' characters, "from t", giving "Select Count (*) from t". Matching is
            ' case-insensitive. With no "from ", startIDX is 0, Mid throws, and the error path
            ' returns "!" plus the message.
            Dim startIDX As Integer = InStr(LCase(SrchSQL), "from ")
            Dim orderIDX As Integer = InStr(LCase(SrchSQL), "order by")
            Dim sql1 As String
            If orderIDX > 0 Then
                sql1 = "Select Count (*) " & Mid(SrchSQL, startIDX, orderIDX - startIDX - 1)
            Else
                sql1 = "Select Count (*) " & Mid(SrchSQL, startIDX)
            End If

            Dim rsC As DAO.Recordset = DBName.OpenRecordset(sql1)
            Dim RecordCount As String = 0
            ' RecordCount keeps "0" when the count query returns no row.
            If rsC.RecordCount > 0 Then
                RecordCount = rsC.Fields(0).Value
            End If
            rsC.Close()
            'Open Datasource
            Dim rs As DAO.Recordset = DBName.OpenRecordset(SrchSQL)
            ' Moving to the last row makes DAO's RecordCount reflect every row rather than only
            ' those visited so far, and the array sizes below depend on it.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast()
            End If
            'Create Export Array

            Dim vFieldCount As Integer = rs.Fields.Count
            Dim vRecordCount As Integer = rs.RecordCount

            Dim vLine() As String
            ' ReDim gives an upper bound, so the slots run 0..vFieldCount: slot 0 holds the row
            ' number and slots 1..n hold the fields in recordset order.
            ReDim vLine(vFieldCount) ' add extra field for record no

            Dim vTbl() As String
            ReDim vTbl(vRecordCount)

            Dim vBaseIDX As Integer

            vBaseIDX = 0
            vLine(vBaseIDX) = Trim(Str(RecordCount))      'Record Count
            'PB Record 0
            Dim RowCount As Integer = 0
            Dim vField As String = ""
            Dim sEOR As String = ""


            ' With no rows, retValue stays "" and no <Data> wrapper is produced.
            If rs.RecordCount > 0 Then

                retValue = "<Data>"
                rs.MoveFirst()
                Do While Not rs.EOF

                    RowCount = RowCount + 1

                    vBaseIDX = 0
                    retValue &= "<Record>" & sEOR
                    vLine(vBaseIDX) = Trim(Str(RowCount))     'Row Count
                    For Each fld As DAO.Field In rs.Fields
                        vBaseIDX = vBaseIDX + 1
                        ' Nulls, empty or whitespace-only text, and values starting with Chr(0)
                        ' become a single space.
                        If rs.Fields(fld.Name).Value Is DBNull.Value Then
                            vLine(vBaseIDX) = " " 'Convert null into blanks
                        Else
                            vLine(vBaseIDX) = Trim(rs.Fields(fld.Name).Value & "")
                            If Trim(rs.Fields(fld.Name).Value & "") = "" Or Asc(rs.Fields(fld.Name).Value & " ") = 0 Then
                                vLine(vBaseIDX) = " "
                            End If
                        End If

                        ' Type-specific formatting overrides the text above. Numeric nulls become
                        ' "0" or "0.00" here rather than a space, and a date is written with a
                        ' two-digit day and month and a four-digit year.
                        If rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbDate Then
                            If IsDate(rs.Fields(fld.Name).Value) Then
                                vLine(vBaseIDX) = Format$(rs.Fields(fld.Name).Value, "dd/MM/yyyy")
                            Else
                                vLine(vBaseIDX) = " "
                            End If

                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbDouble Then 'double

                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                vLine(vBaseIDX) = "0"
                            Else
                                ' Rounds to a whole number, e.g. 12.6 gives "13".
                                vLine(vBaseIDX) = Format$(Val(rs.Fields(fld.Name).Value), "########0")
                            End If

                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbSingle Then 'single
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                vLine(vBaseIDX) = "0.00"
                            Else
                                ' Two decimals, but no leading zero below one: 3.5 gives "3.50"
                                ' and 0.25 gives ".25".
                                vLine(vBaseIDX) = Format$(Val(rs.Fields(fld.Name).Value), "#########.#0")
                            End If

                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbLong Then 'long int
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                vLine(vBaseIDX) = "0"
                            Else
                                vLine(vBaseIDX) = Format$(Val(rs.Fields(fld.Name).Value), "########0")
                            End If

                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbCurrency Then 'currency
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                vLine(vBaseIDX) = "0.00"
                            Else
                                vLine(vBaseIDX) = Format$(Val(rs.Fields(fld.Name).Value), "#########.#0")
                            End If
                        End If
                        ' Any Chr(0) left inside the text is turned into a space before the value
                        ' is XML-escaped; the field name is used as the tag unescaped.
                        vLine(vBaseIDX) = vLine(vBaseIDX).Replace(Chr(0), " ")
                        retValue &= "<" & fld.Name & ">" & System.Security.SecurityElement.Escape(vLine(vBaseIDX)) & "</" & fld.Name & ">"

                    Next

                    retValue &= sEOR & "</Record>" & sEOR

                    rs.MoveNext()
                Loop
                retValue &= "</Data>"
            End If
            rs.Close()
            DBName.Close()
            Return retValue
        Catch ex As Exception
            ' Closing the database is attempted, but a failure there is ignored so the original
            ' message is still returned.
            Try
                If DBName IsNot Nothing Then DBName.Close()
            Catch
            End Try
            Dim sLine As String
            ' The leading "!" lets callers tell an error message from XML or an empty result.
            sLine = "!" & ex.Message
            GetXMLData = sLine
        End Try
    End Function

End Class

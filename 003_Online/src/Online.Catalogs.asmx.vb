Imports System.Web.Services

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns one string: rows joined by "~|" and fields by "~_", the same delimiters
    ''' UpdateSupplierOrder splits on, or "!" and the message on failure.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCatalogs(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal Make As String, ByVal Model As String) As String
        'v1.9.9
        '  It establishes connections after first connection with Make and Model that does the search
        'Return Catalogs record array using SrchSQL
        Dim res As String
        Dim myDS As New DataSet
        Dim i, j, LCnt As Integer
        Dim yi As Integer
        Dim Recarr(), RecSeparator(), Headarr() As String
        Dim BD2PCOpen As New OleDb.OleDbCommand
        Dim ItemDB As String
        Dim cn As OleDb.OleDbConnection
        Dim custDA As OleDb.OleDbDataAdapter
        Try
            LCnt = 0
            ' A "./" prefix is resolved against the application base directory and its slashes
            ' turned to backslashes, so "./data/cat" becomes the base path plus "data\cat".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            ' A location with no backslash is read as a dotted path in which each "." becomes "\",
            ' so "Data.Cat" becomes "Data\Cat". A name with no dot at all only gets a leading "\".
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next i
            End If


            'need to build filename with params passed
            'We must remove all "^" (up caret) and set to an "&" (ampersand) for Access 2007 use
            For i = 1 To Len(db)
                ' Carets in the database name become ampersands before the file name is built.
                If Mid(db, i, 1) = "^" Then Mid(db, i, 1) = "&"
            Next i
            ' In the search SQL each "^" becomes "&" and each "`" becomes "<", the same
            ' conversions later applied to the returned values.
            For i = 1 To Len(SrchSQL)
                If Mid(SrchSQL, i, 1) = "^" Then Mid(SrchSQL, i, 1) = "&"
                If Mid(SrchSQL, i, 1) = "`" Then Mid(SrchSQL, i, 1) = "<"
            Next i

            ' A trailing backslash is needed so that the catalog file names below join directly
            ' onto the folder.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ItemDB = JetConnString(DBLocation & db, True)

            cn = New OleDb.OleDbConnection(ItemDB)
            Dim respList As String = SrchSQL

            ' The search result must have Catalog and Lines columns, because each row's Lines
            ' value is overwritten below.
            custDA = New OleDb.OleDbDataAdapter(respList, cn)
            custDA.Fill(myDS, "Catalogs")
            cn.Close()
            ' For each row the catalog file is Catalog plus ".mdb". Names containing "+" and files
            ' that Dir$ cannot find keep Lines at 0. Any other file gets, as Lines, the number of
            ' its Items rows matching Make and Model, with Nothing sent as "".
            For i = 0 To myDS.Tables(0).Rows.Count - 1
                db = myDS.Tables(0).Rows(i).Item("Catalog") & ".mdb"
                myDS.Tables(0).Rows(i).Item("Lines") = 0
                If InStr(db, "+") = 0 Then
                    If Dir$(DBLocation & db) > "" Then
                        Dim ItemDB2 As String = JetConnString(DBLocation & db, True)
                        Dim cn2 As OleDb.OleDbConnection = New OleDb.OleDbConnection(ItemDB2)
                        Dim respList2 As String = "Select Make,Model from Items where Make=? and Model=?"
                        Dim custDA2 As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(respList2, cn2)
                        custDA2.SelectCommand.Parameters.AddWithValue("@Make", If(Make, ""))
                        custDA2.SelectCommand.Parameters.AddWithValue("@Model", If(Model, ""))
                        Dim myDS2 As DataSet = New DataSet
                        custDA2.Fill(myDS2, "Catalogs1")
                        cn2.Close()
                        myDS.Tables(0).Rows(i).Item("Lines") = myDS2.Tables(0).Rows.Count
                    End If
                End If
            Next i

            cn.Close()
            Dim Cols As Integer
            Dim Recs As Integer
            Cols = myDS.Tables(0).Columns.Count
            Recs = myDS.Tables(0).Rows.Count

            ' Slot 0 holds the record count and slots 1 to Cols hold the fields. The array is
            ' reused for every row, so each data row also starts with the count. With 3 rows of
            ' Catalog and Lines the header is "3~_Catalog~_Lines" and a row reads like
            ' "3~_Parts~_5".
            ReDim Headarr(Cols)
            ReDim Recarr(Recs)
            'Add counts
            If LCnt > 0 Then
                Headarr(0) = LCnt
            Else
                Headarr(0) = Recs
            End If

            For j = 0 To Cols - 1
                Headarr(j + 1) = myDS.Tables(0).Columns(j).ColumnName
            Next j
            Recarr(0) = String.Join("~_", Headarr)
            For i = 0 To Recs - 1
                For j = 0 To Cols - 1
                    Headarr(j + 1) = myDS.Tables(0).Rows(i).Item(j) & ""
                    ' Within values, a nul character becomes a space, "^" becomes "&" and "`"
                    ' becomes "<", so that no value carries a caret or a backquote.
                    If InStr(Headarr(j + 1), ChrW(0)) > 0 Or InStr(Headarr(j + 1), ChrW(94)) > 0 Or InStr(Headarr(j + 1), ChrW(96)) > 0 Then
                        For yi = 1 To Len(Headarr(j + 1))
                            If Mid(Headarr(j + 1), yi, 1) = ChrW(0) Then Mid(Headarr(j + 1), yi, 1) = " "
                            If Mid(Headarr(j + 1), yi, 1) = ChrW(94) Then Mid(Headarr(j + 1), yi, 1) = ChrW(38) 'converts ^to& up caret to ampersand
                            If Mid(Headarr(j + 1), yi, 1) = ChrW(96) Then Mid(Headarr(j + 1), yi, 1) = "<" ' converts ` to < reverse single quote (left side) to less than sign
                        Next yi
                    End If
                Next j
                Recarr(i + 1) = String.Join("~_", Headarr)
            Next
            res = String.Join("~|", Recarr)
            GetCatalogs = res
            Exit Function
        Catch ex As Exception
            GetCatalogs = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Opens pbsstats.mdb in the application base directory and runs one command with CustCode as
    ''' its parameter. The Finally closes the connection even when the command throws. The exception
    ''' is not caught here, so -1 comes back only after a successful run.
    ''' </summary>
    Private Function UpdateStats(ByVal SrchSQL As String, ByVal CustCode As String, ByVal RemoteAddress As String) As Integer
        Dim StatInsertCMND As New OleDb.OleDbCommand
        Dim StatDB As OleDb.OleDbConnection
        Dim StatCNStr, DBLocation, StatSQL As String

        DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
        StatCNStr = JetConnString(DBLocation & "pbsstats.mdb", False)

        StatDB = New OleDb.OleDbConnection(StatCNStr)
        Try
            StatDB.Open()
            StatSQL = "Insert Custcode=?"
            StatInsertCMND.CommandText = StatSQL
            StatInsertCMND.Parameters.AddWithValue("@CustCode", If(CustCode, ""))
            StatInsertCMND.Connection = StatDB
            StatInsertCMND.ExecuteNonQuery()
        Finally
            StatDB.Close()
        End Try
        Return -1
    End Function

End Class

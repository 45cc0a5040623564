Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Security
Imports TalviTo.clsCustomer
Imports TalviTo.clsDetail

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Refreshes the rows of one table in the caller's DataSet from the same-named table of a DAO
    ''' database. Each row is looked up first by Index1 and, only if that finds nothing, by Index2.
    ''' When a match is found, every column of the row is overwritten with the recordset field of
    ''' the same name. The same DataSet is returned either way, and a failure is reported by
    ''' renaming it.
    ''' </summary>
    <WebMethod()> _
    Public Function GetXDS(ByVal ds As System.Data.DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As System.Data.DataSet
        Dim dbe As DAO.DBEngine = New DAO.DBEngineClass

        Dim field As Integer
        Dim colSuccess As DataColumn
        Dim colNote As DataColumn
        Dim colSQL As DataColumn
        Dim colRecords As DataColumn

        Dim dt As DataTable
        Dim dt1 As DataTable
        Dim fld As DataColumn
        Dim val As Object
        Dim tmp As String
        Dim Dsx As DataSet
        Dim i, j As Integer
        Dim Row As DataRow
        Dim vfld As DAO.Field
        Dim RS As DAO.Recordset
        Dim aRecs As ArrayList

        Dim dtMsg As DataTable
        dtMsg = New DataTable("ServerMessage")
        colSuccess = New DataColumn("Success", GetType(Boolean))
        colNote = New DataColumn("Note", GetType(String))
        colSQL = New DataColumn("SQL", GetType(String))
        colRecords = New DataColumn("Records", GetType(Integer))

        dt = ds.Tables(TableName)

        Dim dbx As DAO.Database
        Dim Count As Integer
        Dim Index As DAO.Index
        Dim Index11 As DAO.Index
        Dim Count1 As Integer
        Dim Count11 As Integer
        Dim Index1Found As Boolean
        Dim tf As Integer
        Try

            ' Opened non-exclusive and read-only (third argument True), using the password held in
            ' dbPwd, so this method never writes to the database.
            dbx = dbe.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            ' Opening by table name gives a table-type recordset, which DAO needs before Seek can
            ' be used.
            RS = dbx.OpenRecordset(TableName)

            Index = Nothing
            Index11 = Nothing
            ' Index1 must name an existing index of the table. The Indexes lookup raises
            ' otherwise, which ends the whole call through the Catch.
            Index = dbx.TableDefs(TableName).Indexes(Index1)
            Count1 = Index.Fields.count

            ' Any non-empty Index2 is resolved here, so it too must exist; Count11 records how
            ' many key fields the Seek calls must supply.
            If Index2 > "" Then
                Index11 = dbx.TableDefs(TableName).Indexes(Index2)
                Count11 = Index11.Fields.count
            End If

            tf = 0
            ' tf uses -1 for "found" and 0 for "not found", and is reset for every row.
            For j = 0 To ds.Tables(TableName).Rows.Count - 1
                tf = 0
                ' Set again on each pass because the Index2 branch below switches the current
                ' index.
                RS.Index = Index1

                If Trim(Index1) > "" Then

                    ' Only the first key field is checked for blanks; appending "" turns DBNull
                    ' into an empty string, so rows with a null first key are never looked up.
                    If Trim(dt.Rows(j).Item(Index.Fields(0).Name) & "") > "" Then

                        ' Seek needs one value per index field, so only indexes of one to three
                        ' fields are handled.
                        If Count1 = 1 Then
                            RS.Seek("=", dt.Rows(j).Item(Index.Fields(0).Name))
                        End If


                        If Count1 = 2 Then
                            RS.Seek("=", dt.Rows(j).Item(Index.Fields(0).Name), dt.Rows(j).Item(Index.Fields(1).Name))
                        End If

                        If Count1 = 3 Then
                            RS.Seek("=", dt.Rows(j).Item(Index.Fields(0).Name), dt.Rows(j).Item(Index.Fields(1).Name), dt.Rows(j).Item(Index.Fields(2).Name))
                        End If

                        If RS.NoMatch Then
                        Else
                            tf = -1
                        End If

                    End If

                End If


                ' The second index is tried only when the first lookup did not find a record.
                If tf = 0 Then
                    If Trim(Index2) > "" Then

                        If Trim(dt.Rows(j).Item(Index11.Fields(0).Name) & "") > "" Then

                            If Trim(Index2) > "" Then
                                RS.Index = Index2

                                If Count11 = 1 Then
                                    RS.Seek("=", dt.Rows(j).Item(Index11.Fields(0).Name))
                                End If

                                If Count11 = 2 Then
                                    RS.Seek("=", dt.Rows(j).Item(Index11.Fields(0).Name), dt.Rows(j).Item(Index11.Fields(1).Name))
                                End If

                                If Count11 = 3 Then
                                    RS.Seek("=", dt.Rows(j).Item(Index11.Fields(0).Name), dt.Rows(j).Item(Index11.Fields(1).Name), dt.Rows(j).Item(Index11.Fields(2).Name))
                                End If

                                If RS.NoMatch Then
                                Else
                                    tf = -1
                                End If

                            End If

                        End If

                    End If

                End If

                ' Every column of the DataTable must exist as a recordset field. A missing one
                ' raises and ends the call, but rows already refreshed keep their new values in
                ' the returned DataSet.
                If tf = -1 Then

                    For i = 0 To dt.Columns.Count - 1
                        tmp = dt.Columns(i).ColumnName
                        dt.Rows(j).Item(tmp) = RS.Fields(tmp).Value

                    Next
                End If
            Next

            RS.Close()
            dbx.Close()
            Return ds
        Catch ex As Exception
            Dim tmp1 As String
            tmp1 = ex.Message
            CloseQuietly(RS, dbx)
            ' Errors are signalled by a DataSetName starting with "!" followed by at most the
            ' first 99 characters of the message.
            ds.DataSetName = "!" & Mid(tmp1, 1, 99)
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Upserts every row of the first table in ds into the DAO table of the same name, matched on
    ''' the UID index, all inside one transaction. It returns "Success", or "!" plus the error
    ''' message.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateDS(ByVal ds As DataSet, ByVal db As String) As String
        Dim dbCat As DAO.DBEngine = New DAO.DBEngineClass

        Dim rcnt As Integer
        Dim field As Integer
        Dim t As String
        Dim dt As DataTable
        Dim tablename As String
        Dim UID As String
        Dim rec As Integer
        Dim fname, calctype, calc As String
        Dim f, r, c, cc As Integer
        Dim f1, r1, c1, cc1 As Integer
        Dim rcd As Integer
        Dim tmp As String
        Dim tmp1 As String
        Dim match As Boolean
        Dim ctn As Integer



        Dim Data1 As String
        Dim Rec1 As String
        Dim Pos As Integer
        Dim Counter As Integer
        Dim calcid As String
        Dim RecSet As DataSet
        Dim RetDataSet As DataSet
        Dim NewRecSet As DataSet
        Dim Equip As DataSet
        Dim i As Integer
        Dim RetVal As String
        Dim Label As String

        Dim dbx As DAO.Database
        Dim RS As DAO.Recordset
        Dim STax As DAO.Recordset
        Dim RSTmp As DAO.Recordset
        Dim udid As Integer

        udid = 0
        ' dbOpen tells the Catch whether RS and dbx can be closed. The open below sits outside the
        ' Try, so a failure to open raises to the caller instead of returning "!".
        dbOpen = False
        dt = ds.Tables(0)

        ' Opened writable (third argument False), unlike the read-only open in GetXDS.
        dbx = dbCat.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
        tablename = dt.TableName
        RS = dbx.OpenRecordset(tablename)
        ' The target table must have an index named "UID", and every incoming row must have a UID
        ' column.
        RS.Index = "UID"
        dbOpen = True

        Try
            dbCat.BeginTrans()

            ' udid = -1 marks that a transaction is open, so the Catch knows a rollback is needed.
            udid = -1
            For i = 0 To dt.Rows.Count - 1
                ' A matching UID edits the existing record; otherwise a new record is added, and
                ' the columns below are written into whichever buffer is open.
                RS.Seek("=", dt.Rows(i).Item("UID"))
                If Not RS.NoMatch Then
                    If EditRec(RS) = False Then
                        Throw New System.Exception("Error-Edit " & RS.Name & "-" & Me.errorMessage)
                    End If
                Else
                    If AddNewRec(RS) = False Then
                        Throw New System.Exception("Error-AddNew " & RS.Name & "-" & Me.errorMessage)
                    End If
                End If

                For c = 0 To dt.Columns.Count - 1
                    tmp = UCase(dt.Columns(c).ColumnName)
                    ' UID is the lookup key and is never written.
                    If Not tmp = "UID" Then

                        ' Blank text becomes Null. Other text is cut to the field size and then
                        ' trimmed: with Size 10, "  ABCDEFGHIJKL" becomes "  ABCDEFGH" and then
                        ' "ABCDEFGH".
                        If RS.Fields(tmp).Type = DAO.DataTypeEnum.dbText Then
                            If Trim(dt.Rows(i).Item(tmp) & "") = "" Then
                                RS.Fields(tmp).Value = DBNull.Value
                            Else
                                RS.Fields(tmp).Value = Trim(Left(dt.Rows(i).Item(tmp), RS.Fields(tmp).Size) & "")
                            End If

                        ElseIf RS.Fields(tmp).Type = DAO.DataTypeEnum.dbLong Or RS.Fields(tmp).Type = DAO.DataTypeEnum.dbCurrency Or RS.Fields(tmp).Type = DAO.DataTypeEnum.dbSingle Or RS.Fields(tmp).Type = DAO.DataTypeEnum.dbDouble Then
                            ' Val reads only a leading number, so "12.5kg" stores 12.5, and a
                            ' blank or null value stores 0.
                            RS.Fields(tmp).Value = Val(dt.Rows(i).Item(tmp) & "")
                        ElseIf RS.Fields(tmp).Type = DAO.DataTypeEnum.dbDate Then
                            ' Values that are not dates leave the field untouched: its old value
                            ' on an edit, its default on a new record.
                            If IsDate(dt.Rows(i).Item(tmp)) Then
                                RS.Fields(tmp).Value = dt.Rows(i).Item(tmp)
                            End If
                        Else
                            ' For any other field type, a value is written only when it compares
                            ' greater than an empty string.
                            If dt.Rows(i).Item(tmp) > "" Then
                                RS.Fields(tmp).Value = dt.Rows(i).Item(tmp)
                            End If

                        End If

                    End If
                Next

                ' A failing row raises, which rolls back every row written so far in this call.
                If UpdateRec(RS) = False Then
                    Throw New System.Exception("Error-Update " & RS.Name & "-" & Me.errorMessage)
                End If

            Next

            ' The commit happens only after all rows succeed, so the table is updated
            ' all-or-nothing.
            dbCat.CommitTrans()
            RS.Close()
            dbx.Close()
            RetVal = Trim("Success")

        Catch ex As Exception
            If udid = -1 Then dbCat.Rollback()
            If Me.dbOpen Then
                RS.Close()
                dbx.Close()
            End If
            Return "!" & ex.Message
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Runs the given SQL against SQL Server and returns the result as table "Items". An empty
    ''' connection string falls back to the "GetSQLDS" entry in the configuration, and an empty
    ''' query falls back to a fixed sample query.
    ''' </summary>
    <WebMethod()> _
    Public Function GetSQLDS(ByVal strSql As String, ByVal strCon As String) As DataSet

        If strCon = "" Then
            strCon = ConfigurationManager.ConnectionStrings("GetSQLDS").ConnectionString
        End If

        If strSql = "" Then
            strSql = "Select top 10 * from Product Order by Part"
        End If

        Dim SqlDAdapter As SqlClient.SqlDataAdapter
        Dim rowCount As Integer
        Dim RowColl As DataRowCollection
        Dim cnt As Int32
        Dim SqlConn As SqlConnection
        Dim SqlCmd As SqlCommand
        Dim DSet As DataSet
        SqlConn = New SqlConnection(strCon)
        SqlCmd = New SqlCommand(strSql, SqlConn)
        ' The timeout is in seconds.
        SqlCmd.CommandTimeout = 30
        SqlDAdapter = New SqlDataAdapter
        SqlDAdapter.SelectCommand = SqlCmd
        ' The connection is opened outside the Try, so a connection failure raises to the caller.
        ' A failing query only renames the returned empty DataSet to "!" plus the message.
        SqlConn.Open()

        DSet = New DataSet
        Try
            SqlDAdapter.Fill(DSet, "Items")

        Catch ex As System.Exception
            DSet.DataSetName = "!" & ex.Message
        End Try
        SqlConn.Close()
        Return DSet

    End Function

    ''' <summary>
    ''' Runs the same kind of query as GetSQLDS but flattens the result into text. Rows are joined
    ''' by "~|" and fields by "~_": a line of column names, then a line of .NET type names, then one
    ''' line per data row. For example, columns Part and Qty with one row give
    ''' "Part~_Qty~|String~_Int32~|A1~_5".
    ''' </summary>
    <WebMethod()> _
    Public Function GetSQLDX(ByVal strSql As String, ByVal strCon As String) As String

        If strCon = "" Then
            strCon = ConfigurationManager.ConnectionStrings("GetSQLDS").ConnectionString
        End If

        If strSql = "" Then
            strSql = "Select top 10 * from Product Order by Part"
        End If

        Dim SqlConn As SqlConnection
        Dim SqlDAdapter As SqlClient.SqlDataAdapter
        Dim DSet As DataSet
        Dim dtb As DataTable
        Dim dtrow As DataRow
        Dim dtcol As DataColumn
        Dim SqlCmd As SqlCommand
        Dim sw As New Stopwatch()
        Dim sw1 As New Stopwatch()
        '========================================================
        '          Start Stopwatch and Time execution
        '========================================================
        sw.Start()
        sw1.Start()

        '=========================================================
        SqlConn = New SqlConnection(strCon)
        SqlCmd = New SqlCommand(strSql, SqlConn)
        SqlCmd.CommandTimeout = 30
        SqlDAdapter = New SqlDataAdapter
        SqlDAdapter.SelectCommand = SqlCmd
        SqlConn.Open()

        DSet = New DataSet
        dtb = New DataTable

        Try
            SqlDAdapter.Fill(DSet, "Items")
            '========================================================
            '          Stop the stopwatch
            '========================================================
            sw.Stop()


            ' Only one table expected
            dtb = DSet.Tables(0)
            ' xout's upper bound of Rows.Count + 1 gives Rows.Count + 2 slots: two header lines
            ' plus one per row. xCols is a single buffer that is refilled for each line.
            Dim xout(dtb.Rows.Count + 1), xCols(dtb.Columns.Count - 1) As String
            Dim row, col As Integer
            Dim scolname As String
            Dim sdatatype As String
            Dim soutput As String
            row = 0

            col = 0
            Dim rows, cols As Integer
            rows = dtb.Rows.Count
            cols = dtb.Columns.Count
            For col = 0 To cols - 1
                xCols(col) = dtb.Columns(col).ColumnName
            Next
            xout(row) = String.Join("~_", xCols)
            For col = 0 To cols - 1
                xCols(col) = dtb.Columns(col).DataType.Name
            Next
            xout(row + 1) = String.Join("~_", xCols)
            For row = 0 To rows - 1
                For col = 0 To cols - 1
                    ' Appending "" turns DBNull into an empty field.
                    xCols(col) = dtb.Rows(row).Item(col) & ""
                Next
                xout(row + 2) = String.Join("~_", xCols)
            Next
            soutput = String.Join("~|", xout)
            sw1.Stop()
            ' Assigning to the function name sets the return value. On error the Catch returns "!"
            ' plus the message instead.
            GetSQLDX = soutput
        Catch ex As System.Exception
            DSet.DataSetName = "!" & ex.Message
            GetSQLDX = "!" & ex.Message
        End Try
        SqlConn.Close()

    End Function

End Class

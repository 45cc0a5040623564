Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports DAO

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' The whole batch runs in one DAO engine transaction, so any failed row rolls back every row.
    ''' Errors come back as the bare exception message without a "!" prefix, so callers should test
    ''' for "Success".
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateLocationStocktake(ByVal xmlp As String, ByVal tbl As String, _
                                            ByVal DBLocation As String, ByVal Location As String) As String
        Dim ds As New DataSet
        Dim eng As DBEngine = New DBEngineClass
        Dim i, j, k As Integer
        Dim counter As Integer
        Dim ItemName As String
        Dim rsInfo, rsProdLcn, rsVelvatixInfo, rsSrch, rsStktrans As Recordset
        Dim dbsVELVATIX As Database
        i = 0
        ' The XML arrives with "{" for "<", "}" for ">" and "^" for "&", and is restored in place
        ' character by character before parsing.
        For counter = 1 To Len(xmlp)
            If Mid(xmlp, counter, 1) = "^" Then
                Mid(xmlp, counter, 1) = "&"
            End If
            If Mid(xmlp, counter, 1) = "{" Then
                Mid(xmlp, counter, 1) = "<"
            End If
            If Mid(xmlp, counter, 1) = "}" Then
                Mid(xmlp, counter, 1) = ">"
            End If
            If Mid(xmlp, counter, 1) = "^" Then
                Mid(xmlp, counter, 1) = "&"
            End If
        Next
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' "./" is resolved under BaseDirectory and an empty location uses a fixed folder. The
            ' database file name inside that folder is fixed.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            With eng
                dbsVELVATIX = .OpenDatabase(DBLocation & "\" & "VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
                rsSrch = dbsVELVATIX.OpenRecordset(tbl)
                ' Seek needs a table-type recordset with an index selected. The target table is
                ' searched by "UID", and ProdLcn by an index whose Seek below takes part,
                ' consignment area and location.
                rsSrch.Index = "UID"
                rsStktrans = dbsVELVATIX.OpenRecordset("Stktrans")
                rsInfo = dbsVELVATIX.OpenRecordset("Info")
                rsVelvatixInfo = dbsVELVATIX.OpenRecordset("VelvatixInfo")
                rsProdLcn = dbsVELVATIX.OpenRecordset("ProdLcn")
                rsProdLcn.Index = "Part"
                rsStktrans.Index = "UID"
                .BeginTrans()
                ' i = -1 marks that BeginTrans has run, so the Catch rolls back only when a
                ' transaction is open. An error while opening the database or recordsets skips the
                ' rollback.
                i = -1
                Dim ds1 As New DataSet()
                Dim dt As New DataTable()
                Dim strrdr As New System.IO.StringReader(xmlp)
                ' The schema is inferred from the XML, and the first inferred table holds one
                ' element per stock line.
                ds1.ReadXml(strrdr, XmlReadMode.InferSchema)
                dt = ds1.Tables(0)
                For j = 0 To dt.Rows.Count - 1

                    ' A UID whose Val is 0, which includes an empty or non-numeric value, adds a
                    ' new record with its Part. Any other UID must already exist, or the whole
                    ' batch is rolled back and an error naming that UID is returned.
                    If Val(dt.Rows(j).Item("UID")) = 0.0 Then
                        If AddNewRec(rsSrch) = False Then
                            Throw New Exception("Error-AddNew " & rsSrch.Name & "-" & errorMessage)
                        End If
                        rsSrch.Fields("Part").Value = Trim(dt.Rows(j).Item("Part"))
                    Else
                        rsSrch.Seek("=", dt.Rows(j).Item("UID"))
                        If Not rsSrch.NoMatch Then
                            If EditRec(rsSrch) = False Then
                                Throw New Exception("Error-Edit " & rsSrch.Name & "-" & errorMessage)
                            End If
                        Else
                            .Rollback()
                            UpdateLocationStocktake = "Error - No Matching UID - " & dt.Rows(j).Item("UID")
                            CloseQuietly(rsSrch, rsStktrans, rsInfo, rsVelvatixInfo, rsProdLcn, dbsVELVATIX)
                            Exit Function
                        End If
                    End If

                    For k = 0 To dt.Columns.Count - 1
                        ' These five columns are handled separately, and every other XML column is
                        ' copied to the field of the same name. A null cell leaves the field
                        ' unchanged.
                        If Not (UCase(dt.Columns(k).ColumnName) = "UID") And Not (UCase(dt.Columns(k).ColumnName) = "PART") And Not (UCase(dt.Columns(k).ColumnName) = "STUPDATED") And Not (UCase(dt.Columns(k).ColumnName) = "INSTKQTY") And Not (UCase(dt.Columns(k).ColumnName) = "LOCATION") Then
                            ItemName = dt.Columns(k).ColumnName
                            If Not IsDBNull(dt.Rows(j).Item(k)) Then
                                ' Field type codes below 8 are numeric and get Val after commas
                                ' and "$" are removed, so "$1,234.50" stores 1234.5. Other fields
                                ' store the trimmed text. Blank or "." becomes a single space, so
                                ' the "." placeholder written by GetLocationStocktake does not
                                ' round-trip as a dot.
                                If rsSrch.Fields(ItemName).Type < 8 Then
                                    rsSrch.Fields(ItemName).Value = Val(Replace(Replace(CStr(dt.Rows(j).Item(k)), ",", ""), "$", ""))
                                Else
                                    If Trim(dt.Rows(j).Item(k)) <> "" And Trim(dt.Rows(j).Item(k)) <> "." Then
                                        rsSrch.Fields(ItemName).Value = Trim(dt.Rows(j).Item(k))
                                    Else
                                        rsSrch.Fields(ItemName).Value = " "
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' The stocktake stamp is taken from the current record of Info, the first one
                    ' after opening.
                    rsSrch.Fields("STUpdated").Value = rsInfo.Fields("VelvatixDate").Value

                    Dim velvatixCsgnWH, Part As String
                    ' A consignment warehouse applies only when CsgnYN is true and CsgnWH is
                    ' non-blank. Otherwise an empty area is used as the key part.
                    If rsInfo.Fields("CsgnYN").Value = CBool(True) And Trim(rsInfo.Fields("CsgnWH").Value & "") > "" Then
                        velvatixCsgnWH = Trim(rsInfo.Fields("CsgnWH").Value & "")
                    Else
                        velvatixCsgnWH = ""
                    End If
                    'now add location qtys for whse
                    Part = rsSrch.Fields("Part").Value
                    ' Each part has one ProdLcn row per consignment area and location. A missing
                    ' row is created with those three keys before the quantity is written.
                    rsProdLcn.Seek("=", Part, velvatixCsgnWH, Location)
                    If Not rsProdLcn.NoMatch Then
                        If EditRec(rsProdLcn) = False Then
                            Throw New Exception("Error-Edit " & rsProdLcn.Name & "-" & errorMessage)
                        End If
                    Else
                        If AddNewRec(rsProdLcn) = False Then
                            Throw New Exception("Error-AddNew " & rsProdLcn.Name & "-" & errorMessage)
                        End If
                        rsProdLcn.Fields("Part").Value = Part
                        rsProdLcn.Fields("CsgnArea").Value = velvatixCsgnWH
                        rsProdLcn.Fields("Location").Value = Location
                    End If
                    ' LastUpdated gets today's date as text, and InStkQty is taken straight from
                    ' the XML row.
                    rsProdLcn.Fields("LastUpdated").Value = Format(Now.Date, "dd/MMM/yyyy")
                    rsProdLcn.Fields("InStkQty").Value = dt.Rows(j).Item("InStkQty")
                    ' The location row is saved before the main record. Either failure throws and
                    ' aborts the whole batch.
                    If UpdateRec(rsProdLcn) = False Then
                        Throw New Exception("Error-Update " & rsProdLcn.Name & "-" & errorMessage)
                    End If

                    If UpdateRec(rsSrch) = False Then
                        Throw New Exception("Error-Update " & rsSrch.Name & "-" & errorMessage)
                    End If

                Next

                ' The commit happens only after every row has been processed.
                .CommitTrans()
                rsSrch.Close()
                rsStktrans.Close()
                rsInfo.Close()
                rsVelvatixInfo.Close()
                rsProdLcn.Close()
                dbsVELVATIX.Close()
                UpdateLocationStocktake = "Success"
            End With
        Catch ex As Exception
            ' The rollback undoes all rows written so far, then everything opened is closed.
            If i = -1 Then eng.Rollback()
            CloseQuietly(rsSrch, rsStktrans, rsInfo, rsVelvatixInfo, rsProdLcn, dbsVELVATIX)
            UpdateLocationStocktake = ex.Message
        End Try
    End Function

    <WebMethod()> _
    Public Function GetLocationStocktake(ByVal SrchSQL As String, ByVal SrchTbl As String, _
                                  ByVal DBLocation As String, ByVal Location As String, ByVal SearchRecords As Integer) As String

        Dim ds As New DataSet
        Dim myTableXML As String
        Dim eng As DBEngine = New DBEngineClass
        Dim dt As New DataTable("ServerMessage")
        Dim dwsuccess As New DataColumn("Success", GetType(Boolean))
        Dim dwnote As New DataColumn("Note", GetType(String))
        Dim dwsql As New DataColumn("SQL", GetType(String))
        Dim dwrecords As New DataColumn("Records", GetType(Integer))
        Dim CsgnYN As Boolean
        Dim CsgnWH As String
        Dim rsSrch, rsInfo, rsProdLcn As Recordset
        Dim objField As Field
        Dim fieldType As Integer
        Dim fieldName As String
        Dim i, a As Integer
        Dim dr As DataRow
        Dim db As Database
        Dim tbnewTable As DataTable
        Dim dw As DataColumn
        Dim dwqty As Single
        Dim Part As String
        Dim ex As Exception
        Dim s As String
        Try
            ' A location with no backslash has its dots turned into backslashes, as in "c:.data"
            ' becoming "c:\data". No leading "\" is added, and an empty value falls back to a
            ' fixed folder.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                For a = 1 To Len(DBLocation)
                    If Mid(DBLocation, a, 1) = "." Then
                        Mid(DBLocation, a, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            With eng
                db = .OpenDatabase(DBLocation & "\" & "VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
                rsSrch = db.OpenRecordset(SrchSQL)
                rsInfo = db.OpenRecordset("Info")
                rsProdLcn = db.OpenRecordset("ProdLcn")
                rsProdLcn.Index = "Part"

                'load Cgn whse
                If rsInfo.Fields("CsgnYN").Value = CBool(True) And Trim(rsInfo.Fields("CsgnWH").Value & "") > "" Then
                    CsgnYN = CBool(True)
                    CsgnWH = Trim(rsInfo.Fields("CsgnWH").Value & "")
                Else
                    CsgnYN = CBool(False)
                    CsgnWH = ""
                End If

                ' MoveLast fills in the full RecordCount. The count is then appended to the
                ' DataSet name, so the caller sees the total even when rows are capped below.
                If rsSrch.RecordCount > 0 Then
                    rsSrch.MoveLast()
                    rsSrch.MoveFirst()
                End If
                myTableXML = "dsVELVATIX" & rsSrch.RecordCount.ToString

                ds = New DataSet(myTableXML)
                tbnewTable = New DataTable(SrchTbl)
                For Each objField In rsSrch.Fields
                    fieldType = objField.Type
                    fieldName = objField.Name
                    dw = New DataColumn(fieldName)
                    ' Every column is created as String because each value is reformatted as
                    ' display text.
                    dw.DataType = System.Type.GetType("System.String")
                    dw.ColumnName = fieldName
                    tbnewTable.Columns.Add(dw)
                Next
                ds.Tables.Add(tbnewTable)
                i = 0
                If rsSrch.RecordCount > 0 Then
                    rsSrch.MoveFirst()
                    While Not rsSrch.EOF
                        i += 1
                        ' i is incremented before the test, so exactly SearchRecords rows are
                        ' added. A value of 0 or less returns no rows.
                        If i > SearchRecords Then Exit While
                        dr = tbnewTable.NewRow
                        For Each objField In rsSrch.Fields
                            fieldName = objField.Name
                            ' Null, blank and NUL-leading values become the "." placeholder first.
                            ' The type checks below may then override that.
                            If rsSrch.Fields(fieldName).Value Is System.DBNull.Value Then
                                dr.Item(fieldName) = "."
                            Else
                                dr.Item(fieldName) = rsSrch.Fields(fieldName).Value
                                If Trim(rsSrch.Fields(fieldName).Value & "") = "" Or Asc(rsSrch.Fields(fieldName).Value & " ") = 0 Then
                                    dr.Item(fieldName) = "."
                                End If
                            End If

                            ' Each type code has its own format. Code 8 becomes dd/MM/yyyy, or "."
                            ' when the value is not a date. Code 7 keeps up to 15 decimals with
                            ' grouping, so 1234.5 becomes "1,234.5". Code 6 always shows two
                            ' decimals, so 1234.5 becomes "1,234.50" and 0.5 becomes ".50". Code 4
                            ' becomes a whole number. Code 5 gets a "$", as in "$1,234.50". Nulls
                            ' of codes 4 to 7 become zero text instead of ".".
                            If rsSrch.Fields(fieldName).Type = 8 Then
                                If IsDate(rsSrch.Fields(fieldName).Value) Then
                                    dr.Item(fieldName) = Format(rsSrch.Fields(fieldName).Value, "dd/MM/yyyy")
                                Else
                                    dr.Item(fieldName) = "."
                                End If
                            ElseIf rsSrch.Fields(fieldName).Type = 7 Then
                                If rsSrch.Fields(fieldName).Value Is System.DBNull.Value Then
                                    dr.Item(fieldName) = "0"
                                Else
                                    dr.Item(fieldName) = Format(Val(rsSrch.Fields(fieldName).Value), "###,###,##0.###############")
                                End If
                            ElseIf rsSrch.Fields(fieldName).Type = 6 Then
                                If rsSrch.Fields(fieldName).Value Is System.DBNull.Value Then
                                    dr.Item(fieldName) = "0.00"
                                Else
                                    dr.Item(fieldName) = Format(Val(rsSrch.Fields(fieldName).Value), "###,###,###.#0")
                                End If
                            ElseIf rsSrch.Fields(fieldName).Type = 4 Then
                                If rsSrch.Fields(fieldName).Value Is System.DBNull.Value Then
                                    dr.Item(fieldName) = "0"
                                Else
                                    dr.Item(fieldName) = Format(Val(rsSrch.Fields(fieldName).Value), "########0")
                                End If
                            ElseIf rsSrch.Fields(fieldName).Type = 5 Then
                                If rsSrch.Fields(fieldName).Value Is System.DBNull.Value Then
                                    dr.Item(fieldName) = "$0.00"
                                Else
                                    dr.Item(fieldName) = Format(Val(rsSrch.Fields(fieldName).Value), "$###,###,###.#0")
                                End If
                            End If

                            ' InStkQty is replaced by the quantity stored for this part,
                            ' consignment area and Location, or 0 when there is none. A query
                            ' selecting InStkQty must therefore also select Part.
                            If LCase(fieldName) = "instkqty" Then
                                Part = Trim(rsSrch.Fields("Part").Value & "")
                                rsProdLcn.Seek("=", Part, CsgnWH, Location)
                                If Not rsProdLcn.NoMatch Then
                                    dwqty = Val(rsProdLcn.Fields("InStkqty").Value & "")
                                Else
                                    dwqty = 0
                                End If
                                dr.Item(fieldName) = Format(dwqty, "########0")
                            End If

                        Next
                        tbnewTable.Rows.Add(dr)
                        rsSrch.MoveNext()
                    End While
                End If

                rsSrch.Close()
                rsInfo.Close()
                rsProdLcn.Close()
                db.Close()
                ' The reply is the DataSet's XML, or "!" plus the message on failure.
                GetLocationStocktake = ds.GetXml

            End With
        Catch ex
            s = ex.Message
            CloseQuietly(rsSrch, rsInfo, rsProdLcn, db)
            GetLocationStocktake = "!" & s
        End Try
    End Function
End Class

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns product rows for a handheld stocktake screen by running the caller's SrchSQL against
    ''' VELVATIX.Mdb. When WHArea is given, it overlays stock quantities and location from that
    ''' area's ProdCsgn row. Callers read the outcome from DataSetName: "InvalidArea", "SelectArea",
    ''' "dsVELVATIX" plus the full query count, or "!" plus an error message.
    ''' </summary>
    <WebMethod()> Public Function GetPDAStocktake(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal WHArea As String) As DataSet

        Dim MyDs As New DataSet
        Dim MyDb As New DAO.DBEngine
        Dim DsName As String
        Dim i As Integer
        Dim rousr As DAO.Recordset
        Dim Loc, ProdName As String
        Dim InStkQty, MaxLvlQty, MinLvlQty As Single
        Dim myfield As DAO.Field
        Dim rocsgn As DAO.Recordset
        Dim rs1, RO As DAO.Recordset
        Dim DTConfig, StoreAddress As String
        Dim tblProduct As DataTable
        Dim TName, FName As String
        Dim ftype As Integer
        Dim dbpbs, dbpbo As DAO.Database
        Dim aRowProduct As DataRow
        Dim RecCount As Integer

        Dim tblServerMessage As DataTable = New DataTable("ServerMessage")
        Dim colServerMessageSuccess As DataColumn = New DataColumn("Success", GetType(Boolean))
        Dim colServerMessageNote As DataColumn = New DataColumn("Note", GetType(String))
        Dim colServerMessageSQL As DataColumn = New DataColumn("SQL", GetType(String))
        Dim colServerMessageRecords As DataColumn = New DataColumn("Records", GetType(Integer))

        Dim myColumn As DataColumn
        Try

            ' A "./" prefix is resolved against the application's base directory, so "./data/shop"
            ' becomes the base directory followed by "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A name without backslashes is treated as a dotted path. "shop.main" becomes
            ' "shop\main", and "shop" with no dot becomes "\shop"; an empty value falls back to
            ' c:\pbsvb below.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then 'No velvatix db specified
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            StoreAddress = ""

            ' Both databases are opened non-exclusive and read-only, so this method never writes.
            dbpbs = MyDb.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            dbpbo = MyDb.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)


            rocsgn = dbpbs.OpenRecordset("ProdCsgn")
            ' Seeks on this index pass both a part and an area, so the "Part" index is keyed on
            ' part then area.
            rocsgn.Index = "Part"

            RO = dbpbs.OpenRecordset("Info")

            ' The area checks run before the search query, so a bad or missing area returns an
            ' empty, named DataSet with no Product table.
            If WHArea > "" Then
                rousr = dbpbs.OpenRecordset("Select * from CsgnArea where Area = '" & WHArea.Replace("'", "''") & "'")
                If rousr.RecordCount = 0 Then
                    DsName = "InvalidArea"
                    MyDs = New DataSet(DsName)
                    CloseQuietly(rousr, RO, rocsgn, dbpbs, dbpbo)
                    Return MyDs
                End If
            End If
            If RO.Fields("CsgnYN").Value = True And WHArea = "" Then
                DsName = "SelectArea"
                MyDs = New DataSet(DsName)
                CloseQuietly(rousr, RO, rocsgn, dbpbs, dbpbo)
                Return MyDs
            End If

            ' rousr is still Nothing here when no WHArea was passed, hence the check.
            If rousr IsNot Nothing Then rousr.Close()
            rousr = dbpbs.OpenRecordset("Select Name from Info")
            If rousr.RecordCount > 0 Then
                rousr.MoveFirst()
                StoreAddress = rousr.Fields("Name").Value & ""
            End If

            rousr.Close()
            rousr = dbpbs.OpenRecordset(SrchSQL)

            ' DAO's RecordCount counts only the records visited so far, and moving to the last
            ' record makes it the full total. The DataSet name carries that total even when
            ' SearchRecords trims the rows returned: 250 matches with SearchRecords 50 give
            ' "dsVELVATIX250" and 50 rows.
            If rousr.RecordCount > 0 Then
                rousr.MoveLast()
                rousr.MoveFirst()
            End If

            DsName = "dsVELVATIX" & rousr.RecordCount.ToString
            MyDs = New DataSet(DsName)

            TName = "Product"
            tblProduct = New DataTable(TName)

            ' Columns mirror the query's fields in order. DAO type 8 becomes DateTime, types 4 to
            ' 7 become Double, type 1 becomes Boolean, and every other type becomes String.
            For Each myfield In rousr.Fields
                ftype = myfield.Type

                FName = myfield.Name

                myColumn = New DataColumn(FName)
                ' set type of column to string
                myColumn.DataType =
                            System.Type.GetType("System.String")

                If rousr.Fields(FName).Type = 8 Then
                    myColumn.DataType = System.Type.GetType("System.DateTime")
                ElseIf rousr.Fields(FName).Type = 4 Or rousr.Fields(FName).Type = 5 Or rousr.Fields(FName).Type = 6 Or rousr.Fields(FName).Type = 7 Then
                    myColumn.DataType = System.Type.GetType("System.Double")
                ElseIf rousr.Fields(FName).Type = 1 Then
                    myColumn.DataType = System.Type.GetType("System.Boolean")
                End If


                ' set name of new column
                myColumn.ColumnName = FName
                tblProduct.Columns.Add(myColumn)

            Next
            MyDs.Tables.Add(tblProduct)

            RecCount = 0
            If rousr.RecordCount > 0 Then
                rousr.MoveFirst()
                Do While Not rousr.EOF
                    RecCount = RecCount + 1
                    ' RecCount is raised before the test, so exactly SearchRecords rows are kept.
                    ' Zero or a negative value yields a table with columns but no rows.
                    If RecCount > SearchRecords Then Exit Do
                    aRowProduct = tblProduct.NewRow()

                    ' With an area, the quantities come from ProdCsgn for this part and area, so
                    ' the query must then return a Part field. An area with no ProdCsgn row
                    ' reports zeros and a blank location.
                    If WHArea > "" Then
                        rocsgn.Seek("=", rousr.Fields("Part"), WHArea)
                        If Not rocsgn.NoMatch Then
                            InStkQty = Val(rocsgn.Fields("InStkQty").Value & "")
                            MinLvlQty = Val(rocsgn.Fields("MinLvlQty").Value & "")
                            MaxLvlQty = Val(rocsgn.Fields("MaxLvlQty").Value & "")
                            Loc = Trim(rocsgn.Fields("Location").Value & "")
                        Else
                            InStkQty = 0
                            MinLvlQty = 0
                            MaxLvlQty = 0
                            Loc = ""
                        End If

                        ' An empty area location falls back to the product's own Location only
                        ' when the area is the one named in Info.CsgnWH, compared trimmed and
                        ' case-insensitively.
                        If Loc = "" Then
                            If LCase(Trim(RO.Fields("CsgnWH").Value)) = LCase(Trim(WHArea)) Then
                                Loc = Trim(rousr.Fields("Location").Value & "")
                            End If
                        End If
                    Else
                        ' Without an area, the query itself must return InStkQty, MinLvlQty,
                        ' MaxLvlQty and Location. They are read by name, and a missing one raises
                        ' an error caught below.
                        InStkQty = Val(rousr.Fields("InStkQty").Value & "")
                        MinLvlQty = Val(rousr.Fields("MinLvlQty").Value & "")
                        MaxLvlQty = Val(rousr.Fields("MaxLvlQty").Value & "")
                        Loc = Trim(rousr.Fields("Location").Value & "")
                    End If

                    ' Every field is copied as-is, then the four stock fields (matched
                    ' case-insensitively) are overwritten with the values worked out above.
                    For Each myfield In rousr.Fields
                        FName = myfield.Name
                        aRowProduct(FName) = rousr.Fields(FName).Value
                        If LCase(FName) = "instkqty" Then aRowProduct(FName) = InStkQty
                        If LCase(FName) = "minlvlqty" Then aRowProduct(FName) = MinLvlQty
                        If LCase(FName) = "maxlvlqty" Then aRowProduct(FName) = MaxLvlQty
                        If LCase(FName) = "location" Then aRowProduct(FName) = Loc
                    Next
                    tblProduct.Rows.Add(aRowProduct)

                    rousr.MoveNext()
                Loop

            End If
            rousr.Close()
            RO.Close()
            rocsgn.Close()
            dbpbs.Close()
            dbpbo.Close()
            Return MyDs

        Catch ex As Exception

            ' The first 100 characters of the message go into the DataSet name behind a "!", so
            ' the caller can tell a failure from the names above.
            Dim msg As String
            msg = ex.Message
            CloseQuietly(rousr, RO, rocsgn, dbpbs, dbpbo)
            MyDs.DataSetName = "!" & Mid(msg, 1, 100)

            Return MyDs

        End Try

    End Function


    ''' <summary>
    ''' Applies stock-code, quantity and min/max-level records from the handheld to ProdCsgn for
    ''' StoreCode inside one DAO transaction. Product.LastModified is stamped wherever a value
    ''' changed. The method returns "Success", or "!" plus the error message after rolling back.
    ''' </summary>
    <WebMethod()> Public Function UpdateF11(ByVal dx As String, ByVal StoreCode As String, ByVal DBLocation As String) As String

        Dim MyDb As New DAO.DBEngine
        Dim dbpbs As DAO.Database
        Dim rsInfo, ProdEx, rProdCsgn As DAO.Recordset
        Dim result As String
        Dim transOpen As Integer
        Dim ExpectLength As Integer
        Dim myString As String
        Dim ChrSI As String
        Dim ChrRecd As String
        Dim ChrRecDel As String
        Dim StokArry(), tStokArry() As String
        Dim i, j, ctStockno, stkQtyFld, MinQtyFld, MaxQtyFld As Integer
        Dim qty0, MinQty0, MaxQty0 As Double
        Dim MaxArray As Integer
        Dim CQty, CMinLvlQty, CMaxLvlQty As Double
        Dim CStockCd As String
        Dim VELVATIXDate As Object

        transOpen = 0
        Try

            ' This uses the same dotted-name path mapping as GetPDAStocktake, but without the "./"
            ' prefix handling.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then 'No velvatix db specified
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' The database is opened writable here, unlike in the read-only lookups.
            dbpbs = MyDb.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            rsInfo = dbpbs.OpenRecordset("Info")
            ProdEx = dbpbs.OpenRecordset("Product")
            ProdEx.Index = "Part"
            rProdCsgn = dbpbs.OpenRecordset("ProdCsgn")
            rProdCsgn.Index = "Part"

            ' transOpen set to -1 marks an open transaction, so the catch block rolls back only
            ' when BeginTrans has run.
            MyDb.BeginTrans()
            transOpen = -1

            rsInfo.MoveFirst()
            VELVATIXDate = Format(rsInfo.Fields("VelvatixDate").Value, "dd/MM/yyyy")

            ' These are field positions within a record: index 1 is taken as the stock code, 2 as
            ' the quantity, 3 as the minimum level and 4 as the maximum level, whatever the
            ' variable names say.
            stkQtyFld = 1
            MinQtyFld = 2
            MaxQtyFld = 3
            ctStockno = 4

            ChrSI = Chr(149)
            ChrRecd = Chr(151)
            ChrRecDel = Chr(155)

            ' The two-character tokens are swapped for single characters so Split can cut on them.
            ' "~|" separates records and "~_" separates fields, the same tokens GetF11 emits.
            dx = dx.Replace("~~", ChrSI)
            dx = dx.Replace("~_", ChrRecd)
            dx = dx.Replace("~|", ChrRecDel)

            ' j starts at 1, so any text before the first "~|" is ignored. For example,
            ' "~|~_ABC~_5~_1~_10" gives one record whose fields are "", "ABC", "5", "1" and "10":
            ' code ABC, quantity 5, minimum 1 and maximum 10.
            StokArry = dx.Split(ChrRecDel)

            For j = 1 To StokArry.GetUpperBound(0)

                tStokArry = StokArry(j).Split(ChrRecd)

                ' A record with fewer than two fields ends the whole loop, so later records are
                ' not applied.
                If tStokArry.Length < 2 Then Exit For

                CStockCd = tStokArry(stkQtyFld)
                ' Text is converted to Double on assignment. A non-numeric value raises an error,
                ' and the whole batch is rolled back.
                CQty = tStokArry(MinQtyFld)
                CMinLvlQty = tStokArry(MaxQtyFld)
                CMaxLvlQty = tStokArry(ctStockno)

                MaxArray = StokArry.GetUpperBound(0)

                ' Blank codes are skipped. Codes not found in Product are skipped silently, with
                ' no ProdCsgn row written.
                If CStockCd > " " Then
                    ProdEx.Seek("=", CStockCd)
                    If Not ProdEx.NoMatch Then
                        rProdCsgn.Seek("=", CStockCd, StoreCode)
                        If Not rProdCsgn.NoMatch Then

                            If EditRec(rProdCsgn) = False Then Throw New Exception("Error-Edit " & ProdEx.Name & "-" & errorMessage)

                            ' The old values are kept so a change can be detected after the
                            ' update; a new ProdCsgn row counts as starting from zero.
                            qty0 = Val(rProdCsgn.Fields("InStkQty").Value & "")
                            MinQty0 = Val(rProdCsgn.Fields("MinLvlQty").Value & "")
                            MaxQty0 = Val(rProdCsgn.Fields("MaxLvlQty").Value & "")

                            rProdCsgn.Fields("InStkQty").Value = CQty
                            rProdCsgn.Fields("MinLvlQty").Value = CMinLvlQty
                            rProdCsgn.Fields("MaxLvlQty").Value = CMaxLvlQty

                        Else
                            If AddNewRec(rProdCsgn) = False Then Throw New Exception("Error-AddNew " & ProdEx.Name & "-" & errorMessage)
                            rProdCsgn.Fields("Part").Value = CStockCd
                            rProdCsgn.Fields("Area").Value = StoreCode
                            qty0 = 0 : MinQty0 = 0 : MaxQty0 = 0
                            rProdCsgn.Fields("InStkQty").Value = CQty
                            rProdCsgn.Fields("MinLvlQty").Value = CMinLvlQty
                            rProdCsgn.Fields("MaxLvlQty").Value = CMaxLvlQty

                        End If
                        If UpdateRec(rProdCsgn) = False Then Throw New Exception("Error-Update " & ProdEx.Name & "-" & errorMessage)

                        ' LastModified is stamped from Info.VelvatixDate only when a value
                        ' changed. For example, stored 5/1/10 and incoming 5/1/10 leave Product
                        ' untouched, while incoming 6/1/10 stamps it.
                        If Val(CQty) <> qty0 Or Val(CMinLvlQty) <> MinQty0 Or Val(CMaxLvlQty) <> MaxQty0 Then
                            If EditRec(ProdEx) = False Then
                                Throw New Exception("Error-Edit " & ProdEx.Name & "-" & errorMessage)
                            Else
                                ProdEx.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
                                If UpdateRec(ProdEx) = False Then Throw New Exception("Error-Update " & ProdEx.Name & "-" & errorMessage)
                            End If

                        End If
                    End If

                End If
            Next j

            ' The commit comes only after every record is written, so any error thrown before this
            ' point undoes all of them.
            MyDb.CommitTrans()

            rsInfo.Close()
            ProdEx.Close()
            rProdCsgn.Close()
            dbpbs.Close()

            result = Trim("Success")
            Return result

        Catch ex As Exception
            If transOpen = -1 Then MyDb.Rollback()
            CloseQuietly(rsInfo, ProdEx, rProdCsgn, dbpbs)
            Return ("!" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Runs SrchSQL read-only and returns the results as one string, with records joined by "~|"
    ''' and fields by "~_". A header record of field names comes first, and with GetRecordCount its
    ''' first cell holds the total count instead. Errors return "!" plus the message.
    ''' </summary>
    <WebMethod()> Public Function GetF11(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String

        Dim MyDb As New DAO.DBEngine
        Dim dbpbs, dbRecCnt As DAO.Database
        Dim rs0, rs1 As DAO.Recordset
        Dim strApp As String = ""
        Dim I As Integer 'Record Count
        Dim nFields, nRows As Integer
        Dim fldname As DAO.Field
        Dim counter As Integer


        Dim FldNames(), FldValues(), FldNs(), FldVs(), result, TableName, FromPos As String
        Dim TotalRecords As Long
        Dim ODbtAt1, ToPos As Integer


        Try

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then 'No velvatix db specified
                    DBLocation = "\" & DBLocation
                End If
                For nRows = 1 To Len(DBLocation)
                    If Mid(DBLocation, nRows, 1) = "." Then Mid(DBLocation, nRows, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            dbpbs = MyDb.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)

            TotalRecords = 0
            If GetRecordCount Then
                'Get Table Name
                ODbtAt1 = InStr(LCase(SrchSQL), "from ")
                ToPos = InStr(LCase(SrchSQL), "order by")
                If ToPos > 0 Then
                    TableName = "Select Count (*) " & Mid(SrchSQL, ODbtAt1, ToPos - ODbtAt1 - 1)
                Else
                    TableName = "Select Count (*) " & Mid(SrchSQL, ODbtAt1)
                End If
                rs1 = dbpbs.OpenRecordset(TableName)
                If rs1.RecordCount > 0 Then TotalRecords = Val(rs1.Fields(0).Value)
                rs1.Close()
            Else
                TotalRecords = 0
            End If


            ' MoveFirst then MoveLast makes RecordCount the full total, which is used to size the
            ' output array.
            rs1 = dbpbs.OpenRecordset(SrchSQL)
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                rs1.MoveLast()
            End If

            nFields = rs1.Fields.Count
            nRows = rs1.RecordCount

            ' ReDim takes upper bounds, so FldNames has nFields+1 slots and each joined record
            ' ends with an empty trailing field. FldValues slot 0 holds the header, and slots 1 to
            ' nRows hold the records.
            ReDim FldNames(nFields), FldValues(nRows), FldNs(nFields)

            counter = 0

            For Each fldname In rs1.Fields
                FldNames(counter) = fldname.Name 'column names
                FldNs(counter) = fldname.Name
                counter = counter + 1
            Next

            ' For example, fields Part and Descr with a count of 42 give the header "42~_Descr~_".
            If GetRecordCount Then FldNames(0) = Trim(Str(TotalRecords))
            FldValues(0) = Join(FldNames, "~_")

            I = 0
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                Do While Not rs1.EOF
                    I = I + 1
                    For counter = 0 To nFields - 1
                        ' Values are trimmed and Null becomes an empty string, so a field is
                        ' identified in the output by its position rather than its name.
                        FldNames(counter) = Trim(rs1.Fields(FldNs(counter)).Value & "")
                    Next
                    FldValues(I) = Join(FldNames, "~_")
                    rs1.MoveNext()
                Loop
                ' With no records strApp stays empty, so the caller gets neither a header nor a
                ' count.
                strApp = Join(FldValues, "~|")
            End If

            rs1.Close()
            dbpbs.Close()

            result = strApp
            Return result

        Catch ex As Exception
            Dim msg As String = "!" & ex.Message
            Return msg
        End Try

    End Function

End Class

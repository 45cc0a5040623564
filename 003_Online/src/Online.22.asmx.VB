Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Math

Partial Public Class Online
    Inherits System.Web.Services.WebService
    Public Function addCsgn(ByVal CGPart As String, ByVal pbsdb As DAO.Database)
        Dim pcgst As DAO.Recordset
        Dim qty As Single = 0
        pcgst = pbsdb.OpenRecordset("Select * from ProdCsgn where Part='" & Replace(CGPart, "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        If pcgst.RecordCount > 0 Then
            pcgst.MoveFirst()
            While pcgst.EOF = False
                qty = qty + Val(pcgst.Fields("InStkQty").Value & "")
                pcgst.MoveNext()
            End While
        End If
        pcgst.Close()
        Return qty
    End Function
    Public Function calcLocalQty(ByVal Part As String, ByVal ProdSet As DAO.Recordset, ByVal Infoset As DAO.Recordset, ByVal CsgnSet As DAO.Recordset)
        Dim curBin As String
        Dim qty As Single = 0
        curBin = Trim(Infoset.Fields("CsgnWH").Value & "")
        If Infoset.Fields("CsgnYN").Value = False Then
            curBin = ""
        End If
        If curBin > "" Then
            'If consignment, only one record allowed per warehouse, so seek...
            CsgnSet.Seek("=", Part, curBin)
            If CsgnSet.NoMatch = False Then
                qty = Val(CsgnSet.Fields("InstkQty").Value & "")
            Else
                qty = 0
            End If
        Else
            qty = Val(ProdSet.Fields("InStkQty").Value & "")
        End If
        Return qty
    End Function
    <WebMethod()> _
    Public Function UpdateUID(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, _
    ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String) As String
        ' Purpose:  Update Existing Record
        '           or AddNew & set field to new value

        Dim varTemp As String
        Dim intTemp As Integer
        Dim dbTemp As DAO.Database
        Dim rsTemp As DAO.Recordset
        Dim dbeTemp As New DAO.DBEngine

        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            'no forward or backward (ie UNC) slashes,then must be local...
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation  'for IIS VELVATIX VirDir
            For intTemp = 1 To Len(DBLocation)
                If Mid(DBLocation, intTemp, 1) = "." Then Mid(DBLocation, intTemp, 1) = "\"
            Next intTemp
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        dbTemp = dbeTemp.OpenDatabase(DBLocation & "\" & Db, False, False, _
                                      ";pwd=" & dbPwd)
        rsTemp = dbTemp.OpenRecordset(dxTable)
        rsTemp.Index = "UID"

        Try
            rsTemp.Seek("=", UID)
            'UID MUST exist...

            If rsTemp.NoMatch = False Then
                EditRec(rsTemp)
                'Set field to new value...
                If rsTemp.Fields(FldName).Type = 1 Then
                    If NewValue = "True" Or NewValue = "true" Or (NewValue = "-1") Then
                        rsTemp.Fields(FldName).Value = True
                    Else
                        rsTemp.Fields(FldName).Value = False
                    End If
                ElseIf rsTemp.Fields(FldName).Type < 10 Then
                    'boolean,date,number or floating numbers
                    rsTemp.Fields(FldName).Value = Val(NewValue)
                Else
                    rsTemp.Fields(FldName).Value = Trim(NewValue)
                End If
                UpdateRec(rsTemp)
            End If
            rsTemp.Close()
            dbTemp.Close()
            varTemp = "Success"
        Catch ex As Exception
            rsTemp.Close()
            dbTemp.Close()
            varTemp = "!" & ex.Message
        End Try
        Return varTemp
    End Function
    <WebMethod()> _
    Public Function AddCustomer(ByVal CustCode As String, _
    ByVal DBLocation As String, ByVal db As String) As String
        ' Purpose:  AddNew and save to Database

        Dim varTemp As String
        Dim intTemp As Integer
        Dim dbTemp As DAO.Database
        Dim rsTemp As DAO.Recordset
        Dim dbeTemp As New DAO.DBEngine

        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            'no forward or backward (ie UNC) slashes,then must be local...
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation  'for IIS VELVATIX VirDir
            For intTemp = 1 To Len(DBLocation)
                If Mid(DBLocation, intTemp, 1) = "." Then Mid(DBLocation, intTemp, 1) = "\"
            Next intTemp
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        dbTemp = dbeTemp.OpenDatabase(DBLocation & "\" & db, False, False, _
        ";pwd=" & dbPwd)
        rsTemp = dbTemp.OpenRecordset("Customer")
        rsTemp.Index = "CustCode"

        Try
            rsTemp.Seek("=", CustCode)

            If rsTemp.NoMatch = True Then

                ' Add new Customer...
                AddNewRec(rsTemp)
                rsTemp.Fields("CustCode").Value = CustCode
                UpdateRec(rsTemp)
                rsTemp.Close()
                dbTemp.Close()
                varTemp = "Success"
            Else
                rsTemp.Close()
                dbTemp.Close()
                varTemp = "!Customer already exists..."
            End If
        Catch ex As Exception
            rsTemp.Close()
            dbTemp.Close()
            varTemp = "!" & ex.Message
        End Try
        Return varTemp
    End Function

    <WebMethod()> _
    Public Function AddProduct(ByVal Part As String, _
        ByVal DBLocation As String, ByVal db As String) As String
        ' Purpose:  AddNew and save to Database
        Dim varTemp As String
        Dim intTemp As Integer
        Dim dbTemp As DAO.Database
        Dim rsTemp As DAO.Recordset
        Dim dbeTemp As New DAO.DBEngine
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            'no forward or backward (ie UNC) slashes,then must be local...
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation  'for IIS VELVATIX VirDir
            For intTemp = 1 To Len(DBLocation)
                If Mid(DBLocation, intTemp, 1) = "." Then Mid(DBLocation, intTemp, 1) = "\"
            Next intTemp
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        dbTemp = dbeTemp.OpenDatabase(DBLocation & "\" & db, False, False, _
        ";pwd=" & dbPwd)
        rsTemp = dbTemp.OpenRecordset("Product")
        rsTemp.Index = "Part"
        Try
            rsTemp.Seek("=", Part)
            If rsTemp.NoMatch = True Then
                ' Add new Product...
                AddNewRec(rsTemp)
                rsTemp.Fields("Part").Value = Part
                UpdateRec(rsTemp)
                rsTemp.Close()
                dbTemp.Close()
                varTemp = "Success"
            Else
                rsTemp.Close()
                dbTemp.Close()
                varTemp = "!Part Number already exists..."
            End If
        Catch ex As Exception
            rsTemp.Close()
            dbTemp.Close()
            varTemp = "!" & ex.Message
        End Try
        Return varTemp
    End Function
    <WebMethod()> _
    Public Function AddSupplier(ByVal SuppCode As String, _
    ByVal DBLocation As String, ByVal db As String) As String
        ' Purpose:  AddNew and save to Database
        Dim varTemp As String
        Dim intTemp As Integer
        Dim dbTemp As DAO.Database
        Dim rsTemp As DAO.Recordset
        Dim dbeTemp As New DAO.DBEngine
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            'no forward or backward (ie UNC) slashes,then must be local...
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation  'for IIS VELVATIX VirDir
            For intTemp = 1 To Len(DBLocation)
                If Mid(DBLocation, intTemp, 1) = "." Then Mid(DBLocation, intTemp, 1) = "\"
            Next intTemp
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        dbTemp = dbeTemp.OpenDatabase(DBLocation & "\" & db, False, False, _
            ";pwd=" & dbPwd)
        rsTemp = dbTemp.OpenRecordset("Supplier")
        rsTemp.Index = "SuppCode"
        Try
            rsTemp.Seek("=", SuppCode)
            If rsTemp.NoMatch = True Then
                'Add new Supplier...
                AddNewRec(rsTemp)
                rsTemp.Fields("SuppCode").Value = SuppCode
                UpdateRec(rsTemp)
                rsTemp.Close()
                dbTemp.Close()
                varTemp = "Success"
            Else
                rsTemp.Close()
                dbTemp.Close()
                varTemp = "!Supplier Code already exists..."
            End If
        Catch ex As Exception
            rsTemp.Close()
            dbTemp.Close()
            varTemp = "!" & ex.Message
        End Try
        Return varTemp
    End Function
    <WebMethod()> _
      Public Function GetIDX(ByVal ID As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim sSQL As String
        Dim Invoices As String
        Dim Stktrans As String
        Try
            sSQL = "Select UID,ID,PackSlip,InvNo,OrderNo,DueDate,Reference,Salesman,"
            sSQL = sSQL & "CustCode,BillTo,Name,Address1,Address2,Address3,DelNme,DelAd1,DelAd2,DelAd3,"
            sSQL = sSQL & "Courier,ConNote,Cartons,Weight,Message,Area,Freight,SubTotal,GST,Total,Status "
            sSQL = sSQL & "from Pbstrans " & " where ID = '" & Replace(ID, "'", "''") & "'"
            Invoices = GetDX(sSQL, DBLocation, db)

            sSQL = "Select  Part,AltPart, [Desc],InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,UID,Status,Cost "
            sSQL = sSQL & "from Stktrans " & " where ID = '" & Replace(ID, "'", "''") & "' Order By UID"
            Stktrans = GetDX(sSQL, DBLocation, db)
            Return Invoices & "~~" & Stktrans
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    <WebMethod()> _
    Public Function UpdateVELVATIXData(ByVal ds As DataSet, _
    ByVal db As String) As String
        Dim dbe As New DAO.DBEngine
        Dim i As Integer
        Dim rows As Integer
        Dim cols As Integer
        Dim c As Integer
        Dim fldname As String
        Dim curval As String
        Dim cnt As Integer = 0
        Dim Created As Boolean = False
        Dim dt As DataTable
        Dim tname As String
        Dim RowStart As Integer
        Dim NextRec As Integer

        dt = ds.Tables(0)

        Dim dbTemp As DAO.Database = dbe.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
        tname = dt.TableName
        Dim rsTemp As DAO.Recordset = dbTemp.OpenRecordset(tname)
        rsTemp.Index = "UID"
        Try
            dbe.BeginTrans()
            cnt = -1
            rows = dt.Rows.Count - 1
            For c = 0 To rows
                'if uid still exists....
                rsTemp.Seek("=", dt.Rows(c)("UID"))
                If rsTemp.NoMatch = False Then
                    ' Update record...
                    If EditRec(rsTemp) = False Then Throw New Exception("Error-Edit " & rsTemp.Name & "-" & errorMessage)
                Else
                    If AddNewRec(rsTemp) = False Then Throw New Exception("Error-AddNew " & rsTemp.Name & "-" & errorMessage)
                End If
                cols = dt.Columns.Count - 1
                For i = 0 To cols
                    fldname = UCase(dt.Columns(i).ColumnName)
                    If fldname <> "UID" Then
                        If rsTemp.Fields(fldname).Type = 10 Then
                            If Trim(dt.Rows(c)(fldname)) = "" Then
                                rsTemp.Fields(fldname).Value = DBNull.Value
                            Else
                                rsTemp.Fields(fldname).Value = Trim(Left(dt.Rows(c)(fldname), rsTemp.Fields(fldname).Size) & "")
                            End If
                        ElseIf rsTemp.Fields(fldname).Type = 8 Then
                            'Date field
                            If IsDate(dt.Rows(c)(fldname)) = True Then
                                rsTemp.Fields(fldname).Value = dt.Rows(c)(fldname)
                            End If
                        Else
                            'decimal or integer
                            If dt.Rows(c)(fldname) > "" Then rsTemp.Fields(fldname).Value = dt.Rows(c)(fldname)
                        End If
                    End If
                Next i
                If UpdateRec(rsTemp) = False Then Throw New Exception("Error-Update " & rsTemp.Name & "-" & errorMessage)
            Next c
            dbe.CommitTrans()
            rsTemp.Close()
            dbTemp.Close()
            Return Trim("Success")
        Catch ex As Exception
            If cnt = -1 Then dbe.Rollback()
            Return ("!" & ex.Message)
        End Try
    End Function
    <WebMethod()> _
    Public Function UpdatePBSSQL(ByVal SQL As String, ByVal db As String) As String
        Dim dbe As New DAO.DBEngine
        Dim dbTemp As DAO.Database = dbe.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
        Try
            dbTemp.Execute(SQL)
            Return Trim("Success")
        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
    End Function
    <WebMethod()> _
    Public Function GetPBSSQL(ByVal SQL As String, ByVal db As String) As DataSet
        Dim ds As New DataSet
        Dim dbe As New DAO.DBEngine
        Dim rs As DAO.Recordset
        Dim dbTemp As DAO.Database
        Dim dr As DataRow
        Dim dt As DataTable
        Dim fld As DAO.Field
        Dim FieldsDT As DataColumn
        Dim fldName As String
        Dim fldType As Integer
        Dim dsname As String
        Try
            dbTemp = dbe.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            rs = dbTemp.OpenRecordset(SQL)
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If
            dsname = "dsVELVATIX" & rs.RecordCount.ToString
            ds = New DataSet(dsname)
            dt = New DataTable
            For Each fld In rs.Fields
                fldType = fld.Type
                fldName = fld.Name
                FieldsDT = New DataColumn(fldName)
                FieldsDT.DataType = System.Type.GetType("System.String")
                If rs.Fields(fldName).Type = 8 Then
                    FieldsDT.DataType = System.Type.GetType("System.DateTime")
                ElseIf rs.Fields(fldName).Type = 4 Or rs.Fields(fldName).Type = 5 Or rs.Fields(fldName).Type = 6 Or rs.Fields(fldName).Type = 7 Then
                    FieldsDT.DataType = System.Type.GetType("System.Double")
                ElseIf rs.Fields(fldName).Type = 1 Then
                    FieldsDT.DataType = System.Type.GetType("System.Boolean")
                End If
                FieldsDT.ColumnName = fldName
                dt.Columns.Add(FieldsDT)
            Next
            ds.Tables.Add(dt)
            Dim r As Integer = 0
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                While rs.EOF = False
                    dr = dt.NewRow
                    For Each fld In rs.Fields
                        fldName = fld.Name
                        dr(fldName) = rs.Fields(fldName).Value
                    Next
                    dt.Rows.Add(dr)
                    rs.MoveNext()
                End While
            End If
            rs.Close()
            dbTemp.Close()
            Return ds
        Catch ex As Exception
            Dim msg As String = ex.Message
            ds.DataSetName = "!" & Mid(ex.Message, 1, 100)
            Return ds
        End Try
    End Function
    Public Function fnCreateDataTable(ByVal dx As String) As DataTable
        Dim r, c As Integer
        Dim Field() As String
        Dim dv() As String
        Dim Fields() As String
        Dim strField As String
        Dim strValue As String
        Dim strRecnd As String
        Dim dt As DataTable
        Dim dr As DataRow
        strField = Chr(149)
        strValue = Chr(151)
        strRecnd = Chr(155)
        dx = dx.Replace("~~", strField)
        dx = dx.Replace("~_", strValue)
        dx = dx.Replace("~|", strRecnd)
        Fields = dx.Split(Chr(155))
        dv = Fields(0).Split(Chr(151))
        dt = New DataTable("dt")
        For c = 1 To dv.Length - 1
            dt.Columns.Add(dv(c), System.Type.GetType("System.String"))
        Next
        For r = 1 To Fields.Length - 1
            Field = Fields(r).Split(Chr(151))
            dr = dt.NewRow()
            For c = 1 To Field.Length - 1
                dr(dv(c)) = Trim(Field(c) & "")
            Next c
            dt.Rows.Add(dr)
        Next r
        Return dt
    End Function
    Public Function strReplaceAll(ByVal str As String, ByVal strFind As String, ByVal strReplace As String) As String
        Dim strTemp As String
        Dim intI, intE As Integer

        For intI = 1 To Len(str)
            strTemp = Mid(str, intI, 1)
            If strTemp = strFind Then
                Mid(str, intI, 1) = strReplace
            End If
        Next
        Return str
    End Function
End Class

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Web
Imports System.Security.Cryptography
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Web.Services.Description
Imports System.Security.Cryptography.X509Certificates
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Data.SqlServerCe

Imports DAO

Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region "Web Services"

    ''' <summary>
    ''' Two web methods return Access query results to remote callers as a DataSet. Each resolves a
    ''' database folder from DBLocation, opens VELVATIX.Mdb and PBO.Mdb read-only with the shared
    ''' dbPwd, runs the caller's SQL, and copies up to SearchRecords rows into a table named SrchTbl
    ''' whose column types follow the DAO field types. GetVELVATIXData adds the company name from
    ''' Info to every row. GetProductPriceDS finds the customer first, then prices each row's Part
    ''' through CalcPrice, SpecPrice, rebate and markup into CustomerPrice. Errors are not thrown to
    ''' the caller: the DataSet comes back named "!" plus up to 100 characters of the error, while a
    ''' good one is named dsVELVATIX plus the full record count.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVELVATIXData(ByVal SrchSQL As String, _
                               ByVal SrchTbl As String, _
                               ByVal DBLocation As String, _
                               ByVal PBO As Integer, _
                               ByVal SearchRecords As Integer) As DataSet

        Dim ds As New DataSet
        Dim dbVELVATIX As Database = Nothing
        Dim dbPBO As Database = Nothing
        Dim tbl As Recordset = Nothing
        Dim dbe As New DBEngine
        Dim messagedt As New DataTable("ServerMessage")
        Dim successdc As New DataColumn("Success", GetType(Boolean))
        Dim notedc As New DataColumn("Note", GetType(String))
        Dim sqldc As New DataColumn("SQL", GetType(String))
        Dim recordsdc As New DataColumn("Records", GetType(Integer))

        Try

            ' A path starting with "./" is taken relative to the application folder, and its
            ' forward slashes become backslashes, so "./data/shop" becomes BaseDirectory &
            ' "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A bare name with no backslash is read as a dotted path: each dot becomes a
            ' backslash, so "pbs.shop" gives "pbs\shop". A name with no dot, such as "shop", is
            ' prefixed to give "\shop". An empty value skips this and takes the default below.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            Dim CompanyName As String = ""
            ' Both files are opened non-exclusive and read-only. PBO.Mdb must exist even when PBO
            ' is 0, because it is always opened.
            dbVELVATIX = dbe.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            dbPBO = dbe.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)

            ' The company name comes from the first Info row. Appending "" turns a Null Name into
            ' an empty string, and an empty Info table leaves CompanyName empty.
            tbl = dbVELVATIX.OpenRecordset("Select Name from Info")
            If tbl.RecordCount > 0 Then
                tbl.MoveFirst()
                CompanyName = tbl.Fields("Name").Value & ""
            End If
            tbl.Close()

            ' PBO selects the source database: 0 runs SrchSQL against VELVATIX.Mdb, and any other
            ' value runs it against PBO.Mdb.
            If PBO = 0 Then
                tbl = dbVELVATIX.OpenRecordset(SrchSQL)
            Else
                tbl = dbPBO.OpenRecordset(SrchSQL)
            End If

            ' Until the last record has been reached, DAO counts only the records visited so far.
            ' Moving to the end and back makes RecordCount complete before it goes into the
            ' DataSet name.
            If tbl.RecordCount > 0 Then
                tbl.MoveLast()
                tbl.MoveFirst()
            End If
            ' The name carries the full match count, not the number of rows returned: 250 matches
            ' with SearchRecords 100 gives "dsVELVATIX250" holding 100 rows.
            Dim DataSetName As String = "dsVELVATIX" & tbl.RecordCount.ToString
            ds = New DataSet(DataSetName)

            Dim dt As New DataTable(SrchTbl)
            Dim Fld As DAO.Field
            For Each Fld In tbl.Fields
                Dim FldType As Integer = Fld.Type
                Dim FldName As String = Fld.Name
                Dim dc As New DataColumn(FldName)
                ' Every column starts as String. Only the date, long, currency, single, double and
                ' boolean DAO types are mapped, so dbInteger, dbByte and other fields arrive as
                ' text.
                dc.DataType = System.Type.GetType("System.String")

                If tbl.Fields(FldName).Type = DataTypeEnum.dbDate Then
                    dc.DataType = System.Type.GetType("System.DateTime")
                ElseIf tbl.Fields(FldName).Type = DataTypeEnum.dbLong Or tbl.Fields(FldName).Type = DataTypeEnum.dbCurrency Or tbl.Fields(FldName).Type = DataTypeEnum.dbSingle Or tbl.Fields(FldName).Type = DataTypeEnum.dbDouble Then
                    dc.DataType = System.Type.GetType("System.Double")
                ElseIf tbl.Fields(FldName).Type = DataTypeEnum.dbBoolean Then
                    dc.DataType = System.Type.GetType("System.Boolean")
                End If

                dc.ColumnName = FldName
                dt.Columns.Add(dc)

            Next
            ' CoName is added after the query's columns. A query column already named CoName makes
            ' this Add throw, and the call then returns an error DataSet.
            dt.Columns.Add("CoName", System.Type.GetType("System.String"))
            ds.Tables.Add(dt)

            Dim c As Integer = 0

            If tbl.RecordCount > 0 Then
                tbl.MoveFirst()
                Do While tbl.EOF = False
                    ' The counter rises before the test, so exactly SearchRecords rows are copied
                    ' when more exist. A SearchRecords of 0 or less copies none.
                    c = c + 1
                    If c > SearchRecords Then Exit Do
                    Dim dr As DataRow = dt.NewRow
                    For Each Fld In tbl.Fields
                        Dim FldName As String = Fld.Name
                        dr(FldName) = tbl.Fields(FldName).Value
                    Next
                    dr("CoName") = CompanyName
                    dt.Rows.Add(dr)
                    tbl.MoveNext()
                Loop
            End If

            tbl.Close()
            dbVELVATIX.Close()
            dbPBO.Close()
            GetVELVATIXData = ds

        Catch ex As Exception
            Dim ErrMsg As String = ex.Message
            ' The error text renames whatever DataSet exists at that moment. A failure after the
            ' table is built therefore returns it with the rows copied so far, and callers must
            ' check for the leading "!".
            ds.DataSetName = "!" & Mid(ErrMsg, 1, 100)
            ' Objects not yet opened are still Nothing here; all three are handed to CloseQuietly
            ' either way.
            CloseQuietly(tbl, dbVELVATIX, dbPBO)
            GetVELVATIXData = ds
        End Try
    End Function

    ''' <summary>
    ''' Runs SrchSQL against VELVATIX.Mdb only and adds a CustomerPrice priced for CustCode. The
    ''' query must return a Part column, and Seek needs the CustCode and Part indexes on Customer
    ''' and Product.
    ''' </summary>
    <WebMethod()> _
    Public Function GetProductPriceDS(ByVal SrchSQL As String, _
                               ByVal SrchTbl As String, _
                               ByVal DBLocation As String, _
                               ByVal CustCode As String, _
                               ByVal SearchRecords As Integer) As DataSet

        Dim ds As New DataSet
        Dim dbVELVATIX As Database = Nothing
        Dim dbPBO As Database = Nothing
        Dim InfoRS As Recordset = Nothing
        Dim VELVATIXInfoRS As Recordset = Nothing
        Dim CustRS As Recordset = Nothing
        Dim ProdRS As Recordset = Nothing
        Dim PriceRS As Recordset = Nothing
        Dim tbl As Recordset = Nothing
        Dim dbe As New DBEngine
        Dim messagedt As New DataTable("ServerMessage")
        Dim successdc As New DataColumn("Success", GetType(Boolean))
        Dim notedc As New DataColumn("Note", GetType(String))
        Dim sqldc As New DataColumn("SQL", GetType(String))
        Dim recordsdc As New DataColumn("Records", GetType(Integer))

        Try

            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            Dim CompanyName As String = ""
            dbVELVATIX = dbe.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            dbPBO = dbe.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)
            ' Info and VelvatixInfo are read at their current record, which is the first one after
            ' opening, to get the pricing switches.
            InfoRS = dbVELVATIX.OpenRecordset("Info")
            VELVATIXInfoRS = dbVELVATIX.OpenRecordset("VelvatixInfo")
            CustRS = dbVELVATIX.OpenRecordset("Customer")
            CustRS.Index = "CustCode"
            ProdRS = dbVELVATIX.OpenRecordset("Product")
            Dim SQL As String
            ProdRS.Index = "Part"
            tbl = dbVELVATIX.OpenRecordset(SrchSQL,)
            If tbl.RecordCount > 0 Then
                tbl.MoveLast()
                tbl.MoveFirst()
            End If
            Dim DataSetName As String = "dsVELVATIX" & tbl.RecordCount.ToString
            ds = New DataSet(DataSetName)

            ' pointer first to customer
            CustRS.Seek("=", CustCode)
            ' An unknown customer ends the call with the named DataSet holding no table. No "!"
            ' marks this as an error.
            If CustRS.NoMatch Then
                tbl.Close()
                InfoRS.Close()
                VELVATIXInfoRS.Close()
                CustRS.Close()
                ProdRS.Close()
                dbVELVATIX.Close()
                dbPBO.Close()
                Return ds
            End If
            ' now to prices

            Dim dt As New DataTable(SrchTbl)
            Dim Fld As DAO.Field
            For Each Fld In tbl.Fields
                Dim FldType As Integer = Fld.Type
                Dim FldName As String = Fld.Name
                Dim dc As New DataColumn(FldName)
                dc.DataType = System.Type.GetType("System.String")

                If tbl.Fields(FldName).Type = DataTypeEnum.dbDate Then
                    dc.DataType = System.Type.GetType("System.DateTime")
                ElseIf tbl.Fields(FldName).Type = DataTypeEnum.dbLong Or tbl.Fields(FldName).Type = DataTypeEnum.dbCurrency Or tbl.Fields(FldName).Type = DataTypeEnum.dbSingle Or tbl.Fields(FldName).Type = DataTypeEnum.dbDouble Then
                    dc.DataType = System.Type.GetType("System.Double")
                ElseIf tbl.Fields(FldName).Type = DataTypeEnum.dbBoolean Then
                    dc.DataType = System.Type.GetType("System.Boolean")
                End If

                dc.ColumnName = FldName
                dt.Columns.Add(dc)

            Next
            dt.Columns.Add("CustomerPrice", System.Type.GetType("System.Double"))
            ds.Tables.Add(dt)

            Dim c As Integer = 0

            If tbl.RecordCount > 0 Then
                tbl.MoveFirst()
                Do While tbl.EOF = False
                    c = c + 1
                    If c > SearchRecords Then Exit Do
                    Dim dr As DataRow = dt.NewRow
                    For Each Fld In tbl.Fields
                        Dim FldName As String = Fld.Name
                        dr(FldName) = tbl.Fields(FldName).Value
                    Next

                    ' Each result row is matched to Product by its Part value. A row whose part is
                    ' not in Product is still added, with CustomerPrice left unset and no pricing.
                    ProdRS.Seek("=", tbl.Fields("Part").Value)
                    If ProdRS.NoMatch Then
                        dt.Rows.Add(dr)
                        tbl.MoveNext()
                        Continue Do
                    End If
                    Dim PriceGroup As String
                    ' The price group comes from the first switch that is on: Info.PriceLvl uses
                    ' the product's PriceLvl, otherwise VelvatixInfo.PriceBySupplier uses
                    ' PrefSupp, otherwise GrpCode is used.
                    If InfoRS.Fields("PriceLvl").Value = True Then
                        PriceGroup = Trim(ProdRS.Fields("PriceLvl").Value & "")
                    ElseIf VELVATIXInfoRS.Fields("PriceBySupplier").Value = True Then
                        PriceGroup = Trim(ProdRS.Fields("PrefSupp").Value & "")
                    Else
                        PriceGroup = Trim(ProdRS.Fields("GrpCode").Value & "")
                    End If
                    Dim PriceSortOrder As String = "ASC"

                    ' With a PriceAs account the query covers both codes, and the sort direction
                    ' puts the PriceAs rows first. For own code B100, PriceAs A200 sorts ASC and
                    ' PriceAs C1 sorts DESC.
                    If Trim(CustRS.Fields("PriceAs").Value & "") > "" Then
                        If Trim(CustRS.Fields("PriceAs").Value & "") > Trim(CustRS.Fields("Custcode").Value & "") Then
                            PriceSortOrder = "DESC"
                        Else
                            PriceSortOrder = "ASC"
                        End If
                        SQL = "SELECT * FROM CustPrce WHERE (CustCode = '" & Replace(Trim(CustRS.Fields("Custcode").Value & ""), "'", "''") & "'"
                        SQL = SQL & " or CustCode = '" & Replace(CustRS.Fields("PriceAs").Value & "", "'", "''") & "')"
                    Else
                        SQL = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(CustRS.Fields("Custcode").Value & ""), "'", "''") & "'"
                    End If

                    ' Rows match either the product's price group or its exact part. Quotes are
                    ' doubled so that a code containing an apostrophe stays inside the Jet
                    ' literal.
                    SQL = SQL & " and ([Group]='" & Replace(PriceGroup, "'", "''") & "' or Part = '" & Replace(tbl.Fields("Part").Value & "", "'", "''") & "')"

                    ' Within each customer code, rows run by group and then by ascending QtyPrice,
                    ' and CalcPrice and SpecPrice receive them in this order.
                    SQL = SQL & " ORDER BY CustCode " & PriceSortOrder & " , [Group] ASC, QtyPrice ASC"

                    PriceRS = dbVELVATIX.OpenRecordset(SQL)

                    '                   SP, GC IN PRCRS
                    Dim Price As Double = Val(ProdRS.Fields("Price1").Value & "")
                    ' CustomerDisc is a class-level field cleared before each product. Price1 then
                    ' passes through CalcPrice and SpecPrice in that order, with the same
                    ' recordsets.
                    CustomerDisc = ""
                    Price = CalcPrice(CustRS.Fields("PriceLvl").Value & "", Price, InfoRS, ProdRS, CustRS, VELVATIXInfoRS, PriceRS)

                    '                   PRICING
                    Price = SpecPrice(CustRS.Fields("PriceLvl").Value & "", Price, InfoRS, ProdRS, CustRS, VELVATIXInfoRS, PriceRS, 0)

                    ' APPLY CUSTOMER REBATE
                    If Val(CustRS.Fields("Rebate").Value & "") <> 0 And Trim(ProdRS.Fields("PriceLvl").Value & "") <> "N" Then
                        ' The rebate applies unless the product's PriceLvl is "N": a Price of 50
                        ' with Rebate 10 becomes 50 × 90 / 100 = 45, which then goes to Rounding
                        ' with 0.01.
                        Price = Price * (100 - Val(CustRS.Fields("Rebate").Value & "")) / 100
                        Price = Rounding(Price, 0.01)
                    End If

                    ' Markup applies only to PriceLvl "N" or "Y", so a "Y" product takes both
                    ' rebate and markup: 45 with Markup 20 becomes 54.
                    If Val(ProdRS.Fields("Markup").Value & "") <> 0 And (Trim(ProdRS.Fields("PriceLvl").Value & "") = "N" Or Trim(ProdRS.Fields("PriceLvl").Value & "") = "Y") Then
                        Price = Price * (100 + Val(ProdRS.Fields("Markup").Value & "")) / 100
                        Price = Rounding(Price, 0.01)
                    End If

                    dr("CustomerPrice") = Price
                    dt.Rows.Add(dr)
                    ' PriceRS is opened anew for each priced row and closed here after the price
                    ' is stored.
                    PriceRS.Close()

                    tbl.MoveNext()
                Loop
            End If

            tbl.Close()
            InfoRS.Close()
            VELVATIXInfoRS.Close()
            CustRS.Close()
            ProdRS.Close()
            dbVELVATIX.Close()
            dbPBO.Close()
            GetProductPriceDS = ds

        Catch ex As Exception
            Dim ErrMsg As String = ex.Message
            ds.DataSetName = "!" & Mid(ErrMsg, 1, 100)
            ' PriceRS may already be closed from the last row, and objects not yet opened are
            ' still Nothing. All eight are handed to CloseQuietly.
            CloseQuietly(PriceRS, tbl, InfoRS, VELVATIXInfoRS, CustRS, ProdRS, dbVELVATIX, dbPBO)
            GetProductPriceDS = ds
        End Try
    End Function

#End Region


End Class

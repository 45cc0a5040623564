Imports Microsoft.Reporting.WebForms
Imports System.IO
Imports System.Data.OleDb

Partial Public Class Reports
    Inherits System.Web.UI.Page

#Region "Page_Load"
    ''' <summary>
    ''' Nothing is rendered on the first request; the PDF is built only when the page posts back,
    ''' and ShowRemotePDF then writes the whole response and closes it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
        Else
            ShowRemotePDF()
        End If
    End Sub
#End Region

#Region "ShowRemotePDF"
    ''' <summary>
    ''' Reads the report name, a batch or order ID and an optional data folder from the query
    ''' string, each decoded by xS. It loads four tables through GetVELVATIXData and binds them to
    ''' an .rdl file under PeachReports. It renders that report to PDF and sends the bytes as the
    ''' response. Any exception is turned into a plain-text error message instead.
    ''' </summary>
    Sub ShowRemotePDF()
        Dim bytes As Byte()
        Dim velvatixLocation As String
        Dim velvatixData As String
        Dim deviceInfo As String
        Dim dsInfo As DataSet
        Dim dsVELVATIXInfo As DataSet
        Dim dsInvoice As DataSet
        Dim dsStktrans As DataSet
        Dim encoding As String
        Dim extension As String
        Dim pBatchNo As String
        Dim oLocalReport As LocalReport
        Dim mimeType As String
        Dim rpt As Integer
        Dim SelRpt As String
        Dim NoOfRecs As Integer
        Dim SQLStr As String
        Dim selObject As String

        ' Render fills these values through ByRef parameters, so they start as Nothing.
        Dim warnings As Warning()
        warnings = Nothing
        Dim streamids As String()
        streamids = Nothing
        mimeType = Nothing
        encoding = Nothing
        extension = Nothing

        oLocalReport = New LocalReport()
        selObject = "Customer"
        ' rpt is passed as the PBO argument for the invoice and line queries: 0 reads VELVATIX.Mdb
        ' and 1 reads PBO.Mdb.
        rpt = 0 'set indicator to use CO, else use SO if rpt = 1
        ' Each table is capped at this many rows; a query returning 150 rows yields only the first
        ' 100.
        NoOfRecs = 100

        velvatixLocation = System.AppDomain.CurrentDomain.BaseDirectory()

        ' Parameters are read by position, not by key: index 0 is the report name, 1 the batch or
        ' ID, and 2 the optional data folder. With fewer than two parameters, fixed defaults are
        ' used instead.
        If Request.QueryString.Count > 1 Then
            SelRpt = xS(Request.QueryString(0))
            pBatchNo = xS(Request.QueryString(1))
            If Request.QueryString.Count > 2 Then
                velvatixData = xS(Request.QueryString(2))
            Else
                velvatixData = "c:\pbsvb"
            End If
        Else
            SelRpt = "CustomerOrders"
            pBatchNo = "CO943"
            velvatixData = "c:\pbsvb"
        End If

        ' Only the first two characters decide the database: "CO943" gives rpt 1, so PBO.Mdb is
        ' used, while "SR12" or "INV5" gives rpt 0.
        If Mid$(pBatchNo, 1, 2) = "CO" Or Mid$(pBatchNo, 1, 2) = "SO" Then
            rpt = 1
        Else
            rpt = 0
        End If

        Try
            ' Info and VelvatixInfo are always read with PBO 0, so they come from VELVATIX.Mdb
            ' whatever the batch prefix.
            SQLStr = "Select name, address1, address2, address3, phone, fax, pricesupp, VelvatixDate, "
            SQLStr = SQLStr & "TradNote1, TradNote2, TradNote3, TradNote4, SuppNote1, SuppNote2,Internet from Info"
            selObject = "Info"
            dsInfo = New DataSet
            dsInfo = GetVELVATIXData(SQLStr, "info", velvatixData, 0, NoOfRecs)

            SQLStr = "Select SOEmailFile, EmailInvoiceLayout, abn, packconversion from VelvatixInfo"
            selObject = "VELVATIXInfo"
            dsVELVATIXInfo = New DataSet
            dsVELVATIXInfo = GetVELVATIXData(SQLStr, "pbsinfo", velvatixData, 0, NoOfRecs)

            SQLStr = "Select ID, InvNo, DueDate, CustCode, Billto, Name, Address1, Address2, Address3, ShipDate, "
            SQLStr = SQLStr & "DelNme, Delad1, Delad2, Delad3, SuppCode, Subtotal, Freight, GST, Total, Packslip, "
            SQLStr = SQLStr & "OrderNo, Reference, PmtMethod, Courier, ConNote, Weight, Cartons, PackedBy, Message, "
            SQLStr = SQLStr & "ChequeNo, Note1, BatchNo, Received, Discount, Date, Terms, JobNo, EnteredFrom, Abn, "
            SQLStr = SQLStr & "Kilometers, Mech1, Mech2, Mech3, Mech4,Area,Salesman "
            ' An "SR" value is matched numerically on BatchNo, using Val of the text after the
            ' prefix, so "SR0045" compares BatchNo with 45. Any other value is matched as a quoted
            ' ID, with each single quote doubled.
            If Mid$(pBatchNo, 1, 2) = "SR" Then
                SQLStr = SQLStr & "from Pbstrans where BatchNo = " & Val(Mid$(pBatchNo, 3, 20)) & ""
            Else
                SQLStr = SQLStr & "from Pbstrans where ID = '" & Replace(pBatchNo, "'", "''") & "'"
            End If
            dsInvoice = New DataSet
            dsInvoice = GetVELVATIXData(SQLStr, "pbstrans", velvatixData, rpt, NoOfRecs)

            SQLStr = "Select ID, Part, SuppPart, Desc, Ord, Supp, Price, PreTaxPrice, TaxPrice, "
            SQLStr = SQLStr & "SalesTax, Nett, TaxCode, CutQty, Packsize, RefPrice, PartsLabour, BkOrd,Location,Lne,Disc "
            ' Lines are always filtered on the full pBatchNo as ID, even when the header was
            ' selected by BatchNo.
            SQLStr = SQLStr & "from Stktrans where ID = '" & Replace(pBatchNo, "'", "''") & "' "

            dsStktrans = New DataSet
            dsStktrans = GetVELVATIXData(SQLStr, "stktrans", velvatixData, rpt, NoOfRecs)

            Dim P As String
            P = System.AppDomain.CurrentDomain.BaseDirectory()
            ' GetFullPath resolves ".." segments, so a report name such as "..\x" resolves outside
            ' PeachReports and fails the StartsWith test. The trailing separator stops a sibling
            ' folder such as "PeachReportsX" from passing the same test. The exception thrown is
            ' reported by the Catch below.
            Dim reportBase As String = Path.GetFullPath(P + "PeachReports\")
            If Not reportBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                reportBase = reportBase & Path.DirectorySeparatorChar
            End If
            Dim reportFile As String = Path.GetFullPath(P + "PeachReports\" + SelRpt + ".rdl")
            If Not reportFile.StartsWith(reportBase, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Invalid report name.")
            End If
            ReportViewer1.LocalReport.ReportPath = reportFile
            ' Each data source name must match a dataset name inside the .rdl, and each source
            ' gets table 0 of the DataSet returned by GetVELVATIXData.
            ReportViewer1.LocalReport.DataSources.Add(New ReportDataSource("stktrans", dsStktrans.Tables(0)))
            ReportViewer1.LocalReport.DataSources.Add(New ReportDataSource("info", dsInfo.Tables(0)))
            ReportViewer1.LocalReport.DataSources.Add(New ReportDataSource("pbsinfo", dsVELVATIXInfo.Tables(0)))
            ReportViewer1.LocalReport.DataSources.Add(New ReportDataSource("pbstrans", dsInvoice.Tables(0)))
            ReportViewer1.DocumentMapCollapsed = True
            deviceInfo = "<DeviceInfo><SimplePageHeaders>True</SimplePageHeaders></DeviceInfo>"

            bytes = ReportViewer1.LocalReport.Render("PDF", deviceInfo, mimeType, encoding, extension, streamids, warnings)

            ' Headers and buffered content are cleared so the response carries only the PDF bytes;
            ' Close then ends the response after the flush.
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "application/pdf"
            Response.BinaryWrite(bytes)

            Response.Flush()
            Response.Close()


        Catch ex As System.Exception
            ' Errors from the data layer, the path check or rendering all end up here and are sent
            ' as text in place of the PDF.
            Dim ErrMsg As String
            ErrMsg = ex.Message
            Response.ClearContent()
            Response.ClearHeaders()
            Response.Write("Error in Report: " & ErrMsg)
            Response.Flush()
            Response.Close()
        End Try

    End Sub
#End Region
#Region "GetVELVATIXData"
    ''' <summary>
    ''' Opens VELVATIX.Mdb and PBO.Mdb in DBLocation through DAO and reads the company name and
    ''' consignment warehouse from Info. It runs SrchSQL against the database chosen by PBO. Up to
    ''' SearchRecords rows are copied into a DataTable named SrchTbl, plus a CoName column, and
    ''' returned inside a new DataSet.
    ''' </summary>
    Public Function GetVELVATIXData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal PBO As Integer, ByVal SearchRecords As Integer) As DataSet
        'creates a dataset of the tables passed by search string 
        ' PBO indicates whether table in PBO or VELVATIX data, 0=velvatix 1=pbo

        Dim ds As New DataSet()
        Dim velvatix As New DAO.DBEngine
        Dim sql As String
        Dim Dt As DataTable = New DataTable("ServerMessage")
        Dim SuccessColumn As New DataColumn("Success", GetType(System.Boolean))
        Dim NoteColumn As New DataColumn("Note", GetType(System.String))
        Dim SQLColumn As New DataColumn("SQL", GetType(System.String))
        Dim RecordsColumn As New DataColumn("Records", GetType(System.Int32))

        Dim rcd As DAO.Recordset

        Dim rcs As DAO.Recordset
        Dim ProdCsgn As DAO.Recordset
        Dim Custy As DAO.Recordset
        Dim dd As DAO.Database = Nothing
        Dim DBO As DAO.Database = Nothing
        Dim CompanyName As String
        Dim warehouse As String
        'database search parameters added 18 November 2014'

        warehouse = ""

        'get company name
        Try
            ' A location with no backslash is treated as a dotted path: "c:.pbsvb" becomes
            ' "c:\pbsvb". A location with neither a backslash nor a dot gets a leading backslash,
            ' so "pbsvb" becomes "\pbsvb". Locations that already contain a backslash are left
            ' unchanged.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                'change all . to \ . path problem
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            CompanyName = ""

            ' Both files are opened read-only (the third argument) whatever the value of PBO.
            dd = velvatix.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")
            DBO = velvatix.OpenDatabase(DBLocation & "\PBO.Mdb", , True, "")

            ' The company name and warehouse always come from VELVATIX.Mdb.
            rcs = dd.OpenRecordset("Select Name, CsgnWH from Info")
            rcd = dd.OpenRecordset("Product")
            ProdCsgn = dd.OpenRecordset("ProdCsgn")
            Custy = dd.OpenRecordset("Customer")
            ' Seek needs an index on these table recordsets; the ProdCsgn lookup below passes both
            ' a part and a warehouse to the "Part" index.
            ProdCsgn.Index = "Part"
            rcd.Index = "Part"
            Custy.Index = "CustCode"

            ' An empty Info table leaves CompanyName and warehouse blank, and a blank warehouse
            ' turns off the stock substitution below.
            If rcs.RecordCount > 0 Then
                rcs.MoveFirst()
                CompanyName = rcs.Fields("Name").Value & ""
                warehouse = rcs.Fields("CsgnWH").Value & ""
            End If

            rcs.Close()
            rcs = Nothing
            If PBO = 0 Then
                rcs = dd.OpenRecordset(SrchSQL)
            Else
                rcs = DBO.OpenRecordset(SrchSQL)
            End If
            ' DAO reports a full RecordCount only after the last row has been visited, so moving
            ' to the end and back makes the count reliable for the DataSet name.
            If rcs.RecordCount > 0 Then
                rcs.MoveLast()
                rcs.MoveFirst()
            End If

            ' The DataSet name carries the row count, for example "dsVELVATIX12" for 12 rows.
            sql = "dsVELVATIX" & rcs.RecordCount.ToString
            ds = New DataSet(sql)
            Dim tbl As New DataTable(SrchTbl)
            Dim pFld As DAO.Field
            Dim col As DataColumn
            Dim ColType As Integer
            Dim ColName As String

            ' Column types are mapped as follows: dbDate becomes DateTime; dbLong, dbCurrency,
            ' dbSingle and dbDouble become Double; dbBoolean becomes Boolean. Every other DAO
            ' type, including text and short integers, becomes String.
            For Each pFld In rcs.Fields
                ColType = pFld.Type
                ColName = pFld.Name
                col = New DataColumn(ColName)
                col.DataType = System.Type.GetType("System.String")
                If rcs.Fields(ColName).Type = DAO.DataTypeEnum.dbDate Then
                    col.DataType = System.Type.GetType("System.DateTime")
                ElseIf rcs.Fields(ColName).Type = DAO.DataTypeEnum.dbLong Or rcs.Fields(ColName).Type = DAO.DataTypeEnum.dbCurrency Or rcs.Fields(ColName).Type = DAO.DataTypeEnum.dbSingle Or rcs.Fields(ColName).Type = DAO.DataTypeEnum.dbDouble Then
                    col.DataType = System.Type.GetType("System.Double")
                ElseIf rcs.Fields(ColName).Type = DAO.DataTypeEnum.dbBoolean Then
                    col.DataType = System.Type.GetType("System.Boolean")
                End If
                col.ColumnName = ColName
                tbl.Columns.Add(col)
            Next
            tbl.Columns.Add("CoName", System.Type.GetType("System.String"))
            ds.Tables.Add(tbl)
            Dim J As Integer
            J = 0
            If rcs.RecordCount > 0 Then
                rcs.MoveFirst()
                While Not rcs.EOF
                    J = J + 1
                    ' J is incremented before the test, so with SearchRecords 100 the loop exits
                    ' on the 101st row, and a value of 0 yields an empty table.
                    If J > SearchRecords Then
                        Exit While
                    End If
                    Dim row As DataRow = tbl.NewRow
                    For Each pFld In rcs.Fields
                        ColName = pFld.Name
                        row(ColName) = rcs.Fields(ColName).Value
                        ' For PBO queries with an InStkQty column (any letter case), the value is
                        ' replaced by the consignment stock for this row's Part in the warehouse.
                        ' If no match is found, the query's own value is kept. The query must
                        ' therefore also select Part.
                        If PBO = 1 And LCase(ColName) = "instkqty" And warehouse > "" Then
                            ProdCsgn.Seek("=", rcs.Fields("Part").Value & "", warehouse)
                            If ProdCsgn.NoMatch = False Then
                                ' Appending "" before Val turns a Null quantity into 0.
                                row(ColName) = Val(ProdCsgn.Fields("Instkqty").Value & "")
                            End If
                        End If
                    Next
                    row("CoName") = CompanyName
                    tbl.Rows.Add(row)
                    rcs.MoveNext()
                End While
            End If
            Return ds
        Finally
            ' Every opened recordset and database is closed even when an exception escapes.
            ' Nothing is caught here, so errors reach the caller's handler.
            If Not rcs Is Nothing Then rcs.Close()
            If Not rcd Is Nothing Then rcd.Close()
            If Not ProdCsgn Is Nothing Then ProdCsgn.Close()
            If Not Custy Is Nothing Then Custy.Close()
            If Not dd Is Nothing Then dd.Close()
            If Not DBO Is Nothing Then DBO.Close()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Decodes s two characters at a time. A "1" is put in front of each pair, 60 is subtracted
    ''' from the resulting number, and the character with that code is appended. For example, "45"
    ''' becomes 145, then 85, which gives Chr(85). An empty input returns an empty string.
    ''' </summary>
    Function xS(ByVal s As String) As String
        Dim c As Integer, v As String
        xS = ""
        For c = 1 To Len(s) Step 2
            v = "1" & Mid$(s, c, 2)
            xS = xS & Chr(Val(v) - 60)
        Next
    End Function

End Class

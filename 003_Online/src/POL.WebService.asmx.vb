Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports DAO
Imports System.Data.OleDb
Imports System
Imports System.IO
Imports GARNOLIX
Imports System.Security.Cryptography
Imports System.Web.Configuration
Imports System.Data.SqlServerCe

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ' updating method - called by the client app - uses delimiters.
    <WebMethod()> _
    Public Function UpdateCustomerOrderDX(ByVal dx As String, ByVal DBLocation As String) As String

        Dim ds As DataSet
        Dim buyercode, scratch(1) As String
        Dim retcode As String
        Dim pac As Double
        Dim status As String
        Dim focrlf As String
        Dim ercrlf As String
        Dim eolcrlf As String

        If dx = "" Then


            dx = "UID~_CustCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode~_Email~|0~_301101~_301101~_Sample Motors~_ ~_ ~_   ~_Sample Motors~_ ~_ ~_   ~_~_TEST***~_21/Aug/2009~_~_~_ROAD~_~_~_~_***TEST ONLY ***~_112.12~_0~_11.21~_123.33~_~_Final~_AB301101~_0~_~_0~_0~_~_~_~_~_~_~_~_~_~_~_~_~_sales@sample-motors.example~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_Z9Y~_93827621  ~_SPARK PLUG  ~_ORD~_1~_1~_7.99  ~_ ~_4.36  ~_4.36  ~_ ~|1~_AS9V~_9314409032939  ~_ECHLIN CONTACT SET  ~_ORD~_1~_1~_ ~_ ~_3.69  ~_3.69  ~_ ~|2~_Z9Y~_9315466104690  ~_ACL VRS KIT  ~_ORD~_1~_1~_ ~_ ~_115.28  ~_115.28  ~_"
            DBLocation = "d:\freetime"

        End If
        ' Every "^" in the payload becomes "&" before parsing, so a caret can never act as data or
        ' as a delimiter past this point.
        dx = dx.Replace("^", "&")

        ' Single characters stand in for the three two-character delimiters, so that Split can
        ' break the text on one character.
        focrlf = Chr(149)
        ercrlf = Chr(151)
        eolcrlf = Chr(155)

        ' "~~" is replaced first, so in a run such as "~~_" the first two tildes become the
        ' section separator and do not get read as "~" followed by a "~_" field separator.
        dx = dx.Replace("~~", focrlf)
        dx = dx.Replace("~_", ercrlf)
        dx = dx.Replace("~|", eolcrlf)

        ' The section separator splits the payload in two: scratch(0) holds the header block
        ' (field names, "~|", then values), and scratch(1) holds the line-item block in the same
        ' layout.
        scratch = dx.Split(focrlf)
        buyercode = scratch(0)
        dx = scratch(1)

        ' The line items become the Stktrans table and the header becomes Pbstrans; the names
        ' matter because later lookups and UpdateCustomerOrderAsCSV find the tables by these
        ' names.
        Dim Stktrans As DataTable = New DataTable
        Stktrans = fnCreateDataTable(dx)
        Stktrans.TableName = "Stktrans"

        Dim Pbstrans As DataTable = New DataTable
        Pbstrans = fnCreateDataTable(buyercode)
        Pbstrans.TableName = "Pbstrans"

        ds = New DataSet("CustomerOrder")
        ds.Tables.Add(Pbstrans)
        ds.Tables.Add(Stktrans)

        pac = Val(ds.Tables("Pbstrans").Rows(0)("PackSlip"))

        ' Status is read before the order is saved, and it decides later whether any export files
        ' are written.
        status = Trim(ds.Tables("Pbstrans").Rows(0)("Status"))
        ' A return value starting with "!" means failure, and all exports are skipped; any other
        ' value is used as the packing slip number in file names.
        retcode = UpdateCustomerOrder(ds, DBLocation)

        If Mid(retcode, 1, 1) <> "!" Then
            ' Orders whose status starts with "O" (in any case) are saved but never exported.
            If UCase(Mid(status, 1, 1)) <> "O" Then
                Dim POLPath = DBLocation & "\POLData"

                Dim pbd As New DirectoryInfo(POLPath)
                Dim hd As New DirectoryInfo(POLPath & "\History")

                ' The History copy is written only when the POLData folder also exists, because
                ' the check on hd sits inside the check on pbd.
                If pbd.Exists = True Then
                    UpdateCustomerOrderAsCSV(ds, POLPath, retcode)
                    If hd.Exists = True Then
                        UpdateCustomerOrderAsCSV(ds, POLPath & "\History", retcode)
                    End If
                End If

                POLPath = "D:\ExpData"
                Dim md As New DirectoryInfo(POLPath)

                ' The file export runs only when the ExpData directory exists, and it is given
                ' DBLocation as its path.
                If md.Exists = True Then
                    UpdateCustomerOrderAsFile(ds, DBLocation, retcode)
                End If
            End If
        End If

        Return retcode

    End Function

    'create CSV file for peach orders
    Public Function UpdateCustomerOrderAsCSV(ByVal customerorderds As DataSet, ByVal OrderPath As String, ByVal PackSlipNo As String) As String
        Dim FS As FileStream = Nothing
        Try
            Dim Part, VelvatixHeader, VelvatixHist As DataTable
            Dim RefPart, CustCode As String
            Dim Qty, Price, ExportLine As String
            Dim SW As StreamWriter
            Dim Rowcount As Integer
            Dim i As Integer
            Dim errormesg As String
            Dim delimit As String
            Dim DueDate As Date
            Dim datenow As String
            Dim OrderNo As String
            Dim courier As String
            Dim timenow As String
            Dim message, tranno As String

            VelvatixHeader = customerorderds.Tables("Pbstrans")
            Part = customerorderds.Tables("Stktrans")
            delimit = "^"

            Rowcount = Part.Rows.Count

            DueDate = VelvatixHeader.Rows(0)("DueDate")
            datenow = Now.ToString("ddMMyy")
            timenow = Now.ToString("hhmmss")
            CustCode = VelvatixHeader.Rows(0)("CustCode")
            OrderNo = VelvatixHeader.Rows(0)("OrderNo")
            courier = VelvatixHeader.Rows(0)("Courier")
            message = VelvatixHeader.Rows(0)("Message")
            ' FileShare.None locks the file while it is written, so a second concurrent write to
            ' the same slip fails into the Catch block.
            FS = New FileStream(OrderPath & "\CO_" & PackSlipNo & ".txt", FileMode.Create, FileAccess.Write, FileShare.None)
            SW = New StreamWriter(FS)

            ExportLine = ""
            ExportLine = ExportLine & "CustCode" & delimit
            ExportLine = ExportLine & "Date" & delimit
            ExportLine = ExportLine & "OrderNo" & delimit
            ExportLine = ExportLine & "PackSlipNo" & delimit
            ExportLine = ExportLine & "Part" & delimit
            ExportLine = ExportLine & "Qty" & delimit
            ExportLine = ExportLine & "Price" & delimit
            ExportLine = ExportLine & "Message"
            SW.WriteLine(ExportLine)

            For i = 0 To Part.Rows.Count - 1
                ' Lines are skipped when the trimmed part code is empty, because "" sorts below
                ' "!", or when the ordered quantity is zero or not numeric, because Val gives 0.
                If Trim(Part.Rows(i)("Part")) > "!" And Val(Part.Rows(i)("Ord")) > 0 Then
                    ExportLine = ""
                    RefPart = Part.Rows(i)("RefPart")
                    tranno = Part.Rows(i)("Part")
                    ' Str puts a leading space before positive numbers and Trim removes it. For
                    ' example, "4.36  " becomes 4.36, then " 4.36", then "4.36".
                    Qty = Trim(Str(Val(Part.Rows(i)("Ord"))))
                    Price = Trim(Str(Val(Part.Rows(i)("Price"))))
                    ExportLine = ""
                    ExportLine = ExportLine & CustCode & delimit
                    ' DueDate is turned into text by implicit conversion, so its format follows
                    ' the server's current culture.
                    ExportLine = ExportLine & DueDate & delimit
                    ExportLine = ExportLine & OrderNo & delimit
                    ExportLine = ExportLine & PackSlipNo & delimit
                    ExportLine = ExportLine & tranno & delimit
                    ExportLine = ExportLine & Qty & delimit
                    ExportLine = ExportLine & Price & delimit
                    ExportLine = ExportLine & message & ""
                    SW.WriteLine(ExportLine)
                End If
            Next

            SW.Flush()
            SW.Close()
            FS.Close()
            UpdateCustomerOrderAsCSV = PackSlipNo

        Catch ex As Exception
            ' The stream is closed on failure so the file handle is released; whatever lines were
            ' already buffered may still be left in the file.
            If FS IsNot Nothing Then FS.Close()
            UpdateCustomerOrderAsCSV = "!" & ex.Message
        End Try

    End Function
    ' new alternative to xdatadaos due to performance issue.
    ' updating method - called by the client app - uses xml style dataset
    <WebMethod()> _
    Public Function UpdateCustomerOrderDS(ByVal ds As DataSet, ByVal DBLocation As String) As String
        ' A request that carries an empty DataSet is filled from a local XML file when that file
        ' exists, with the schema inferred from the XML. Otherwise the DataSet is passed to
        ' UpdateCustomerOrder as it arrived.
        If ds.Tables.Count = 0 AndAlso File.Exists("c:\pbsvb\peachordertest4.xml") Then
            Dim xfile As System.IO.StreamReader = File.OpenText("c:\pbsvb\peachordertest4.xml")
            Dim xmlfile As String = xfile.ReadToEnd
            Dim Part As DataTable = New DataTable
            Dim str As New StringReader(xmlfile)

            ds.ReadXml(str, XmlReadMode.InferSchema)
            xfile.Close()
        End If

        ' Unlike UpdateCustomerOrderDX, this path writes no CSV or export files; it returns
        ' UpdateCustomerOrder's result unchanged.
        UpdateCustomerOrderDS = UpdateCustomerOrder(ds, DBLocation)

    End Function
End Class

Imports System.Web.Mail
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Math
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Data.SqlServerCe


Partial Public Class Online
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function GetRefPartsSQLDX(Part As String, FromPart As String, Brand As String, DBLocation As String, MaxRecs As Integer, db As String) As String
        ' SQL Server Compact refuses to open under ASP.NET hosting unless this AppDomain flag is
        ' set, so the flag must be set before the connection is opened.
        System.AppDomain.CurrentDomain.SetData("SQLServerCompactEditionUnderWebHosting", True)
        If db = "" Then db = "velvatix.sdf"
        Dim i As Integer, sc As SqlCeCommand, cn As SqlCeConnection
        Dim d As DataSet, sql As String, FileName As String, FldList(15) As String
        ' xRec has MaxRecs+1 slots: slot 0 holds the header and slots 1 to MaxRecs hold results.
        ' FldList(15) has 16 slots but only 0 to 14 are filled, so each joined record ends with an
        ' empty field.
        Dim xRec(MaxRecs) As String, ReturnString As String, TempCpy As String
        ' An empty location uses App_Data under the application folder, and "." uses the
        ' application folder itself. A bare name is a folder at the root of the application's
        ' drive, so base "D:\web\app\" with "data" gives "D:\data\velvatix.sdf". Anything
        ' containing a backslash is used as the folder.
        If DBLocation = "" Then
            FileName = AppDomain.CurrentDomain.BaseDirectory & "App_Data\" & db
        ElseIf DBLocation = "." Then
            FileName = AppDomain.CurrentDomain.BaseDirectory & db
        Else
            If InStr(DBLocation, "\") = 0 Then
                FileName = Mid(AppDomain.CurrentDomain.BaseDirectory, 1, 3) & DBLocation & "\" & db
            Else
                FileName = DBLocation & "\" & db
            End If
        End If
        ' The builder quotes the data source where needed, so paths with spaces or semicolons stay
        ' intact.
        Dim csb As New System.Data.Common.DbConnectionStringBuilder
        csb("Data Source") = FileName
        csb("LCID") = 1033
        Dim ConnString As String = csb.ConnectionString

        cn = New SqlCeConnection(ConnString)

        d = New DataSet
        d.DataSetName = "velvatix"

        Try
            FldList(0) = "RecordCount"
            FldList(1) = "Part"
            FldList(2) = "Desc"
            FldList(3) = "Brand"
            FldList(4) = "Supplier"
            FldList(5) = "Price"
            FldList(6) = "Cost"
            FldList(7) = "OEM"
            FldList(8) = "BarCode"
            FldList(9) = "Status"
            FldList(10) = "PackSize"
            FldList(11) = "Price1"
            FldList(12) = "Price2"
            FldList(13) = "Price3"
            FldList(14) = "Price4"
            ' In this header line, slot 0 carries the label "RecordCount", while each data line
            ' puts its 1-based sequence number there.
            xRec(0) = String.Join("~_", FldList)
            Dim Recs As Integer = 0
            TempCpy = ""
            Part = UCase(Part)
            ' The compressed key keeps only characters that compare between "0" and "Z" after
            ' uppercasing, which drops spaces and punctuation such as "-" or "/"; "ab-12 3"
            ' becomes "AB123" and is matched against CompressedPart.
            For i = 1 To Len(Part)
                If Mid(Part, i, 1) >= "0" And Mid(Part, i, 1) <= "Z" Then TempCpy = TempCpy & Mid(Part, i, 1)
            Next
            sql = "Select Part,[Desc],Brand,MfgCode,PriceA,PriceB,PriceC,PriceD,Cost,BarCode,OEM,Status,PackSize from RefPart "
            ' With a brand, results are limited to that brand and ordered by Part; without one,
            ' every brand is searched and rows are grouped by Brand, then Part.
            If Brand > "" Then
                sql = sql & "where (Part like @Part or CompressedPart like @CompressedPart) and Brand = @Brand Order by Part"
            Else
                sql = sql & "where (Part like @Part or CompressedPart like @CompressedPart) Order by Brand,Part"
            End If

            sc = New SqlCeCommand(sql, cn)
            ' The trailing "%" makes both searches prefix matches: "AB1" finds "AB1", "AB10" and
            ' "AB1-X".
            sc.Parameters.AddWithValue("@Part", Part & "%")
            sc.Parameters.AddWithValue("@CompressedPart", TempCpy & "%")
            If Brand > "" Then sc.Parameters.AddWithValue("@Brand", Brand)

            If cn.State = ConnectionState.Closed Then cn.Open()
            Dim da As New SqlCeDataAdapter(sc)
            da.Fill(d, "RefParts")
            ' If the brand filter yields nothing, the search is repeated on Part alone, without
            ' brand or compressed key. Fill appends to the same RefParts table, which is empty at
            ' that point, so Tables(0) then holds the fallback rows.
            If d.Tables(0).Rows.Count = 0 And Brand > "" Then
                sql = "Select Part,[Desc],Brand,MfgCode,PriceA,PriceB,PriceC,PriceD,Cost,BarCode,OEM,Status,PackSize from RefPart "
                sql = sql & "where Part like @Part Order by Brand,Part"
                sc = New SqlCeCommand(sql, cn)
                sc.Parameters.AddWithValue("@Part", Part & "%")
                da = New SqlCeDataAdapter(sc)
                da.Fill(d, "RefParts")
            End If

            Dim t As DataTable
            t = d.Tables(0)
            If t.Rows.Count > 0 Then
                Dim cv As String
                ' When the search text ends in a digit, a row whose Part continues with another
                ' digit is skipped. Searching "AB1" keeps "AB1" and "AB1-X" but drops "AB10" and
                ' "AB12".
                cv = Mid(Part, Len(Part), 1)
                Dim mp As Boolean = False
                If cv >= "0" And cv <= "9" Then mp = True
                Dim r As Integer
                For r = 0 To t.Rows.Count - 1
                    Dim okrec As Boolean = True
                    If mp = True And Len(t.Rows(r)("Part")) > Len(Part) Then
                        cv = Mid(t.Rows(r)("Part"), Len(Part) + 1, 1)
                        If cv >= "0" And cv <= "9" Then
                            okrec = False
                        End If
                    End If
                    If okrec = True Then
                        ' Rows are counted after filtering, and the loop stops as soon as MaxRecs
                        ' rows have been kept.
                        If Recs < MaxRecs Then
                            Recs = Recs + 1
                            FldList(0) = Trim(Str(Recs))
                            FldList(1) = dxtrim(t.Rows(r)("Part") & "")
                            FldList(2) = dxtrim(t.Rows(r)("Desc") & "")
                            FldList(3) = dxtrim(t.Rows(r)("Brand") & "")
                            FldList(4) = dxtrim(t.Rows(r)("MfgCode") & "")
                            ' Prices are written with at least two decimals, so 12.5 becomes
                            ' "12.50". PriceA fills both this Price slot and the Price1 slot.
                            FldList(5) = Format(Val(t.Rows(r)("PriceA") & ""), "#########.#0")
                            FldList(6) = Format(Val(t.Rows(r)("Cost") & ""), "#########.#0")
                            FldList(7) = dxtrim(t.Rows(r)("OEM") & "")
                            FldList(8) = dxtrim(t.Rows(r)("BarCode") & "")
                            ' Status falls back to "REF" when the row's Status is blank after
                            ' dxtrim.
                            FldList(9) = "REF"
                            If dxtrim(t.Rows(r)("Status") & "") > "" Then
                                FldList(9) = dxtrim(t.Rows(r)("Status") & "")
                            End If
                            FldList(10) = dxtrim(t.Rows(r)("PackSize") & "")
                            FldList(11) = Format(Val(t.Rows(r)("PriceA") & ""), "#########.#0")
                            FldList(12) = Format(Val(t.Rows(r)("PriceB") & ""), "#########.#0")
                            FldList(13) = Format(Val(t.Rows(r)("PriceC") & ""), "#########.#0")
                            FldList(14) = Format(Val(t.Rows(r)("PriceD") & ""), "#########.#0")
                            xRec(Recs) = String.Join("~_", FldList)
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If
            ' Unused slots are cut, so the output has the header plus Recs lines; with no matches
            ' it is only the header.
            ReDim Preserve xRec(Recs)
            ReturnString = String.Join("~|", xRec)

            If cn.State = ConnectionState.Open Then cn.Close()
            GetRefPartsSQLDX = ReturnString
        Catch exp As Exception
            d.DataSetName = exp.Message
            If cn.State = ConnectionState.Open Then cn.Close()
            ' On failure the connection is closed if it is open, and the message is returned with
            ' a leading "!".
            Return "!" & exp.Message
        End Try

    End Function

    <WebMethod()> _
    Public Function GetSCAPartsDX(Part As String, FromPart As String, Brand As String, DBLocation As String, ProductIP As String, MaxRecs As Integer) As String
        Dim ReturnData As String = ""
        Dim i As Integer, RecCount As Integer
        Dim d As DataSet = New DataSet, sql As String, FldList() As String
        Dim xRec() As String, cv As String
        Try
            Dim cmd As OleDbCommand = New OleDbCommand
            Dim da As OleDbDataAdapter
            ' A location starting with "./" is taken relative to the application folder, with
            ' slashes turned into backslashes; "./data/sca" becomes the base folder plus
            ' "data\sca".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            ' A location still without a backslash is a dotted path as in receivedx: "stores.main"
            ' becomes "stores\main", and a dotless name gets a leading backslash.
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            ' The trailing backslash is required because Pricing.mdb is appended directly to this
            ' folder further down.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ReDim FldList(9)
            ReDim xRec(MaxRecs)
            ' RecCount is still 0 here, so the header starts with "0"; the real total is written
            ' into this slot after both sources are read.
            FldList(0) = Trim(Str(RecCount))
            FldList(1) = "Part"
            FldList(2) = "Desc"
            FldList(3) = "Brand"
            FldList(4) = "Supplier"
            FldList(5) = "Price"
            FldList(6) = "Cost"
            FldList(7) = "OEM"
            FldList(8) = "BarCode"
            FldList(9) = "Status"
            xRec(0) = String.Join("~_", FldList)
            Dim Recs As Integer = 0

            Dim CString As String, InitCat As String
            ' One specific host is reached through a named instance and its own catalog; any other
            ' host uses the default instance and the "store" catalog.
            If ProductIP = "POSSERVER.example" Then
                CString = "\SQLEXPRESS"
                InitCat = "scaSQL"

            Else
                CString = ""
                InitCat = "store"
            End If
            Dim ComCSB As New OleDbConnectionStringBuilder
            ComCSB.Provider = "SQLOLEDB"
            ' Port 1433 is appended to the data source, and DBMSSOCN selects the TCP/IP network
            ' library.
            ComCSB.DataSource = ProductIP & CString & ",1433"
            ComCSB("Network Library") = "DBMSSOCN"
            ComCSB("Initial Catalog") = InitCat
            ComCSB("user id") = "store"
            ComCSB("password") = "YOUR_PASSWORD"
            Dim ComStr As String = ComCSB.ConnectionString

            Dim scaCon As OleDbConnection = New OleDbConnection(ComStr)

            ' TOP limits the server to MaxRecs rows before the digit filter runs, so fewer than
            ' MaxRecs rows may be kept from this source.
            sql = "Select top " & MaxRecs & " * from R1POS_PRODUCT_DETAILS inner Join "
            sql = sql & "(R1POS_INVENTORY_DETAILS INNER JOIN R1POS_PRICING_DETAILS ON R1POS_INVENTORY_DETAILS.PLU=R1POS_PRICING_DETAILS.PLU) "
            sql = sql & "ON R1POS_PRODUCT_DETAILS.PLU=R1POS_INVENTORY_DETAILS.PLU "
            sql = sql & " where R1POS_PRODUCT_DETAILS.SEARCHCODE1 like ?"
            ' FromPart lets the caller continue after a previous page: only codes sorting strictly
            ' after it are returned.
            If FromPart > "" Then
                sql = sql & " and R1POS_PRODUCT_DETAILS.SEARCHCODE1 >?"
            End If
            sql = sql & " Order By R1POS_PRODUCT_DETAILS.SEARCHCODE1"
            da = New OleDbDataAdapter(sql, scaCon)
            ' OleDb placeholders are positional, so parameters must be added in the order their
            ' "?" marks appear: the Part prefix first, then FromPart.
            da.SelectCommand.Parameters.AddWithValue("?", Part & "%")
            If FromPart > "" Then da.SelectCommand.Parameters.AddWithValue("?", FromPart)
            d.Clear()
            da.Fill(d, "tbl")

            If d.Tables(0).Rows.Count > 0 Then
                cv = Mid(Part, Len(Part), 1)
                Dim mp As Boolean = False
                If cv >= "0" And cv <= "9" Then mp = True
                For r = 0 To d.Tables(0).Rows.Count - 1
                    Dim okrec As Boolean = True
                    If mp = True And Len(d.Tables(0).Rows(r)("SEARCHCODE1")) > Len(Part) Then
                        cv = Mid(d.Tables(0).Rows(r)("SEARCHCODE1"), Len(Part) + 1, 1)
                        If cv >= "0" And cv <= "9" Then
                            okrec = False
                        End If
                    End If
                    If okrec = True Then
                        If Recs < MaxRecs Then
                            Recs = Recs + 1
                            FldList(0) = Trim(Str(Recs))
                            FldList(1) = dxtrim(d.Tables(0).Rows(r)("SEARCHCODE1") & "")
                            FldList(2) = dxtrim(d.Tables(0).Rows(r)("LDESCR") & "")
                            ' SCA rows use a fixed "SCA" brand and RETAIL2 as price, leave cost
                            ' blank, and put PLU, DCQTYONHAND and the whole-number QTYONHAND in
                            ' the OEM, BarCode and Status slots.
                            FldList(3) = "SCA"
                            FldList(4) = dxtrim(d.Tables(0).Rows(r)("SUPPLIER") & "")
                            FldList(5) = Format(Val(d.Tables(0).Rows(r)("RETAIL2") & ""), "#########.#0")
                            FldList(6) = " "
                            FldList(7) = dxtrim(d.Tables(0).Rows(r)("PLU") & "")
                            FldList(8) = dxtrim(d.Tables(0).Rows(r)("DCQTYONHAND") & "")
                            FldList(9) = Format(Val(d.Tables(0).Rows(r)("QTYONHAND") & ""), "#######0")
                            xRec(Recs) = String.Join("~_", FldList)
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Pricing.mdb rows are appended after the SCA rows, continue the same Recs numbering
            ' and share the one MaxRecs cap, so a full SCA result leaves no room for them.
            Dim TPConnstr As String = JetConnString(DBLocation & "Pricing.mdb", False)
            Dim TPCon As OleDbConnection = New OleDbConnection(TPConnstr)

            sql = "Select Part,[Desc],Brand,Supplier,RefPrice,Price,SPCode,BarCode from Pricing "
            ' Brand is always part of this filter, even when it is empty.
            sql = sql & "where Part like ? and Brand = ? Order by Part"
            da = New OleDbDataAdapter(sql, TPCon)
            da.SelectCommand.Parameters.AddWithValue("?", Part & "%")
            da.SelectCommand.Parameters.AddWithValue("?", Brand & "")
            ' Clearing drops the SCA rows but keeps the "tbl" table; Fill adds the Pricing columns
            ' to it, so Tables(0) is still the table read below by column name.
            d.Clear()
            da.Fill(d, "tbl")

            If d.Tables(0).Rows.Count > 0 Then
                cv = Mid(Part, Len(Part), 1)
                Dim mp As Boolean = False
                If cv >= "0" And cv <= "9" Then mp = True
                For r = 0 To d.Tables(0).Rows.Count - 1
                    Dim okrec As Boolean = True
                    If mp = True And Len(d.Tables(0).Rows(r)("Part")) > Len(Part) Then
                        cv = Mid(d.Tables(0).Rows(r)("Part"), Len(Part) + 1, 1)
                        If cv >= "0" And cv <= "9" Then
                            okrec = False
                        End If
                    End If
                    If okrec = True Then
                        If Recs < MaxRecs Then
                            Recs = Recs + 1
                            FldList(0) = Trim(Str(Recs))
                            FldList(1) = dxtrim(d.Tables(0).Rows(r)("Part") & "")
                            FldList(2) = dxtrim(d.Tables(0).Rows(r)("Desc") & "")
                            FldList(3) = dxtrim(d.Tables(0).Rows(r)("Brand") & "")
                            FldList(4) = dxtrim(d.Tables(0).Rows(r)("Supplier") & "")
                            ' RefPrice goes to the Price slot, Price to the Cost slot and SPCode
                            ' to the OEM slot, and Status is a single space.
                            FldList(5) = Format(Val(d.Tables(0).Rows(r)("RefPrice") & ""), "#########.#0")
                            FldList(6) = Format(Val(d.Tables(0).Rows(r)("Price") & ""), "#########.#0")
                            FldList(7) = dxtrim(d.Tables(0).Rows(r)("SPCode") & "")
                            FldList(8) = dxtrim(d.Tables(0).Rows(r)("BarCode") & "")
                            FldList(9) = " "
                            xRec(Recs) = String.Join("~_", FldList)
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If
            ' The header is split, its slot 0 is set to the final Recs, and it is rejoined; 3 SCA
            ' rows plus 2 Pricing rows give "5".
            FldList = Split(xRec(0), "~_")
            FldList(0) = Recs
            xRec(0) = String.Join("~_", FldList)

            ' Slots past Recs are dropped, leaving the header plus Recs lines.
            ReDim Preserve xRec(Recs)
            ReturnData = String.Join("~|", xRec)
            Return ReturnData

        Catch exp As Exception
            Return "!" & exp.Message
        End Try

    End Function

End Class

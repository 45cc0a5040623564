Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.IO
Imports System.Math
Imports System.Xml.Serialization
Imports DAO


Partial Public Class Online
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Runs a DAO SQL query against an Access database and returns it as text, with rows joined by
    ''' "~|" and fields by "~_". The first line holds the total count from a separate COUNT query
    ''' followed by the field names. Each data line starts with a 1-based sequence number, followed
    ''' by values formatted by field type. Any "instkqty" column is replaced by a stock quantity
    ''' looked up for the row's Part in the consignment warehouse.
    ''' </summary>
    <WebMethod()> _
    Function GetLDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim DBE As New DAO.DBEngine
        Dim CsgnWHC As String
        Dim ReturnString, ReturnString1 As String
        Dim objRs, objRsA As DAO.Recordset
        Dim objOpt2Rs As DAO.Recordset
        Dim I As Integer, J As Integer
        Dim RecCount As Integer
        Dim SrchSql2 As String
        Dim FldList(), RowList() As String
        Dim Ctr, FldCount As Integer
        Dim obField As DAO.Field
        Dim objDe As DAO.Database
        Dim SrQty As String
        Dim RecCountString As Integer
        Dim StkQty As Single
        Dim SrchPart As String
        Dim ErrMessage As String
        Try
            ' Resolves the folder. "." means the application's base folder. A value with no
            ' backslash is read as a dotted path: "a.b" becomes "a\b", and "data" becomes "\data".
            ' An empty value uses a fixed default folder, and a trailing backslash is always
            ' ensured, so "data" ends as "\data\".
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ' The query arrives with "^" standing for "&" and "`" standing for "<", and these are
            ' turned back here.
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")
            objDe = DBE.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            objOpt2Rs = objDe.OpenRecordset("Info")
            objRsA = objDe.OpenRecordset("ProdCsgn")
            objRsA.Index = "Part"
            ' The consignment warehouse code is taken from the first record of Info.
            CsgnWHC = Trim(objOpt2Rs.Fields("CsgnWH").Value & "")
            'get record count for total query
            I = InStr(LCase(SrchSQL), "from ")
            J = InStr(LCase(SrchSQL), "order by")
            If J > 0 Then
                SrchSql2 = "Select Count (*) " + Mid(SrchSQL, I, J - I - 1)
            Else
                SrchSql2 = "Select Count (*) " + Mid(SrchSQL, I)
            End If

            objRs = objDe.OpenRecordset(SrchSql2)
            SrQty = 0
            If objRs.RecordCount > 0 Then
                SrQty = objRs.Fields(0).Value
            End If
            objRs.Close()

            'get first record of main query
            objRs = objDe.OpenRecordset(SrchSQL)
            If objRs.RecordCount > 0 Then
                ' DAO counts only the records it has visited, so MoveLast is needed before
                ' RecordCount gives the full total.
                objRs.MoveFirst()
                objRs.MoveLast(0)
            End If
            FldCount = objRs.Fields.Count
            RecCount = objRs.RecordCount
            ' Slot 0 holds the count or the sequence number, and slots 1 to FldCount hold the
            ' fields. RowList slot 0 is the header line and slots 1 to RecCount are the rows.
            ReDim FldList(FldCount)
            'now get records required in one go
            ReDim RowList(RecCount)
            Ctr = 0
            ' Str puts a leading space before positive numbers, and Trim removes it.
            FldList(Ctr) = Trim(Str(SrQty))
            For Each obField In objRs.Fields
                Ctr = Ctr + 1
                FldList(Ctr) = obField.Name
            Next
            RowList(0) = String.Join("~_", FldList)


            I = 0
            If objRs.RecordCount > 0 Then
                objRs.MoveFirst()
                Do While objRs.EOF = False
                    I = I + 1
                    Ctr = 0
                    FldList(Ctr) = Trim(Str(I))

                    For Each obField In objRs.Fields
                        Ctr = Ctr + 1
                        ' Nulls, blank text and values starting with a NUL character all become a
                        ' single space. Appending " " before Asc keeps it from failing on an empty
                        ' string.
                        If objRs.Fields.Item(obField.Name).Value Is System.DBNull.Value Then
                            FldList(Ctr) = " "
                        Else
                            FldList(Ctr) = Trim(objRs.Fields.Item(obField.Name).Value & "")
                            If Trim(objRs.Fields.Item(obField.Name).Value & "") = "" Or Asc(objRs.Fields.Item(obField.Name).Value & " ") = 0 Then
                                FldList(Ctr) = " "
                            End If
                        End If
                        ' Type-specific formatting overrides the text above. Dates become
                        ' dd/MM/yyyy, and anything that is not a date becomes a space.
                        If objRs.Fields.Item(obField.Name).Type = DAO.DataTypeEnum.dbDate Then
                            If IsDate(objRs.Fields.Item(obField.Name).Value) Then
                                FldList(Ctr) = Format(objRs.Fields.Item(obField.Name).Value, "dd/MM/yyyy")
                            Else
                                FldList(Ctr) = " "
                            End If

                        ElseIf objRs.Fields.Item(obField.Name).Type = DAO.DataTypeEnum.dbDouble Then

                            If objRs.Fields.Item(obField.Name).Value Is System.DBNull.Value Then
                                FldList(Ctr) = "0"
                            Else
                                ' Doubles and Longs are rounded to whole numbers, so 12.6 gives
                                ' "13", and null gives "0".
                                FldList(Ctr) = Format(Val(objRs.Fields.Item(obField.Name).Value), "########0")
                            End If

                        ElseIf objRs.Fields.Item(obField.Name).Type = DAO.DataTypeEnum.dbSingle Then
                            If objRs.Fields.Item(obField.Name).Value Is System.DBNull.Value Then
                                FldList(Ctr) = "0.00"
                            Else
                                ' Singles and Currency values get two decimals, so 3.5 gives
                                ' "3.50", and null gives "0.00".
                                FldList(Ctr) = Format(Val(objRs.Fields.Item(obField.Name).Value), "#########.#0")
                            End If
                        ElseIf objRs.Fields.Item(obField.Name).Type = DAO.DataTypeEnum.dbLong Then
                            If objRs.Fields.Item(obField.Name).Value Is System.DBNull.Value Then
                                FldList(Ctr) = "0"
                            Else
                                FldList(Ctr) = Format(Val(objRs.Fields.Item(obField.Name).Value), "########0")
                            End If
                        ElseIf objRs.Fields.Item(obField.Name).Type = DAO.DataTypeEnum.dbCurrency Then
                            If objRs.Fields.Item(obField.Name).Value Is System.DBNull.Value Then
                                FldList(Ctr) = "0.00"
                            Else
                                FldList(Ctr) = Format(Val(objRs.Fields.Item(obField.Name).Value), "#########.#0")
                            End If
                        End If
                        ' The stored value is replaced by a ProdCsgn seek on (Part, warehouse), so
                        ' any query selecting InStkQty must also select Part. No match yields 0.
                        If LCase(obField.Name) = "instkqty" Then
                            SrchPart = Trim(objRs.Fields("Part").Value & "")
                            objRsA.Seek("=", SrchPart, CsgnWHC)
                            If Not objRsA.NoMatch Then
                                StkQty = Val(objRsA.Fields("InStkqty").Value & "")
                            Else
                                StkQty = 0
                            End If
                            FldList(Ctr) = Format(StkQty, "########0")
                        End If
                        ' Any NUL characters left in the value are replaced by spaces before it is
                        ' joined.
                        FldList(Ctr) = FldList(Ctr).Replace(ControlChars.NullChar, " ")

                    Next
                    RowList(I) = String.Join("~_", FldList)





                    objRs.MoveNext()
                Loop
                ReturnString = String.Join("~|", RowList)
            End If


            objRs.Close()
            objOpt2Rs.Close()
            objRsA.Close()
            objDe.Close()
            ReturnString1 = ReturnString
            Return ReturnString1

        Catch ex As Exception
            ErrMessage = "!" & ex.Message
            If objDe IsNot Nothing Then objDe.Close()
            Return ErrMessage

        End Try
    End Function

    ''' <summary>
    ''' Writes one order as a "|"-delimited text file built from the Pbstrans table (header data,
    ''' row 0 only) and the Stktrans table (order lines). The file is named after the pack-slip
    ''' number. It returns PackSlipNo, or "!" plus the error message.
    ''' </summary>
    Function UpdateCustomerOrderAsFile(ByVal customerorderds As DataSet, ByVal DBLocation As String, ByVal PackSlipNo As String) As String

        Dim lRetval As String
        Dim NewPart As String
        Dim ACustcode As String
        Dim ErrMessage As String
        Dim SessionCode As String
        Dim SessionKey As String
        Dim KeyString As String
        Dim TLine As String
        Dim OrderNo As String
        Dim Ctr As Integer
        Dim Remarks As Object
        Dim NewSO As String
        Dim DateStr As String
        Dim DueDate As Date
        Dim BatchNo As String
        Dim lFileName, BatchNoS As String
        Dim lFile As FileStream
        Dim TLine2 As String
        Dim J, I As Integer
        Dim Courier As String
        Dim SQLString As String
        Dim OrderNos() As String
        Dim RwCtr As Integer
        Dim SOCtr As Integer
        Dim NewSeq As String
        Dim NewOrd As String
        Dim dt As DataTable, VelvatixTrans As DataTable, StkTrans As DataTable, DocTrans As DataTable, ChargeTrans As DataTable
        Dim PartNo As String
        Dim TotLines As Long
        Dim RefPart As String
        Dim NewPrice As String
        Dim ImpSONoS As String
        Dim StkRow As Integer
        Dim CustPartRef, Price, MultiCurrRate As String
        Dim TLine1 As String
        Dim NewLine As String
        Dim sw1 As StreamWriter
        Dim NowTime As String
        Try

            VelvatixTrans = customerorderds.Tables("Pbstrans")
            StkTrans = customerorderds.Tables("Stktrans")
            TLine1 = ""
            TLine = ""
            NewLine = "|"

            StkRow = StkTrans.Rows.Count
            DueDate = VelvatixTrans.Rows(0).Item("DueDate")
            DateStr = Now.ToString("ddMMyy")
            NowTime = Now.ToString("hhmmss")
            ACustcode = VelvatixTrans.Rows(0).Item("CustCode")
            OrderNo = VelvatixTrans.Rows(0).Item("OrderNo")
            Courier = VelvatixTrans.Rows(0).Item("Courier")
            Remarks = VelvatixTrans.Rows(0).Item("Email")
            ' Builds an 8-digit zero-padded batch number: pack slip "1234" gives 10001234, and
            ' replacing the first digit gives "00001234".
            TotLines = 10000000 + Val(PackSlipNo)
            BatchNoS = Trim(Str(TotLines))
            Mid(BatchNoS, 1, 1) = "0"
            ' Despite its name, OrderNos holds a snapshot of each line's Part, used for the
            ' duplicate check below.
            ReDim OrderNos(StkTrans.Rows.Count)

            Ctr = 0
            For RwCtr = 0 To StkTrans.Rows.Count - 1
                OrderNos(RwCtr) = StkTrans.Rows(RwCtr).Item("Part")
            Next
            ' Merges duplicate parts into their first occurrence and zeroes the later ones.
            ' Quantities A 2, B 1, A 3 become A 5, B 1, A 0, and the zeroed line then fails the
            ' Ord > 0 filter.
            For RwCtr = 0 To StkTrans.Rows.Count - 1
                PartNo = StkTrans.Rows(RwCtr).Item("Part")
                For SOCtr = RwCtr + 1 To StkTrans.Rows.Count - 1
                    If SOCtr <> RwCtr Then
                        If OrderNos(SOCtr) = PartNo Then
                            StkTrans.Rows(RwCtr).Item("Ord") = Val(StkTrans.Rows(RwCtr).Item("Ord")) + Val(StkTrans.Rows(SOCtr).Item("Ord"))
                            StkTrans.Rows(SOCtr).Item("Ord") = 0
                        End If
                    End If
                Next
            Next
            ' Counts the lines that will be written, for the header. This filter must stay
            ' identical to the one in the writing loop below.
            Ctr = 0
            For RwCtr = 0 To StkTrans.Rows.Count - 1
                If StkTrans.Rows(RwCtr).Item("Status") <> "DTS" And StkTrans.Rows(RwCtr).Item("Status") <> "X" And Val(StkTrans.Rows(RwCtr).Item("Ord")) > 0 Then
                    Ctr = Ctr + 1
                End If
            Next
            lFileName = BatchNoS & ".soi"
            ' FileMode.Create overwrites any earlier file for the same batch number.
            lFile = New FileStream("d:\expdata\" & lFileName, FileMode.Create, FileAccess.Write, FileShare.None)

            sw1 = New StreamWriter(lFile)

            ' The header record holds: type "0", line count, date ddMMyy, time hhmmss (on a
            ' 12-hour clock because of "hh"), customer code, batch number, six empty fields,
            ' courier, fixed text, an empty field, the Email value, an empty field and a fixed
            ' closing value.
            TLine1 = TLine1 & "0" & NewLine

            TLine1 = TLine1 & Trim(Str(Ctr)) & NewLine

            TLine1 = TLine1 & DateStr & NewLine


            TLine1 = TLine1 & NowTime & NewLine
            TLine1 = TLine1 & ACustcode & NewLine
            TLine1 = TLine1 & BatchNoS & NewLine
            TLine1 = TLine1 & "" & NewLine
            TLine1 = TLine1 & "" & NewLine
            TLine1 = TLine1 & "" & NewLine
            TLine1 = TLine1 & "" & NewLine
            TLine1 = TLine1 & "" & NewLine
            TLine1 = TLine1 & "" & NewLine
            TLine1 = TLine1 & Courier & NewLine
            TLine1 = TLine1 & "EDI Order" & NewLine
            TLine1 = TLine1 & "" & NewLine
            TLine1 = TLine1 + Remarks + NewLine
            TLine1 = TLine1 & "" & NewLine
            TLine1 = TLine1 + "101270"
            sw1.WriteLine(TLine1)

            Ctr = 0
            ' Each line record holds: type "1", a sequence number that restarts at 1, the RefPart
            ' column (held in Price), Part, an empty field, quantity and two empty fields, with no
            ' trailing bar.
            For RwCtr = 0 To StkTrans.Rows.Count - 1
                If StkTrans.Rows(RwCtr).Item("Status") <> "DTS" And StkTrans.Rows(RwCtr).Item("Status") <> "X" And Val(StkTrans.Rows(RwCtr).Item("Ord")) > 0 Then
                    TLine = ""
                    Ctr = Ctr + 1
                    Price = StkTrans.Rows(RwCtr).Item("RefPart")
                    PartNo = StkTrans.Rows(RwCtr).Item("Part")
                    ' Str(Val()) writes the quantity as a plain number, so "5.0" becomes "5".
                    NewSO = Trim(Str(Val(StkTrans.Rows(RwCtr).Item("Ord"))))
                    NewPrice = Trim(Str(Val(StkTrans.Rows(RwCtr).Item("Price"))))
                    TLine = TLine & "1" & NewLine
                    TLine = TLine & Trim(Str(Ctr)) & NewLine
                    TLine = TLine & Price & NewLine
                    TLine = TLine & PartNo & NewLine
                    TLine = TLine & "" & NewLine
                    TLine = TLine & NewSO & NewLine
                    TLine = TLine & "" & NewLine
                    TLine = TLine & "" & ""

                    sw1.WriteLine(TLine)
                End If
            Next
            sw1.Flush()

            sw1.Close()
            lFile.Close()
            lRetval = PackSlipNo
            Return lRetval

        Catch ex As Exception

            ErrMessage = "!" & ex.Message
            Return ErrMessage
        Finally
            ' Runs on every path. It closes the writer, which also closes its stream, or only the
            ' stream if the writer was never created.
            If sw1 IsNot Nothing Then
                sw1.Close()
            ElseIf lFile IsNot Nothing Then
                lFile.Close()
            End If
        End Try

    End Function
    Private Function sortTable(ByVal dt As DataTable) As DataView
        Dim dv As New DataView()
        dv = dt.DefaultView
        dv.Sort = 0

        Dim Ctr As Integer
        For Ctr = 0 To dv.Count - 1

        Next

    End Function

    'Imports DTS Products
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    <WebMethod()> _
    Public Function ImportDTSProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean)
        ' Imports a "|"-delimited product file into the RefPart table, upserting records keyed by
        ' OEM, inside one transaction. A template database is copied in first when needed. It
        ' returns "Success" or "!" plus the error message.
        Dim oEM, Part, sDesc, Brand, Valu, CatCode, MoCode, Spare As String
        Dim Rd As System.IO.StreamReader
        Dim oData As String
        Dim PCtr, ctr As Long
        Dim db1 As String
        Dim Database As String, RowData As Array
        Dim ErrMessage, Fle1 As String, Fle2 As String
        Dim ProductCtr As Long
        Dim RPart As DAO.Recordset, Cat As DAO.Recordset
        Dim DBE As New DAO.DBEngine
        Dim TotalProducts As Long
        Dim PartCtr As Long
        Dim objDe As DAO.Database
        Dim MultiQty As Single
        Dim TotRecs As Long
        Dim Cost, Price As Single
        Dim InTrans As Boolean
        Try
            Rd = File.OpenText(fle)

            Database = db
            ' The template sits in the same folder as the target, with one fixed substring of the
            ' file name replaced by another, compared case-insensitively.
            db1 = Path.Combine(Path.GetDirectoryName(Database), Replace(Path.GetFileName(Database), "velvatix", "pbz", Compare:=CompareMethod.Text))
            ' The template is copied when a fresh database is requested or when the target file
            ' does not exist yet.
            If CreateNew Or Not File.Exists(Database) Then
                FileCopy(db1, Database)
            End If
            objDe = DBE.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
            RPart = objDe.OpenRecordset("RefPart")
            RPart.Index = "OEM"

            Cat = objDe.OpenRecordset("Category")
            Cat.Index = "GroupCode"

            ' The first line is read and discarded as a header.
            oData = Rd.ReadLine()

            ' InTrans follows whether this transaction is still open, so the Catch rolls back only
            ' when needed.
            DBE.BeginTrans()
            InTrans = True

            Do
                oData = Rd.ReadLine()
                If oData Is Nothing Then Exit Do
                ' Each line needs at least ten fields, or indexing raises and the whole import
                ' rolls back. Quotes are stripped, and Val turns a non-numeric cost or price into
                ' 0.
                RowData = oData.Split("|")
                oEM = RowData(0).ToString.Replace(Chr(34), "")
                Part = RowData(1).ToString.Replace(Chr(34), "")
                sDesc = RowData(2).ToString.Replace(Chr(34), "")
                Brand = RowData(3).ToString.Replace(Chr(34), "")
                Cost = Val(RowData(4).ToString.Replace(Chr(34), ""))
                Price = Val(RowData(5).ToString.Replace(Chr(34), ""))
                Valu = RowData(6).ToString.Replace(Chr(34), "")
                CatCode = RowData(7).ToString.Replace(Chr(34), "")
                Spare = RowData(8).ToString.Replace(Chr(34), "")
                MoCode = RowData(9).ToString.Replace(Chr(34), "")


                ' Only OEM codes longer than nine characters are imported. Shorter lines are still
                ' counted in TotRecs.
                If Len(oEM) > 9 Then
                    RPart.Seek("=", oEM)
                    If RPart.NoMatch Then
                        RPart.AddNew()
                    Else
                        RPart.Edit()
                    End If
                    RPart.Fields("OEM").Value = oEM
                    ' Text fields are overwritten only when the new value compares above "."
                    ' (empty values keep the stored value), and each is cut to the field size.
                    If oEM > "." Then RPart.Fields("BarCode").Value = Mid$(oEM, 1, RPart.Fields("BarCode").Size)
                    If Part > "." Then RPart.Fields("Part").Value = Mid(Part, 1, RPart.Fields("Part").Size)
                    If sDesc > "." Then RPart.Fields("Desc").Value = Mid(sDesc, 1, RPart.Fields("Desc").Size)
                    If Brand > "." Then RPart.Fields("Brand").Value = Mid(Brand, 1, RPart.Fields("Brand").Size)
                    ' Status, Cost and PriceA are always overwritten, and MfgCode below is written
                    ' even when empty.
                    RPart.Fields("Status").Value = "DTS"
                    PartCtr = PartCtr + 1
                    RPart.Fields("Cost").Value = Cost
                    RPart.Fields("PriceA").Value = Price

                    If MultiQty > 1 Then RPart.Fields("PackSize").Value = Mid(Trim(MultiQty.ToString), 1, RPart.Fields("PackSize").Size)

                    If CatCode > "." Then RPart.Fields("Category").Value = Mid(CatCode, 1, RPart.Fields("Category").Size)
                    RPart.Fields("MfgCode").Value = Mid(MoCode, 1, RPart.Fields("MfgCode").Size)
                    ' Update type 1 is a regular update, and False does not force the write.
                    RPart.Update(1, False)

                End If
                TotRecs = TotRecs + 1
                ' Every 1000 lines the thread yields and progress is reported. A False return from
                ' UpdateProgress stops reading, but the rows read so far are still committed.
                If TotRecs Mod 1000 = 0 Then
                    System.Threading.Thread.Sleep(0)
                    If Not UpdateProgress("FileUpdate", TotRecs) Then Exit Do
                End If
            Loop

            DBE.CommitTrans()
            InTrans = False

            RPart.Close()
            Cat.Close()
            objDe.Close()
            Return "Success"
        Catch ex As Exception
            ErrMessage = "!" & ex.Message
            If InTrans Then DBE.Rollback()
            If objDe IsNot Nothing Then objDe.Close()
            Return ErrMessage
        Finally
            ' Runs on every path, so the input file is released even after a failure or rollback.
            If Rd IsNot Nothing Then Rd.Close()
        End Try
    End Function

End Class

Imports System.Web.Services
Imports TalviTo.TransactionUpdate
Imports System.Web.Services.Protocols
Imports Microsoft.Win32
Imports System.IO
Imports System.DateTime
Imports System.Data.DataSet
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility
Imports System.Web
Imports GARNOLIX
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO.Compression
Partial Public Class Online
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Applies a batch of rows, sent as one delimited string, to table dxTable inside one DAO
    ''' transaction, and returns "Success" or "!" plus the error text. The first record of dx names
    ''' the columns. Each later record is a row whose first data field is the first seek key, and
    ''' dxIndexCount (1, 2 or 3) says how many leading data fields make up the dxIndexName key.
    ''' Depending on table and transaction type, each saved row can also drive statistics, payment,
    ''' stocktake, kit and order-number updates.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateDX(ByVal dx As String, ByVal dxTable As String, ByVal dxIndexName As String, ByVal dxIndexCount As Integer, ByVal StoreCode As String, ByVal DBLocation As String) As String
        Dim i As Integer
        Dim DBEng As New DAO.DBEngine

        Dim InTrans As Integer
        InTrans = 0
        Dim fields As Integer
        Dim rec As DAO.Recordset
        Dim Pbsdate As Object
        Dim countrec As Integer
        Dim dxsplit() As String
        Dim dxstring() As String
        Dim dxupper As Integer
        Dim dxfields() As String
        Dim PeachDB As DAO.Database
        Dim db As Integer
        Dim delim As String
        Dim delim1 As String
        Dim delim2 As String
        Dim chkupdate As Boolean
        Dim primarybutton As Boolean

        Dim hdr As Boolean
        Dim ok As Boolean

        Dim br As System.IO.StreamReader

        Dim temp As Long
        Dim temp1 As Long
        Dim PackSlip As Long
        Dim RecBatchNo As Long
        Dim countpbs As DAO.Recordset
        Dim pcrec As DAO.Recordset
        Dim screc As DAO.Recordset
        Dim pcQry As DAO.QueryDef
        Dim scQry As DAO.QueryDef

        Dim pcSQL As String
        Dim ScSQL As String
        Dim ex As Exception

        ' An empty dx is replaced by the contents of c:\dx.txt when that file exists; otherwise
        ' the empty batch yields only a header segment, nothing is written and "Success" is
        ' returned.
        If String.IsNullOrEmpty(dx) AndAlso System.IO.File.Exists("c:\dx.txt") Then
            br = System.IO.File.OpenText("c:\dx.txt")
            dx = br.ReadToEnd
            br.Close()
        End If

        ' A location starting with "./" is taken relative to the application's base directory,
        ' e.g. "./data" becomes the base directory followed by "data", with forward slashes turned
        ' into backslashes.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        ' A location with no backslash is read as dotted: each dot becomes a backslash, e.g.
        ' "shop.data" becomes "shop\data", and a name with no dot at all gets a leading backslash,
        ' e.g. "store1" becomes "\store1".
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then
                DBLocation = "\" & DBLocation
            End If
            For i = 1 To Len(DBLocation)
                If Mid(DBLocation, i, 1) = "." Then
                    Mid(DBLocation, i, 1) = "\"
                End If
            Next
        End If

        ' With no location given, the folder c:\pbsvb is used.
        If DBLocation = "" Then
            DBLocation = "c:\pbsvb"
        End If


        ' Callers send "^" for "&" and a backtick for "<"; they are turned back here, before any
        ' splitting, so a literal "^" or backtick can never reach the database.
        For i = 1 To Len(dx)
            If Mid(dx, i, 1) = "^" Then
                Mid(dx, i, 1) = "&"
            End If
            If Mid(dx, i, 1) = "`" Then
                Mid(dx, i, 1) = "<"
            End If
        Next

        Dim PeachDB2 As DAO.Database = Nothing

        Try
            ' Both files open with the dbPwd password: VELVATIX.Mdb holds dxTable and the Info
            ' record, while PBO.Mdb is used only when the batch's first key starts with SO or CO.
            PeachDB = DBEng.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            PeachDB2 = DBEng.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
            countpbs = PeachDB.OpenRecordset("Info")
            rec = PeachDB.OpenRecordset(dxTable)
            rec.Index = dxIndexName

            ' InTrans records that BeginTrans ran, so the handler rolls back only a transaction
            ' that exists; an error while opening the databases skips the rollback.
            DBEng.BeginTrans()
            InTrans = -1
            countpbs.MoveFirst()
            Pbsdate = Format(countpbs.Fields("VelvatixDate").Value, "dd/MM/yyyy")
            ' The two-character escapes become single marker characters before splitting. "~~" is
            ' replaced first, so a doubled tilde is consumed before delimiters are found: "a~~|b"
            ' becomes "a", the marker and "|b", which stays one field instead of ending the
            ' record. The "~~" marker is never turned back and is stored as it is.
            delim = Chr(149)
            delim1 = Chr(151)
            delim2 = Chr(155)
            dx = dx.Replace("~~", delim)
            dx = dx.Replace("~_", delim1)
            dx = dx.Replace("~|", delim2)
            dxsplit = dx.Split(delim2)

            dxupper = 0
            ' Segment 0 is the header: its fields, copied into dxstring, are the column names, and
            ' position 0 is never written. Each later segment lines up with it by position, so
            ' dxfields(i) is written to column dxstring(i).
            dxfields = dxsplit(0).Split(delim1)
            dxupper = dxfields.GetUpperBound(0)
            ReDim dxstring(dxupper)
            fields = 0
            For fields = 0 To dxupper
                dxstring(fields) = dxfields(fields)
            Next
            ' countrec is the upper bound, so data segments run from 1 to countrec; a trailing
            ' "~|" leaves an empty last segment, which the length check below treats as the end of
            ' the batch.
            countrec = dxsplit.GetUpperBound(0)

            For db = 1 To countrec
                dxfields = dxsplit(db).Split(delim1)
                ' A record with fewer than two fields stops the whole loop, not just that record,
                ' so rows after it are ignored.
                If dxfields.Length < 2 Then
                    Exit For
                End If
                ' Only the first data record decides the target: a key starting with SO or CO
                ' switches to the same-named table in PBO.Mdb for the rest of the batch, and hdr
                ' then forces every row to be added as new.
                If db = 1 AndAlso (Mid(dxfields(1), 1, 2) = "SO" Or Mid(dxfields(1), 1, 2) = "CO") Then
                    rec.Close()
                    rec = Nothing
                    rec = PeachDB2.OpenRecordset(dxTable)
                    rec.Index = dxIndexName
                    hdr = True
                End If
                ' A row is handled only when its key is non-blank (compares above a space) or the
                ' first header column is UID.
                If dxfields(1) > " " Or UCase(dxstring(1)) = "UID" Then
                    ' The string fields are passed to Seek as key values, so dxIndexCount has to
                    ' match the number of fields in dxIndexName.
                    If dxIndexCount = 3 Then
                        rec.Seek("=", dxfields(1), dxfields(2), dxfields(3))
                    Else
                        If dxIndexCount = 2 Then
                            rec.Seek("=", dxfields(1), dxfields(2))
                        Else
                            rec.Seek("=", dxfields(1))
                        End If
                    End If
                    If Not rec.NoMatch Then
                        chkupdate = True
                    Else
                        chkupdate = False
                    End If
                    ' For stktrans under the idline index, a row whose second key is empty is
                    ' looked up again by ID on the first key alone, and the original index is
                    ' restored so later rows seek on it.
                    If chkupdate = False And LCase(dxIndexName) = "idline" And dxfields(2) = "" And LCase(dxTable) = "stktrans" Then
                        rec.Index = "ID"
                        rec.Seek("=", dxfields(1))
                        If Not rec.NoMatch Then
                            chkupdate = True
                        Else
                            chkupdate = False
                        End If
                        rec.Index = dxIndexName
                    End If
                    If hdr = True Then
                        chkupdate = False
                    End If
                    ok = False
                    ' New rows are always written. An existing row is edited only outside
                    ' pbstrans, stktrans and invpmt, so a resent transaction or payment is not
                    ' applied twice. Existing product, customer or supplier rows whose second
                    ' field is "A" are also left alone.
                    If chkupdate = False Or (LCase(dxTable) <> "pbstrans" And LCase(dxTable) <> "stktrans" And LCase(dxTable) <> "invpmt") Then
                        ok = True
                    End If
                    If (LCase(dxTable) = "product" Or LCase(dxTable) = "customer" Or LCase(dxTable) = "supplier") And chkupdate = True And dxfields(2) = "A" Then
                        ok = False
                    End If
                    If ok = True Then
                        ' primarybutton decides, further down, whether the edited row is saved;
                        ' the payment checks can clear it.
                        primarybutton = True
                        If chkupdate = True Then
                            If EditRec(rec) = False Then
                                Throw New Exception("Error-Edit " & rec.Name & "-" & errorMessage)
                            End If
                        Else
                            If AddNewRec(rec) = False Then
                                Throw New Exception("Error-AddNew " & rec.Name & "-" & errorMessage)
                            End If
                        End If

                        ' Columns are written by header name, skipping UID. For field type 10, a
                        ' non-empty value is cut to the field Size; e.g. 25 characters into a Size
                        ' 20 field keeps the first 20. Type 8 is set only when the text parses as
                        ' a date, and any other type only when it is non-empty, so an empty field
                        ' never clears a stored value.
                        For fields = 1 To dxupper
                            If UCase(dxstring(fields)) <> "UID" Then
                                If rec.Fields(dxstring(fields)).Type = 10 Then
                                    If dxfields(fields) > "" Then
                                        rec.Fields(dxstring(fields)).Value = Left(dxfields(fields), rec.Fields(dxstring(fields)).Size)
                                    End If
                                Else
                                    If rec.Fields(dxstring(fields)).Type = 8 Then
                                        If IsDate(dxfields(fields)) Then
                                            rec.Fields(dxstring(fields)).Value = dxfields(fields)
                                        End If
                                    Else
                                        If dxfields(fields) > "" Then
                                            rec.Fields(dxstring(fields)).Value = dxfields(fields)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            ' The statistics routines read the row's pending values before it is
                            ' saved. They must run before Source is overwritten with StoreCode
                            ' below, since they are chosen by Source = "STAT". Any result other
                            ' than "Success" throws and rolls back the whole batch.
                            If LCase(dxTable) = "pbstrans" And (Trim(rec.Fields("TrnType").Value & "") = "IE" Or Trim(rec.Fields("TrnType").Value & "") = "TI") AndAlso Trim(rec.Fields("Source").Value & "") = "STAT" Then
                                ' process customer stats
                                Dim errUpd As String
                                errUpd = UpdateCustomerStats(StoreCode, PeachDB, rec)
                                If errUpd <> "Success" Then
                                    Throw New Exception("Error in Customer Stats Update")
                                End If
                            End If

                            If LCase(dxTable) = "stktrans" And (Trim(rec.Fields("TrnType").Value & "") = "IE" Or Trim(rec.Fields("TrnType").Value & "") = "TI") AndAlso Trim(rec.Fields("Source").Value & "") = "STAT" Then
                                ' process product stats
                                If Trim(rec.Fields("PartsLabour").Value & "") = "P" And Trim(rec.Fields("Part").Value & "") > "" Then
                                    Dim errUpd As String
                                    errUpd = UpdateProductStats(StoreCode, PeachDB, rec)
                                    If errUpd <> "Success" Then
                                        Throw New Exception("Error in Product Stats Update")
                                    End If
                                End If
                            End If
                        End If
                        ' Auto WOF
                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            If LCase(dxTable) = "pbstrans" And (Trim(rec.Fields("TrnType").Value & "") = "CG") AndAlso Trim(rec.Fields("Source").Value & "") = "STAT" Then
                            End If
                            ' stktrans CG lines from STAT that carry a part go to UpdateCSGN under
                            ' the same success rule.
                            If LCase(dxTable) = "stktrans" And (Trim(rec.Fields("TrnType").Value & "") = "CG") AndAlso Trim(rec.Fields("Source").Value & "") = "STAT" Then
                                ' process product stats
                                If Trim(rec.Fields("PartsLabour").Value & "") = "P" And Trim(rec.Fields("Part").Value & "") > "" Then
                                    Dim errUpd As String
                                    errUpd = UpdateCSGN(StoreCode, PeachDB, rec)
                                    If errUpd <> "Success" Then
                                        Throw New Exception("Error in UpdateCSGN")
                                    End If
                                End If
                            End If
                        End If
                        ' End Auto WOF

                        If LCase(dxTable) = "invpmt" Then
                            ' Reference prefixes CR and SP route the row to the receipts or
                            ' supplier-payments routine: a result starting with ":" keeps this
                            ' invpmt row from being saved, while one starting with "!" aborts the
                            ' batch.
                            If Mid(rec.Fields("Reference").Value & "", 1, 2) = "CR" Then
                                Dim errUpd As String
                                errUpd = UpdateCustomerReceipts(StoreCode, PeachDB, rec)
                                If Mid(errUpd, 1, 1) = ":" Then
                                    primarybutton = False
                                End If
                                If Mid(errUpd, 1, 1) = "!" Then
                                    Throw New Exception("Error in Customer Receipts Update Applying Invoice " & rec.Fields("InvNo").Value)
                                End If
                            End If
                            If Mid(rec.Fields("Reference").Value & "", 1, 2) = "SP" Then
                                Dim errUpd As String
                                errUpd = UpdateSupplierPayments(StoreCode, PeachDB, rec)
                                If Mid(errUpd, 1, 1) = ":" Then
                                    primarybutton = False
                                End If
                                If Mid(errUpd, 1, 1) = "!" Then
                                    Throw New Exception("Error in Supplier Payments Update Applying Invoice " & rec.Fields("InvNo").Value)
                                End If
                            End If
                        End If

                        If LCase(dxTable) = "pbstrans" Then
                            ' A CR or SP header is saved only if invpmt already holds a row in its
                            ' batch for the same customer or supplier. The code goes in as a query
                            ' parameter and the batch through Val, so neither is spliced in as raw
                            ' text; RecordCount on a freshly opened recordset is zero exactly when
                            ' no rows match.
                            If Mid(rec.Fields("ID").Value & "", 1, 2) = "CR" Then
                                pcSQL = ""
                                pcSQL = "PARAMETERS pCustSupp Text ( 255 ); Select * from invpmt where Batch = " & Val(rec.Fields("BatchNo").Value & "") & " and Reference Like 'CR*' and CustSupp=pCustSupp"
                                pcQry = PeachDB.CreateQueryDef("", pcSQL)
                                pcQry.Parameters("pCustSupp").Value = rec.Fields("CustCode").Value & ""
                                pcrec = pcQry.OpenRecordset()
                                If pcrec.RecordCount = 0 Then
                                    primarybutton = False
                                End If
                                pcrec.Close()
                                pcQry.Close()
                            End If
                            If Mid(rec.Fields("ID").Value & "", 1, 2) = "SP" Then
                                ScSQL = ""
                                ScSQL = "PARAMETERS pCustSupp Text ( 255 ); Select * from invpmt where Batch = " & Val(rec.Fields("BatchNo").Value & "") & " and Reference Like 'SP*' and CustSupp=pCustSupp"
                                scQry = PeachDB.CreateQueryDef("", ScSQL)
                                scQry.Parameters("pCustSupp").Value = rec.Fields("SuppCode").Value & ""
                                screc = scQry.OpenRecordset()
                                If screc.RecordCount = 0 Then
                                    primarybutton = False
                                End If
                                screc.Close()
                                scQry.Close()
                            End If
                        End If

                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            If LCase(dxTable) = "pbstrans" And Trim(rec.Fields("TrnType").Value & "") = "GI" AndAlso Trim(rec.Fields("Source").Value & "") = "STAT" Then
                                Dim errUpd As String
                                ' GI rows add the subtotal to supplier totals and the monthly
                                ' purchase graph through UpdateSupplierStats; matching stktrans
                                ' part lines go to UpdateProductGIStats.
                                errUpd = UpdateSupplierStats(StoreCode, PeachDB, rec)
                                If errUpd <> "Success" Then
                                    Throw New Exception("Error in Supplier Stats Update")
                                End If
                            End If

                            If LCase(dxTable) = "stktrans" And Trim(rec.Fields("TrnType").Value & "") = "GI" AndAlso Trim(rec.Fields("Source").Value & "") = "STAT" Then
                                ' process product stats
                                If Trim(rec.Fields("PartsLabour").Value & "") = "P" And Trim(rec.Fields("Part").Value & "") > "" Then
                                    Dim errUpd As String
                                    errUpd = UpdateProductGIStats(StoreCode, PeachDB, rec)
                                    If errUpd <> "Success" Then
                                        Throw New Exception("Error in ProductGI Stats Update")
                                    End If
                                End If
                            End If
                        End If


                        ' Stocktake (ST) part lines are passed on only while CsgnYN in Info is
                        ' true.
                        If LCase(dxTable) = "stktrans" Then
                            If Trim(rec.Fields("TrnType").Value & "") = "ST" Then
                                If countpbs.Fields("CsgnYN").Value = True Then ' Csgn On
                                    If Trim(rec.Fields("PartsLabour").Value & "") = "P" And Trim(rec.Fields("Part").Value & "") > "" Then
                                        Dim errUpd As String
                                        errUpd = UpdateStocktake(StoreCode, PeachDB, rec)
                                        If errUpd <> "Success" Then
                                            Throw New Exception("Error in Stocktake Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If


                        ' From here on the row carries the store code as Source, and as Area for
                        ' pbstrans, which is why every STAT test above comes first.
                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            rec.Fields("Source").Value = StoreCode
                            If LCase(dxTable) = "pbstrans" Then
                                rec.Fields("Area").Value = StoreCode
                            End If
                        End If

                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            ' A pbstrans CO row takes the next numbers: both Info counters are
                            ' raised by one and saved. For example, PackSlipNo 41 and RecBatchNo 7
                            ' become 42 and 8, giving ID "CO42" and BatchNo 8. Str puts a leading
                            ' space before positive numbers, hence the Trim.
                            If LCase(dxTable) = "pbstrans" And Trim(rec.Fields("TrnType").Value & "") = "CO" Then
                                rec.Fields("Status").Value = "F"
                                If EditRec(countpbs) = False Then
                                    Throw New Exception("Error-Edit " & countpbs.Name & "-" & errorMessage)
                                End If
                                PackSlip = Val(countpbs.Fields("PackSlipNo").Value & "") + 1
                                RecBatchNo = Val(countpbs.Fields("RecBatchNo").Value & "") + 1

                                countpbs.Fields("PackSlipNo").Value = Trim(Str(PackSlip))
                                countpbs.Fields("RecBatchNo").Value = Trim(Str(RecBatchNo))
                                If UpdateRec(countpbs) = False Then
                                    Throw New Exception("Error-Update " & countpbs.Name & "-" & errorMessage)
                                End If

                                rec.Fields("PackSlip").Value = Trim(PackSlip)
                                rec.Fields("ID").Value = "CO" & Trim(PackSlip)
                                rec.Fields("BatchNo").Value = Trim(RecBatchNo)
                                rec.Fields("Source").Value = "ONLINE"

                            End If
                            ' A stktrans CO line reads the counters without raising them, so its
                            ' numbers match a header only when that pbstrans CO was applied
                            ' earlier.
                            If LCase(dxTable) = "stktrans" And Trim(rec.Fields("TrnType").Value & "") = "CO" Then
                                temp = Val(countpbs.Fields("PackSlipNo").Value & "")
                                temp1 = Val(countpbs.Fields("RecBatchNo").Value & "")


                                rec.Fields("PackSlip").Value = Trim(temp)
                                rec.Fields("ID").Value = "CO" & Trim(temp)
                                rec.Fields("Supp").Value = Val(rec.Fields("Ord").Value & "")

                                rec.Fields("BatchNo").Value = Trim(temp1)
                                rec.Fields("Source").Value = "ONLINE"
                            End If
                        End If

                        ' When primarybutton was cleared, Update is not called and the pending
                        ' edit or new row is not saved.
                        If primarybutton = True Then
                            If UpdateRec(rec) = False Then
                                Throw New Exception("Error-Update " & rec.Name & "-" & errorMessage)
                            End If
                        End If

                        ' With AutoKit and CsgnYN both true, the row is found again by its first
                        ' three fields, so this path relies on a three-part stktrans index; an IE
                        ' row then goes to UpdateProductKits.
                        If LCase(dxTable) = "stktrans" Then
                            If countpbs.Fields("AutoKit").Value = True And countpbs.Fields("CsgnYN").Value = True Then
                                rec.Seek("=", dxfields(1), dxfields(2), dxfields(3))
                                If rec.NoMatch = False Then
                                    If Trim(rec.Fields("TrnType").Value & "") = "IE" Then
                                        ' process Product Kits
                                        Dim errUpd As String
                                        errUpd = UpdateProductKits(StoreCode, PeachDB, rec)
                                        If errUpd <> "Success" Then
                                            Throw New Exception("Error in Product Kits Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If

            Next
            ' Commit happens only after every row; any exception above rolls back all of the
            ' batch's changes, including the Info counters and statistics.
            DBEng.CommitTrans()

            countpbs.Close()
            rec.Close()
            PeachDB2.Close()
            PeachDB.Close()
            UpdateDX = Trim("Success")
        Catch ex
            If InTrans = -1 Then
                DBEng.Rollback()
            End If
            ' Whatever was opened is passed to CloseQuietly before the "!" message is returned.
            CloseQuietly(countpbs, rec, PeachDB2, PeachDB)
            UpdateDX = "!" & ex.Message
        End Try

    End Function

End Class

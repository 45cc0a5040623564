Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Math
Imports System.Data.SqlServerCe
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data
Imports DAO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.Sql
Imports System.Web.HttpServerUtility


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Posts handheld stocktake counts into VELVATIX.Mdb in one DAO transaction. For each XML row
    ''' with a UID it updates the Product row and, when an area is given, the ProdCsgn row for
    ''' WHArea. It also writes a stock-transaction record of the quantity difference. The method
    ''' returns "Success", an unmatched-UID message, or the bare error text after rolling back.
    ''' </summary>
    <WebMethod()> _
Public Function UpdatePDAStocktake(ByVal xmlp As String, ByVal DBLocation As String, ByVal WHArea As String, ByVal AddCount As Boolean) As String
        Dim ProdRs2 As Recordset = Nothing
        Dim pdb As DAO.Database = Nothing
        Dim ProdRs As Recordset = Nothing
        Dim ProdCsgnRs As Recordset = Nothing
        Dim StkTransRs As Recordset = Nothing
        Dim InfoRs As Recordset = Nothing
        Dim VelvatixInfoRs As Recordset = Nothing
        Dim cnt As Integer
        Dim db As DAO.DBEngine
        Dim dds As New DataSet
        db = New DAO.DBEngine
        cnt = 0
        ' The client sends XML with "{", "}" and "^" in place of "<", ">" and "&", and these are
        ' restored before parsing.
        xmlp = xmlp.Replace("^", "&")
        xmlp = xmlp.Replace("{", "<")
        xmlp = xmlp.Replace("}", ">")
        Dim res As String
        Try
            ' Only an empty location is defaulted here; the dotted-name and "./" mapping of the
            ' other methods is not applied.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            pdb = db.OpenDatabase((DBLocation & "\VELVATIX.Mdb"), False, False, ";pwd=" & dbPwd)

            ProdRs = pdb.OpenRecordset("Product")

            ProdRs.Index = "UID"

            ProdCsgnRs = pdb.OpenRecordset("ProdCsgn")
            ProdCsgnRs.Index = "Part"
            StkTransRs = pdb.OpenRecordset("Stktrans")
            InfoRs = pdb.OpenRecordset("Info")
            VelvatixInfoRs = pdb.OpenRecordset("VelvatixInfo")
            ProdRs2 = pdb.OpenRecordset("ProdCsgn")
            ProdRs2.Index = "Part"
            StkTransRs.Index = "UID"
            db.BeginTrans()
            ' cnt set to -1 marks the transaction as open, so the catch block rolls back only
            ' after BeginTrans has run.
            cnt = -1
            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim sr As New System.IO.StringReader(xmlp)
            ' The schema is inferred from the XML and only the first table is used. Each row must
            ' carry UID, InStkQty, MinLvlQty, MaxLvlQty and Location columns, since they are read
            ' by name.
            ds.ReadXml(sr, System.Data.XmlReadMode.InferSchema)
            dt = ds.Tables(0)
            Dim cntr As Integer
            Dim fld As String
            Dim cnt1 As Integer
            Dim price1 As Single
            Dim WHQty As Single
            Dim InStkQty As Single
            For cntr = 0 To dt.Rows.Count - 1
                ' Rows whose UID is missing, non-numeric or not above zero are skipped without
                ' error.
                If Val(dt.Rows(cntr).Item("UID")) > 0 Then
                    ProdRs.Seek("=", dt.Rows(cntr).Item("UID"))
                    If ProdRs.NoMatch = False Then
                        If EditRec(ProdRs) = False Then
                            Throw New System.Exception("Error-Edit " & ProdRs.Name & "-" & errorMessage)
                        End If
                    Else
                        ' An unknown UID rolls back every row already applied in this call, and
                        ' the error text is returned instead of "Success".
                        db.Rollback()
                        ProdRs.Close()
                        ProdCsgnRs.Close()
                        ProdRs2.Close()
                        StkTransRs.Close()
                        InfoRs.Close()
                        VelvatixInfoRs.Close()
                        pdb.Close()
                        res = "Error - No Matching UID - " & dt.Rows(cntr).Item("UID")
                        UpdatePDAStocktake = res
                        Exit Function
                    End If

                    ' Price1 is captured before the columns are copied, so a price change can be
                    ' detected further down.
                    price1 = Val(ProdRs.Fields("Price1").Value & "")
                    For cnt1 = 0 To dt.Columns.Count - 1
                        ' Every column other than UID, Part and InStkQty (matched
                        ' case-insensitively) is written to the Product field of the same name. An
                        ' extra column with no matching field therefore raises an error and rolls
                        ' back the whole batch.
                        If UCase(dt.Columns(cnt1).ColumnName) <> "UID" And UCase(dt.Columns(cnt1).ColumnName) <> "PART" And UCase(dt.Columns(cnt1).ColumnName) <> "INSTKQTY" Then

                            fld = dt.Columns(cnt1).ColumnName
                            ' When consignment is on and the area differs from Info.CsgnWH,
                            ' Location is not copied to Product; the area's location is set on
                            ' ProdCsgn below instead.
                            If LCase(fld) = "location" And Trim(WHArea) > "" And InfoRs.Fields("CsgnYN").Value = True And LCase(Trim(WHArea)) <> LCase(Trim(InfoRs.Fields("CsgnWH").Value & "")) Then
                            Else
                                If Not IsDBNull(dt.Rows(cntr)(cnt1)) Then
                                    ' DBNull values leave the field alone. Fields with a DAO type
                                    ' code below 8 get Val of the text, and all others get the
                                    ' trimmed text, with blank or "." stored as a single space.
                                    If ProdRs.Fields(fld).Type < 8 Then
                                        ProdRs.Fields(fld).Value = Val(dt.Rows(cntr)(cnt1))
                                    Else
                                        If Trim(dt.Rows(cntr)(cnt1)) <> "" And Trim(dt.Rows(cntr)(cnt1)) <> "." Then
                                            ProdRs.Fields(fld).Value = Trim(dt.Rows(cntr)(cnt1))
                                        Else
                                            ProdRs.Fields(fld).Value = " "
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    WHQty = 0
                    ' WHQty keeps the quantity before this count (zero for a new ProdCsgn row), so
                    ' the stock transaction can record the difference.
                    If WHArea > "" Then
                        ProdCsgnRs.Seek("=", ProdRs.Fields("Part"), WHArea)
                        If ProdCsgnRs.NoMatch = False Then
                            If EditRec(ProdCsgnRs) = False Then
                                Throw New System.Exception("Error-Edit " & ProdCsgnRs.Name & "-" & errorMessage)
                            End If
                            WHQty = Val(ProdCsgnRs.Fields("InStkQty").Value & "")
                        Else
                            If AddNewRec(ProdCsgnRs) = False Then
                                Throw New System.Exception("Error-AddNew " & ProdCsgnRs.Name & "-" & errorMessage)
                            End If
                            ProdCsgnRs.Fields("Part").Value = ProdRs.Fields("Part").Value
                            ProdCsgnRs.Fields("Area").Value = WHArea
                        End If
                        ' With AddCount the incoming count is added to the stored one instead of
                        ' replacing it. For example, stored 12 and incoming 3 give 15, or 3 when
                        ' replacing.
                        If AddCount = False Then
                            ProdCsgnRs.Fields("InStkQty").Value = Val(dt.Rows(cntr).Item("InStkQty"))
                        Else
                            ProdCsgnRs.Fields("InStkQty").Value = Val(ProdCsgnRs.Fields("InStkQty").Value & "") + Val(dt.Rows(cntr).Item("InStkQty"))
                        End If
                        ' A blank or "." level leaves the stored minimum or maximum unchanged.
                        If Trim(dt.Rows(cntr).Item("MinLvlQty") & "") > "." Then ProdCsgnRs.Fields("MinLvlQty").Value = Val(dt.Rows(cntr).Item("MinLvlQty"))
                        If Trim(dt.Rows(cntr).Item("MaxLvlQty") & "") > "." Then ProdCsgnRs.Fields("MaxLvlQty").Value = Val(dt.Rows(cntr).Item("MaxLvlQty"))
                        InStkQty = Val(ProdCsgnRs.Fields("InStkQty").Value & "")
                        ' The stock value uses the ProdCsgn AveCost. The local quantity subtracts
                        ' Product.CustOrdQty, and its value uses the Product AveCost.
                        ProdCsgnRs.Fields("InStkVal").Value = Val(ProdCsgnRs.Fields("InStkQty").Value & "") * Val(ProdCsgnRs.Fields("AveCost").Value & "")
                        ProdCsgnRs.Fields("LocalQty").Value = Val(ProdCsgnRs.Fields("InStkQty").Value & "") - Val(ProdRs.Fields("CustOrdQty").Value & "")
                        ProdCsgnRs.Fields("LocalVal").Value = Val(ProdCsgnRs.Fields("LocalQty").Value & "") * Val(ProdRs.Fields("AveCost").Value & "")
                        If dt.Rows(cntr)("Location") & "" > "." Then
                            ProdCsgnRs.Fields("Location").Value = dt.Rows(cntr).Item("Location")
                        Else
                            ProdCsgnRs.Fields("Location").Value = " "
                        End If
                        If UpdateRec(ProdCsgnRs) = False Then
                            Throw New System.Exception("Error-Update " & ProdCsgnRs.Name & "-" & errorMessage)
                        End If
                        ' After the area row is saved, Product.InStkQty is replaced with the value
                        ' addCsgn returns for the part.
                        ProdRs.Fields("InStkQty").Value = addCsgn(ProdRs.Fields("Part").Value, pdb)

                    Else
                        ' Without an area, the same count, level and location rules apply directly
                        ' to the Product row.
                        WHQty = Val(ProdRs.Fields("InStkQty").Value & "")

                        If AddCount = False Then
                            ProdRs.Fields("InStkQty").Value = Val(dt.Rows(cntr).Item("InStkQty"))
                        Else
                            ProdRs.Fields("InStkQty").Value = Val(ProdRs.Fields("InStkQty").Value & "") + Val(dt.Rows(cntr).Item("InStkQty"))
                        End If
                        InStkQty = Val(ProdRs.Fields("InStkQty").Value & "")
                        If Trim(dt.Rows(cntr).Item("MinLvlQty") & "") > "." Then ProdRs.Fields("MinLvlQty").Value = Val(dt.Rows(cntr).Item("MinLvlQty"))
                        If Trim(dt.Rows(cntr).Item("MaxLvlQty") & "") > "." Then ProdRs.Fields("MaxLvlQty").Value = Val(dt.Rows(cntr).Item("MaxLvlQty"))
                        If dt.Rows(cntr)("Location") & "" > "." Then
                            ProdRs.Fields("Location").Value = dt.Rows(cntr).Item("Location")
                        Else
                            ProdRs.Fields("Location").Value = " "
                        End If

                    End If
                    ' LocalQty and the stock and local values are recalculated for every posted
                    ' row. STUpdated and LastModified both take Info.VelvatixDate.
                    ProdRs.Fields("LocalQty").Value = calcLocalQty(ProdRs.Fields("Part").Value, ProdRs, InfoRs, ProdRs2) - Val(ProdRs.Fields("CustOrdQty").Value & "")
                    ProdRs.Fields("InStkVal").Value = Val(ProdRs.Fields("InStkQty").Value & "") * Val(ProdRs.Fields("AveCost").Value & "")
                    ProdRs.Fields("LocalVal").Value = Val(ProdRs.Fields("LocalQty").Value & "") * Val(ProdRs.Fields("AveCost").Value & "")
                    ProdRs.Fields("STUpdated").Value = InfoRs.Fields("VelvatixDate").Value
                    ProdRs.Fields("LastModified").Value = InfoRs.Fields("VelvatixDate").Value

                    ' PriceUpdated is stamped only when Price1 moved by more than 0.03. For
                    ' example, 10.00 to 10.05 stamps it, while 10.00 to 10.02 does not.
                    If Abs(price1 - Val(ProdRs.Fields("Price1").Value & "")) > 0.03 Then
                        ProdRs.Fields("PriceUpdated").Value = InfoRs.Fields("VelvatixDate").Value
                    End If



                    ' The new row's UID supplies the ID, which is "ST" plus the UID's last eight
                    ' characters.
                    If AddNewRec(StkTransRs) = False Then
                        Throw New System.Exception("Error-AddNew " & StkTransRs.Name & "-" & errorMessage)
                    End If
                    StkTransRs.Fields("ID").Value = "ST" & Right(Trim(StkTransRs.Fields("UID").Value & ""), 8)
                    StkTransRs.Fields("Part").Value = ProdRs.Fields("Part").Value & ""
                    If Trim(ProdRs.Fields("Descr").Value & "") > "" Then StkTransRs.Fields("Desc").Value = Left(ProdRs.Fields("Descr").Value & "", StkTransRs.Fields("Desc").Size)
                    StkTransRs.Fields("Reference").Value = "STOCKTAKE"
                    If VelvatixInfoRs.Fields("GLSalesYN").Value = True Then
                        StkTransRs.Fields("Reference").Value = "STOCKTAKE+"
                        StkTransRs.Fields("GLStatus").Value = "VELVATIX"
                    End If
                    ' Supp and Nett hold the change. For example, stored 12, counted 15 and
                    ' AveCost 2.50 give Supp 3 and Nett 7.50.
                    StkTransRs.Fields("Supp").Value = InStkQty - WHQty
                    StkTransRs.Fields("Price").Value = Val(ProdRs.Fields("AveCost").Value & "")
                    StkTransRs.Fields("Nett").Value = (InStkQty - WHQty) * Val(ProdRs.Fields("AveCost").Value & "")
                    StkTransRs.Fields("TrnType").Value = "ST"
                    ' FromArea keeps only the first 10 characters of the area.
                    If Trim(WHArea) > "" Then StkTransRs.Fields("FromArea").Value = Left(WHArea, 10)
                    StkTransRs.Fields("DueDate").Value = InfoRs.Fields("VelvatixDate").Value
                    StkTransRs.Fields("RefNote").Value = "PDA"
                    StkTransRs.Fields("BatchNo").Value = InfoRs.Fields("RecBatchNo").Value
                    StkTransRs.Fields("Instkqty").Value = Val(ProdRs.Fields("instkqty").Value & "")
                    StkTransRs.Fields("WHQty").Value = InStkQty
                    StkTransRs.Fields("EnteredFrom").Value = "PDA"
                    ' The transaction row is saved before the Product row. Both sit in the same
                    ' transaction, so a later failure undoes both.
                    If UpdateRec(StkTransRs) = False Then
                        Throw New System.Exception("Error-Update " & StkTransRs.Name & "-" & errorMessage)
                    End If
                    If UpdateRec(ProdRs) = False Then
                        Throw New System.Exception("Error-Update " & ProdRs.Name & "-" & errorMessage)
                    End If
                End If
            Next
            db.CommitTrans()
            ProdRs.Close()
            ProdCsgnRs.Close()
            ProdRs2.Close()
            StkTransRs.Close()
            InfoRs.Close()
            VelvatixInfoRs.Close()
            pdb.Close()
            res = "Success"

        Catch err As Exception
            ' Unlike GetF11 and UpdateF11, the message is returned here without a "!" prefix.
            If cnt = -1 Then db.Rollback()
            CloseQuietly(ProdRs, ProdCsgnRs, ProdRs2, StkTransRs, InfoRs, VelvatixInfoRs, pdb)
            res = err.Message
        End Try
        UpdatePDAStocktake = res
    End Function




End Class

Imports System.Web.Services

' Members the other Online files call and that were defined nowhere, written from their callers.
Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' One value for a DX cell (GetRefPartsSQLDX, GetSCAPartsDX): trimmed, with the characters that
    ''' would break the text table changed as receivedx does ("_" to "-", "|" to ":", Nul to space).
    ''' </summary>
    Private Function dxtrim(ByVal s As String) As String
        Return Trim(s.Replace("_", "-").Replace("|", ":").Replace(ControlChars.NullChar, " "))
    End Function

    ''' <summary>
    ''' A text value for GetProductRefStatus and GetProductStatusDS: as dxtrim, and a blank value is
    ''' padded to one space, as GetLDX and GetDX send blanks.
    ''' </summary>
    Private Function fnPad(ByVal s As String) As String
        s = dxtrim(s)
        If s = "" Then s = " "
        Return s
    End Function

    ''' <summary>
    ''' Query to DX text (GetIDX, and the GetDX operation of the client contract): the PDA page's
    ''' GetDX gives this answer, so it does the work.
    ''' </summary>
    <WebMethod()> _
    Public Function GetDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Return New PDARequest().GetDX(SrchSQL, DBLocation, db, "")
    End Function

    ''' <summary>
    ''' UpdateDX, a store's invoice header (pbstrans IE/TI, Source STAT): the customer's sales,
    ''' profit and balance, and the customer graph of the due month. The customer counterpart of
    ''' UpdateSupplierStats. Returns "Success" or "!" and the message.
    ''' </summary>
    Private Function UpdateCustomerStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim rsinfo, rsc, rsg As DAO.Recordset
        Try
            rsinfo = pbsdb.OpenRecordset("Info")
            rsc = pbsdb.OpenRecordset("Customer")
            rsc.Index = "CustCode"
            rsg = pbsdb.OpenRecordset("CustGrph")
            rsg.Index = "CustCode"
            Dim code As String = Trim(ps.Fields("CustCode").Value & "")
            Dim sales As Double = Val(ps.Fields("SubTotal").Value & "")
            Dim profit As Double = Val(ps.Fields("Profit").Value & "")
            rsc.Seek("=", code)
            If rsc.NoMatch = False Then
                If EditRec(rsc) = False Then Throw New Exception("Error-Edit " & rsc.Name & "-" & errorMessage)
            Else
                If AddNewRec(rsc) = False Then Throw New Exception("Error-AddNew " & rsc.Name & "-" & errorMessage)
                rsc.Fields("CustCode").Value = code
                For Each f As String In New String() {"Name", "Address1", "Address2", "Address3"}
                    rsc.Fields(f).Value = Trim(ps.Fields(f).Value & "")
                Next
                rsc.Fields("area").Value = StoreCode
                rsc.Fields("RptCode").Value = "PX"
            End If
            rsc.Fields("SalValMtd").Value = Val(rsc.Fields("SalValMtd").Value & "") + sales
            rsc.Fields("SalValYtd").Value = Val(rsc.Fields("SalValYtd").Value & "") + sales
            rsc.Fields("PftValMtd").Value = Val(rsc.Fields("PftValMtd").Value & "") + profit
            rsc.Fields("PftValYtd").Value = Val(rsc.Fields("PftValYtd").Value & "") + profit
            rsc.Fields("TransMtd").Value = Val(rsc.Fields("TransMtd").Value & "") + 1
            rsc.Fields("TransYtd").Value = Val(rsc.Fields("TransYtd").Value & "") + 1
            rsc.Fields("Current").Value = Val(rsc.Fields("Current").Value & "") + Val(ps.Fields("UnPaid").Value & "")
            rsc.Fields("Total").Value = Val(rsc.Fields("Total").Value & "") + Val(ps.Fields("UnPaid").Value & "")
            rsc.Fields("LSale").Value = ps.Fields("DueDate").Value
            If Not IsDate(rsc.Fields("FSale").Value & "") Then rsc.Fields("FSale").Value = ps.Fields("DueDate").Value
            rsc.Fields("LastModified").Value = rsinfo.Fields("VelvatixDate").Value
            If UpdateRec(rsc) = False Then Throw New Exception("Error-Update " & rsc.Name & "-" & errorMessage)

            Dim yr As Integer = Year(ps.Fields("DueDate").Value)
            Dim mth As Integer = Month(ps.Fields("DueDate").Value)
            rsg.Seek("=", code, yr, mth)
            If rsg.NoMatch = False Then
                If EditRec(rsg) = False Then Throw New Exception("Error-Edit " & rsg.Name & "-" & errorMessage)
            Else
                If AddNewRec(rsg) = False Then Throw New Exception("Error-AddNew " & rsg.Name & "-" & errorMessage)
                rsg.Fields("CustCode").Value = code
                rsg.Fields("Year").Value = yr
                rsg.Fields("Month").Value = mth
            End If
            rsg.Fields("SalesVal").Value = Val(rsg.Fields("SalesVal").Value & "") + sales
            rsg.Fields("ProfitVal").Value = Val(rsg.Fields("ProfitVal").Value & "") + profit
            rsg.Fields("Trans").Value = Val(rsg.Fields("Trans").Value & "") + 1
            If UpdateRec(rsg) = False Then Throw New Exception("Error-Update " & rsg.Name & "-" & errorMessage)
            rsinfo.Close()
            rsc.Close()
            rsg.Close()
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' UpdateDX, a store's consignment transfer line (stktrans CG, Source STAT): Supp leaves the
    ''' FromArea (the store when blank) and, when ToArea is given, arrives there.
    ''' </summary>
    Private Function UpdateCSGN(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Try
            Dim fromArea As String = Trim(ps.Fields("FromArea").Value & "")
            If fromArea = "" Then fromArea = StoreCode
            Dim qty As Double = Val(ps.Fields("Supp").Value & "")
            CsgnQtyUpdate(pbsdb, Trim(ps.Fields("Part").Value & ""), fromArea, -qty, 0)
            If Trim(ps.Fields("ToArea").Value & "") > "" Then CsgnQtyUpdate(pbsdb, Trim(ps.Fields("Part").Value & ""), Trim(ps.Fields("ToArea").Value & ""), qty, 0)
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' UpdateDX, a store's stocktake line (stktrans ST with consignment on): the store's stock moves
    ''' by Supp, the counted quantity less the one held before (as UpdatePDAStocktake writes it).
    ''' </summary>
    Private Function UpdateStocktake(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Try
            CsgnQtyUpdate(pbsdb, Trim(ps.Fields("Part").Value & ""), StoreCode, Val(ps.Fields("Supp").Value & ""), 0)
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' A sold kit (UpdateCustomerInvoiceDX, every line, and UpdateDX, when CsgnYN is on): when
    ''' Info.AutoKit is on (as TalviTo's kit builds), each component of the Kit table (KitCode = the
    ''' line's Part) leaves the area, KitQty per kit sold, and is counted as used. Manual kits
    ''' (Product.KitManual) are left alone.
    ''' </summary>
    Private Function UpdateProductKits(ByVal Area As String, ByVal db As DAO.Database, ByVal rs As DAO.Recordset) As String
        Dim prod, kit, info As DAO.Recordset
        Dim kitQry As DAO.QueryDef
        Try
            Dim part As String = Trim(rs.Fields("Part").Value & "")
            Dim qty As Double = Val(rs.Fields("Supp").Value & "")
            info = db.OpenRecordset("Info")
            Dim autoKit As Boolean = info.Fields("AutoKit").Value
            info.Close()
            prod = db.OpenRecordset("Product")
            prod.Index = "Part"
            prod.Seek("=", part)
            If autoKit AndAlso prod.NoMatch = False AndAlso prod.Fields("KitManual").Value = False And qty <> 0 Then
                kitQry = db.CreateQueryDef("", "PARAMETERS pKitCode Text; SELECT * FROM Kit Where KitCode = pKitCode")
                kitQry.Parameters("pKitCode").Value = part
                kit = kitQry.OpenRecordset()
                Do While kit.EOF = False
                    If Trim(kit.Fields("KitPart").Value & "") > "" Then
                        Dim use As Double = Val(kit.Fields("KitQty").Value & "") * qty
                        CsgnQtyUpdate(db, Trim(kit.Fields("KitPart").Value & ""), Area, -use, use)
                    End If
                    kit.MoveNext()
                Loop
                kit.Close()
                kitQry.Close()
            End If
            prod.Close()
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Moves the stock of a part in one area (ProdCsgn, the row made when missing) by Qty and adds
    ''' UseQty to its usage; then the product's total is the sum of its areas (addCsgn) and its local
    ''' quantity the warehouse's (calcLocalQty). With consignment off (Info.CsgnYN) the product's own
    ''' stock moves instead.
    ''' </summary>
    Private Sub CsgnQtyUpdate(ByVal pbsdb As DAO.Database, ByVal part As String, ByVal Area As String, ByVal Qty As Double, ByVal UseQty As Double)
        Dim info, prod, csgn As DAO.Recordset
        info = pbsdb.OpenRecordset("Info")
        prod = pbsdb.OpenRecordset("Product")
        prod.Index = "Part"
        csgn = pbsdb.OpenRecordset("ProdCsgn")
        csgn.Index = "Part"
        If info.Fields("CsgnYN").Value = False Then
            prod.Seek("=", part)
            If prod.NoMatch = False Then
                If EditRec(prod) = False Then Throw New Exception("Error-Edit " & prod.Name & "-" & errorMessage)
                prod.Fields("InStkQty").Value = Val(prod.Fields("InStkQty").Value & "") + Qty
                prod.Fields("UseQtyMtd").Value = Val(prod.Fields("UseQtyMtd").Value & "") + UseQty
                prod.Fields("UseQtyYtd").Value = Val(prod.Fields("UseQtyYtd").Value & "") + UseQty
                prod.Fields("LocalQty").Value = Val(prod.Fields("InStkQty").Value & "") - Val(prod.Fields("CustOrdQty").Value & "")
                prod.Fields("InStkVal").Value = Val(prod.Fields("InStkQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
                prod.Fields("LocalVal").Value = Val(prod.Fields("LocalQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
                prod.Fields("LastModified").Value = info.Fields("VelvatixDate").Value
                If UpdateRec(prod) = False Then Throw New Exception("Error-Update " & prod.Name & "-" & errorMessage)
            End If
            csgn.Close()
            prod.Close()
            info.Close()
            Return
        End If
        csgn.Seek("=", part, Area)
        If csgn.NoMatch = False Then
            If EditRec(csgn) = False Then Throw New Exception("Error-Edit " & csgn.Name & "-" & errorMessage)
        Else
            If AddNewRec(csgn) = False Then Throw New Exception("Error-AddNew " & csgn.Name & "-" & errorMessage)
            csgn.Fields("Part").Value = part
            csgn.Fields("Area").Value = Area
        End If
        csgn.Fields("InStkQty").Value = Val(csgn.Fields("InStkQty").Value & "") + Qty
        csgn.Fields("UseQtyMtd").Value = Val(csgn.Fields("UseQtyMtd").Value & "") + UseQty
        csgn.Fields("UseQtyYtd").Value = Val(csgn.Fields("UseQtyYtd").Value & "") + UseQty
        csgn.Fields("InstkVal").Value = Val(csgn.Fields("InStkQty").Value & "") * Val(csgn.Fields("AveCost").Value & "")
        csgn.Fields("LocalQty").Value = Val(csgn.Fields("InStkQty").Value & "") - Val(csgn.Fields("CustOrdQty").Value & "")
        csgn.Fields("LocalVal").Value = Val(csgn.Fields("LocalQty").Value & "") * Val(csgn.Fields("AveCost").Value & "")
        If UpdateRec(csgn) = False Then Throw New Exception("Error-Update " & csgn.Name & "-" & errorMessage)
        prod.Seek("=", part)
        If prod.NoMatch = False Then
            If EditRec(prod) = False Then Throw New Exception("Error-Edit " & prod.Name & "-" & errorMessage)
            prod.Fields("InStkQty").Value = addCsgn(part, pbsdb)
            prod.Fields("UseQtyMtd").Value = Val(prod.Fields("UseQtyMtd").Value & "") + UseQty
            prod.Fields("UseQtyYtd").Value = Val(prod.Fields("UseQtyYtd").Value & "") + UseQty
            prod.Fields("LocalQty").Value = calcLocalQty(part, prod, info, csgn) - Val(prod.Fields("CustOrdQty").Value & "")
            prod.Fields("InStkVal").Value = Val(prod.Fields("InStkQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
            prod.Fields("LocalVal").Value = Val(prod.Fields("LocalQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
            prod.Fields("LastModified").Value = info.Fields("VelvatixDate").Value
            If UpdateRec(prod) = False Then Throw New Exception("Error-Update " & prod.Name & "-" & errorMessage)
        End If
        csgn.Close()
        prod.Close()
        info.Close()
    End Sub

End Class

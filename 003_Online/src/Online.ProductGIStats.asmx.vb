' Applies one received-goods line (the ps record) to a DAO stock database and returns "Success",
' or "!" followed by the error text. It opens the Info, Product, ProdGrph and CsgnGrph tables and
' reads Info to decide whether consignment stock is kept. It then finds or adds the Product row
' and adds the receipt to its purchase totals. In consignment mode it also updates the store's
' ProdCsgn row and recomputes the product's average cost and stock figures. Finally it adds the
' receipt to the monthly ProdGrph and CsgnGrph history rows. A failure at any step closes every
' recordset and returns the message instead of raising it.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports Microsoft.SqlServer.Server
Imports Microsoft.Reporting.WebForms
Imports System.Data.SqlServerCe

Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region "Barcode ServerSide Printing"


    Private Function UpdateProductGIStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        ' Starts as Nothing so the Catch block can pass it along even when the consignment block
        ' never opened it.
        Dim cs As DAO.Recordset = Nothing
        Dim Csgn As String = ""
        Dim StockCsgn As Boolean
        Dim cg As DAO.Recordset
        Dim pg As DAO.Recordset
        Dim p As DAO.Recordset
        Dim info As DAO.Recordset

        Try

            info = pbsdb.OpenRecordset("Info")
            p = pbsdb.OpenRecordset("Product")
            p.Index = "Part"

            pg = pbsdb.OpenRecordset("ProdGrph")
            pg.Index = "Part"

            cg = pbsdb.OpenRecordset("CsgnGrph")
            cg.Index = "Part"

            If info.Fields("CsgnYN").Value = True Then
                StockCsgn = True
                Csgn = Trim(info.Fields("CsgnWH").Value & "")
            Else
                StockCsgn = False
                Csgn = ""
            End If

            Dim partcode As String
            Dim purYear As Integer
            Dim purMonth As Integer

            ' Appending "" turns a Null field into an empty string before Trim; the same idiom
            ' inside Val makes Null amounts count as 0.
            partcode = Trim(ps.Fields("Part").Value & "")
            p.Seek("=", partcode)
            If p.NoMatch = False Then
                ' A False result from EditRec or AddNewRec aborts the whole update by throwing
                ' with the text in errorMessage; the same pattern guards every write below.
                If EditRec(p) = False Then
                    Throw New System.Exception("Error-Edit " & p.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(p) = False Then
                    Throw New System.Exception("Error-AddNew " & p.Name & "-" & errorMessage)
                End If

                ' New product rows get the part code, a description cut to the Descr column size,
                ' the caller's store code and the fixed group "PX".
                p.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")

                If Trim(ps.Fields("Desc").Value & "") > "" Then
                    p.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), p.Fields("Descr").Size)
                End If

                p.Fields("CodeField").Value = StoreCode
                p.Fields("GrpCode").Value = "PX"

            End If

            ' Running totals add the received units (Supp) and the net value (Nett); for example,
            ' a Null PurQtyMtd with Supp 6 becomes 6.
            p.Fields("PurQtyMtd").Value = Val(p.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            p.Fields("PurQtyYtd").Value = Val(p.Fields("PurQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            p.Fields("PurValMtd").Value = Val(p.Fields("PurValMtd").Value & "") + Val(ps.Fields("Nett").Value & "")
            p.Fields("PurValYtd").Value = Val(p.Fields("PurValYtd").Value & "") + Val(ps.Fields("Nett").Value & "")

            ' The last purchase date is always overwritten, while the first purchase date is set
            ' only while it does not yet hold a valid date.
            p.Fields("LPurDate").Value = ps.Fields("duedate").Value

            If Not IsDate(p.Fields("FPurDate").Value & "") Then
                p.Fields("FPurDate").Value = ps.Fields("duedate").Value
            End If

            p.Fields("LastModified").Value = info.Fields("VelvatixDate").Value

            If StockCsgn = True Then
                cs = pbsdb.OpenRecordset("ProdCsgn")
                cs.Index = "Part"

                ' ProdCsgn is keyed by part and area, so each store keeps its own consignment row
                ' for a part.
                cs.Seek("=", partcode, StoreCode)
                If cs.NoMatch = False Then

                    If EditRec(cs) = False Then
                        Throw New System.Exception("Error-Edit " & cs.Name & "-" & errorMessage)
                    End If

                Else

                    If AddNewRec(cs) = False Then
                        Throw New System.Exception("Error-AddNew " & cs.Name & "-" & errorMessage)
                    End If

                    cs.Fields("Part").Value = partcode
                    cs.Fields("Area").Value = StoreCode
                End If

                cs.Fields("InStkQty").Value = Val(cs.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                cs.Fields("PurQtyMtd").Value = Val(cs.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                cs.Fields("PurQtyYtd").Value = Val(cs.Fields("PurQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")

                ' Stock value uses the consignment row's own AveCost, which this function does not
                ' change; LocalQty is stock less customer orders (15 in stock, 5 ordered gives
                ' 10).
                cs.Fields("InStkVal").Value = Val(cs.Fields("InStkQty").Value & "") * Val(cs.Fields("AveCost").Value & "")

                cs.Fields("LocalQty").Value = Val(cs.Fields("InStkQty").Value & "") - Val(cs.Fields("CustOrdQty").Value & "")
                cs.Fields("LocalVal").Value = Val(cs.Fields("LocalQty").Value & "") * Val(cs.Fields("AveCost").Value & "")
                cs.Fields("LPurDate").Value = ps.Fields("duedate").Value

                If Not IsDate(cs.Fields("FPurDate").Value & "") Then
                    cs.Fields("FPurDate").Value = ps.Fields("duedate").Value
                End If

                If UpdateRec(cs) = False Then
                    Throw New System.Exception("Error-Update " & cs.Name & "-" & errorMessage)
                End If

                ' Re-seeks the same recordset to the warehouse row; if that row is missing, the
                ' available stock counts as 0.
                cs.Seek("=", partcode, Csgn)
                Dim availablestock As Double

                If Not cs.NoMatch Then
                    availablestock = Val(cs.Fields("InstkQty").Value & "")
                Else
                    availablestock = 0.0
                End If

                Dim purchvalue As Double
                Dim purchunit As Single
                Dim cost As Double
                Dim newsoh As Single
                Dim soh As Single

                purchunit = Val(ps.Fields("Supp").Value & "")
                purchvalue = Val(ps.Fields("Price").Value & "")
                cost = Val(p.Fields("AveCost").Value & "")

                ' newsoh holds the product's stock before this receipt and soh holds it after.
                newsoh = Val(p.Fields("InStkQty").Value & "")
                soh = Val(p.Fields("InStkQty").Value & "") + purchunit

                ' Zero units leave AveCost untouched.
                If purchunit <> 0 Then

                    ' Falls back to the receipt price when there is no usable cost or stock;
                    ' otherwise it takes a weighted average, e.g. 4 units at 10 plus 6 units at 12
                    ' gives (40+72)/10 = 11.2.
                    If cost = 0 Or newsoh < 1 Or soh < 1 Then
                        p.Fields("AveCost").Value = purchvalue   'use this as the cost
                    Else
                        p.Fields("AveCost").Value = ((newsoh * cost) + (purchunit * purchvalue)) / (soh)
                    End If

                End If

                If purchunit > 0 Then
                    p.Fields("AllocQty").Value = Val(p.Fields("LastCost").Value & "")
                End If

                p.Fields("LastCost").Value = purchvalue

                ' LocalQty uses the warehouse stock less the product's customer orders, and
                ' InStkQty takes the value returned by addCsgn. Both value lines must come after
                ' the cost and quantity steps above, because they multiply by the possibly new
                ' AveCost.
                p.Fields("LocalQty").Value = availablestock - Val(p.Fields("CustOrdQty").Value & "")
                p.Fields("InStkQty").Value = addCsgn(partcode, pbsdb)
                p.Fields("LocalVal").Value = Val(p.Fields("LocalQty").Value & "") * Val(p.Fields("AveCost").Value & "")
                p.Fields("InStkVal").Value = Val(p.Fields("InStkQty").Value & "") * Val(p.Fields("AveCost").Value & "")

                'print new product;stock on hand and unit received
                ps.Fields("InStkQty").Value = Val(p.Fields("InStkQty").Value & "")
                ' Writes the resulting product stock and warehouse stock back into ps fields.
                ps.Fields("WHQty").Value = availablestock

                cs.Close()

            End If

            ' The product row is saved only after the consignment block, so any cost and stock
            ' changes go out in the same update as the totals.
            If UpdateRec(p) = False Then
                Throw New System.Exception("Error-Update " & p.Name & "-" & errorMessage)
            End If

            ' CDate throws on a duedate that is not a date, which sends the call to the Catch path
            ' before any history row is touched.
            purYear = Year(CDate(ps.Fields("duedate").Value & ""))
            purMonth = Month(ps.Fields("duedate").Value)

            ' ProdGrph holds one row per part, year and month, created on the first receipt of
            ' that month.
            pg.Seek("=", partcode, purYear, purMonth)

            If pg.NoMatch = False Then
                If EditRec(pg) = False Then
                    Throw New System.Exception("Error-Edit " & pg.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(pg) = False Then
                    Throw New System.Exception("Error-Edit " & pg.Name & "-" & errorMessage)
                End If

                pg.Fields("Part").Value = partcode
                pg.Fields("Year").Value = purYear
                pg.Fields("Month").Value = purMonth
            End If

            pg.Fields("PurchQty").Value = Val(pg.Fields("PurchQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            ' History value excludes tax: Nett 115 with SalesTax 15 adds 100, unlike the Product
            ' totals, which add the full Nett.
            pg.Fields("PurchVal").Value = Val(pg.Fields("PurchVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))

            If UpdateRec(pg) = False Then
                Throw New System.Exception("Error-Edit " & pg.Name & "-" & errorMessage)
            End If

            purYear = Year(CDate(ps.Fields("duedate").Value & ""))
            purMonth = Month(ps.Fields("duedate").Value)

            ' CsgnGrph is keyed by part, store, year and month, and is updated whether or not
            ' consignment mode is on.
            cg.Seek("=", partcode, StoreCode, purYear, purMonth)

            If cg.NoMatch = False Then
                If EditRec(cg) = False Then
                    Throw New System.Exception("Error-Edit " & cg.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(cg) = False Then
                    Throw New System.Exception("Error-AddNew" & cg.Name & "-" & errorMessage)
                End If

                cg.Fields("Part").Value = partcode
                cg.Fields("Area").Value = StoreCode
                cg.Fields("Year").Value = purYear
                cg.Fields("Month").Value = purMonth

            End If

            cg.Fields("PurchQty").Value = Val(cg.Fields("PurchQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            cg.Fields("PurchVal").Value = Val(cg.Fields("PurchVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))

            If UpdateRec(cg) = False Then
                Throw New System.Exception("Error-Edit " & cg.Name & "-" & errorMessage)
            End If

            ' The consignment recordset was already closed inside its block, so only the four
            ' tables opened at the start are closed here.
            info.Close()
            p.Close()
            pg.Close()
            cg.Close()

            'success
            Return "Success"

        Catch ex As Exception

            ' Every recordset, including cs, is handed to CloseQuietly before the message is
            ' returned.
            CloseQuietly(cs, cg, pg, p, info)

            ' The leading "!" lets a caller tell a failure text apart from "Success".
            Return "!" & ex.Message

        End Try

    End Function


#End Region


End Class

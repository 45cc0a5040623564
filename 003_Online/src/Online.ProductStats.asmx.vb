' Posts one sale line from the ps recordset into a DAO database. It finds or creates the Product
' row for the part, adds the sale quantity, net-of-tax value and profit to its month and year
' totals, and recomputes profit percentages. When the Info record enables consignment, it also
' updates the store's ProdCsgn row, then refreshes product stock from the warehouse row and
' addCsgn. Monthly ProdGrph history is then accumulated, and CsgnGrph history too when a
' consignment warehouse is named. Any failed edit, add or update is thrown and caught, and the
' result comes back as a string starting with "!"; otherwise it is "Success".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.UI
Imports DAO
Imports System.Data.OleDb


Partial Public Class Online
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' ps is read for Part, GrpCode, Desc, Supp, Nett, SalesTax, profit and duedate; in the
    ''' consignment path its InStkQty and WHQty are also assigned, but ps is not saved here.
    ''' </summary>
    Private Function UpdateProductStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim Temp2, Temp3, Str4 As String
        Dim rs10, rs11, rs2, rs3 As DAO.Recordset
        Str4 = ""
        ' Temp2 keeps StoreCode as the Area key for the consignment history seek.
        Temp2 = StoreCode


        Dim consgn As Boolean
        ' Only the current record of Info is read: CsgnYN switches consignment handling on, and
        ' CsgnWH names the warehouse area.
        Dim II = pbsdb.OpenRecordset("Info")
        rs2 = pbsdb.OpenRecordset("Product")
        ' Seek on a table-type recordset needs an Index, so each index is set before its first
        ' Seek.
        rs2.Index = "Part"
        rs10 = pbsdb.OpenRecordset("ProdGrph")
        rs11 = pbsdb.OpenRecordset("CsgnGrph")
        rs10.Index = "Part"
        rs11.Index = "Part"
        Try
            If II.Fields("CsgnYN").Value = True Then
                consgn = True
                ' Appending "" turns a Null field into an empty string before Trim; the same idiom
                ' guards every Val call below, so a Null counts as 0.
                Str4 = Trim(II.Fields("CsgnWH").Value & "")
            Else
                consgn = False
                Str4 = ""
            End If

            Temp3 = Trim(ps.Fields("Part").Value & "")
            rs2.Seek("=", Temp3)

            If Not rs2.NoMatch Then
                ' A False result becomes an exception carrying errorMessage, so the Catch closes
                ' the recordsets and returns that text.
                If EditRec(rs2) = False Then
                    Throw New Exception("Error-Edit " & rs2.Name & "-" & errorMessage)
                End If

                If Not Trim(rs2.Fields("GrpCode").Value & "") = Trim(ps.Fields("GrpCode").Value & "") Then
                    If Trim(rs2.Fields("GrpCode").Value & "") > "" Then

                    End If
                End If

            Else
                ' A part with no Product row is created with its trimmed description, StoreCode as
                ' CodeField and group "PX".
                If AddNewRec(rs2) = False Then
                    Throw New Exception("Error-AddNew " & rs2.Name & "-" & errorMessage)
                End If
                rs2.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then
                    ' Left cuts the description to the field's Size so an overlong text still
                    ' fits.
                    rs2.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), rs2.Fields("Descr").Size)
                End If
                rs2.Fields("CodeField").Value = StoreCode
                rs2.Fields("GrpCode").Value = "PX"

            End If
            '******** Product Master **********
            rs2.Fields("SalQtyMtd").Value = Val(rs2.Fields("SalQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            rs2.Fields("SalQtyYtd").Value = Val(rs2.Fields("SalQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            ' The sales value is Nett minus SalesTax; for example, Nett 115 and SalesTax 15 add
            ' 100.
            rs2.Fields("SalValMtd").Value = Val(rs2.Fields("SalValMtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            rs2.Fields("SalValYtd").Value = Val(rs2.Fields("SalValYtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))

            rs2.Fields("PftValMtd").Value = Val(rs2.Fields("PftValMtd").Value & "") + Val(ps.Fields("profit").Value & "")
            rs2.Fields("PftValYtd").Value = Val(rs2.Fields("PftValYtd").Value & "") + Val(ps.Fields("profit").Value & "")
            Dim ssvalue As Double = Val(rs2.Fields("SalValMtd").Value & "")
            Dim pfvalue As Double = Val(rs2.Fields("PftValMtd").Value & "")
            Dim pct2 As Double = 0.0
            ' Profit percentage of sales; for example, MTD profit 50 on MTD sales 200 gives 25.
            ' Zero sales leaves 0 instead of dividing by zero.
            If ssvalue <> 0 Then pct2 = pfvalue * 100 / ssvalue
            rs2.Fields("PftPcMtd").Value = pct2
            ssvalue = Val(rs2.Fields("SalValYtd").Value & "")
            pfvalue = Val(rs2.Fields("PftValYtd").Value & "")
            pct2 = 0.0
            If ssvalue <> 0 Then pct2 = pfvalue * 100 / ssvalue
            rs2.Fields("PftPcYtd").Value = pct2
            ' LSaleDate is overwritten on each sale, while FSaleDate is set only while it still
            ' holds no valid date.
            rs2.Fields("LSaleDate").Value = ps.Fields("duedate").Value
            If Not IsDate(rs2.Fields("FSaleDate").Value & "") Then rs2.Fields("FSaleDate").Value = ps.Fields("duedate").Value
            rs2.Fields("LastModified").Value = II.Fields("VelvatixDate").Value


            If consgn = True Then
                rs3 = pbsdb.OpenRecordset("ProdCsgn")
                rs3.Index = "Part"
                ' The store's consignment row is keyed by part and StoreCode as area.
                rs3.Seek("=", Temp3, StoreCode)

                If Not rs3.NoMatch Then
                    If EditRec(rs3) = False Then
                        Throw New Exception("Error-Edit " & rs3.Name & "-" & errorMessage)
                    End If
                Else
                    If AddNewRec(rs3) = False Then
                        Throw New Exception("Error-AddNew " & rs3.Name & "-" & errorMessage)
                    End If
                    rs3.Fields("Part").Value = Temp3
                    rs3.Fields("Area").Value = StoreCode

                End If


                ' Stock falls by the quantity supplied; for example, InStkQty 10 and Supp 3 leave
                ' 7.
                rs3.Fields("InStkQty").Value = Val(rs3.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")

                rs3.Fields("SalQtyMtd").Value = Val(rs3.Fields("SalQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                rs3.Fields("SalValMtd").Value = Val(rs3.Fields("SalValMtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
                rs3.Fields("PftValMtd").Value = Val(rs3.Fields("PftValMtd").Value & "") + Val(ps.Fields("Profit").Value & "")
                rs3.Fields("SalQtyYtd").Value = Val(rs3.Fields("SalQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                rs3.Fields("SalValYtd").Value = Val(rs3.Fields("SalValYtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
                rs3.Fields("PftValYtd").Value = Val(rs3.Fields("PftValYtd").Value & "") + Val(ps.Fields("Profit").Value & "")
                ' Costs are copied from the product only when the consignment row has none and the
                ' product has a positive one.
                If Val(rs3.Fields("AveCost").Value & "") = 0 And Val(rs2.Fields("AveCost").Value & "") > 0 Then
                    rs3.Fields("AveCost").Value = Val(rs2.Fields("AveCost").Value & "")
                End If
                If Val(rs3.Fields("LastCost").Value & "") = 0 And Val(rs2.Fields("LastCost").Value & "") > 0 Then
                    rs3.Fields("LastCost").Value = Val(rs2.Fields("LastCost").Value & "")
                End If
                rs3.Fields("InStkVal").Value = Val(rs3.Fields("InStkQty").Value & "") * Val(rs3.Fields("AveCost").Value & "")
                ' Local quantity is stock not promised to customer orders; for example, 7 in stock
                ' with CustOrdQty 2 gives 5, valued at AveCost.
                rs3.Fields("LocalQty").Value = Val(rs3.Fields("InStkQty").Value & "") - Val(rs3.Fields("CustOrdQty").Value & "")
                rs3.Fields("LocalVal").Value = Val(rs3.Fields("LocalQty").Value & "") * Val(rs3.Fields("AveCost").Value & "")
                rs3.Fields("LSaleDate").Value = ps.Fields("duedate").Value
                If Not IsDate(rs3.Fields("FSaleDate").Value) Then rs3.Fields("FSaleDate").Value = ps.Fields("duedate").Value


                ' The consignment row is saved before the Seek below moves the recordset; a DAO
                ' move during an edit drops the pending changes.
                If UpdateRec(rs3) = False Then
                    Throw New Exception("Error-Update " & rs3.Name & "-" & errorMessage)
                End If
                ' The warehouse row (Str4) supplies the stock figure; if StoreCode equals Str4,
                ' this finds the row just updated. With no row, the figure is 0.
                rs3.Seek("=", Temp3, Str4)
                Dim sbfor As Double
                If Not rs3.NoMatch Then
                    sbfor = Val(rs3.Fields("InstkQty").Value & "")
                Else
                    sbfor = 0
                End If

                ' Product local quantity comes from warehouse stock minus the product's own
                ' CustOrdQty, and total stock is the value returned by addCsgn.
                rs2.Fields("LocalQty").Value = sbfor - Val(rs2.Fields("CustOrdQty").Value & "")
                rs2.Fields("InStkQty").Value = addCsgn(Temp3, pbsdb)
                rs2.Fields("LocalVal").Value = Val(rs2.Fields("LocalQty").Value & "") * Val(rs2.Fields("AveCost").Value & "")
                rs2.Fields("InStkVal").Value = Val(rs2.Fields("InStkQty").Value & "") * Val(rs2.Fields("AveCost").Value & "")

                ' The refreshed stock figures are copied back onto the sale line for the caller.
                ps.Fields("InStkQty").Value = Val(rs2.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = sbfor
                rs3.Close()
                rs3 = Nothing
            End If

            ' The product row is saved only after the consignment block, so its stock changes go
            ' into the same update as the sales totals.
            If UpdateRec(rs2) = False Then
                Throw New Exception("Error-Update " & rs2.Name & "-" & errorMessage)
            End If
            Dim vr, vm As Integer

            '******** Product History **********
            vr = Year(ps.Fields("duedate").Value & "")
            ' Year and month of the due date select the monthly history row, so each part has one
            ' ProdGrph row per month.
            vm = Month(ps.Fields("duedate").Value)
            rs10.Seek("=", Temp3, vr, vm)
            If Not rs10.NoMatch Then
                If EditRec(rs10) = False Then
                    Throw New Exception("Error-Edit " & rs10.Name & "-" & errorMessage)
                End If


            Else
                If AddNewRec(rs10) = False Then
                    Throw New Exception("Error-AddNew " & rs10.Name & "-" & errorMessage)
                End If
                rs10.Fields("Part").Value = Temp3
                rs10.Fields("Year").Value = vr
                rs10.Fields("Month").Value = vm

            End If
            ' History rows only accumulate: each call adds this line's quantity, net-of-tax value
            ' and profit.
            rs10.Fields("SalesQty").Value = Val(rs10.Fields("SalesQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            rs10.Fields("SalesVal").Value = Val(rs10.Fields("SalesVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            rs10.Fields("ProfitVal").Value = Val(rs10.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")
            If UpdateRec(rs10) = False Then
                Throw New Exception("Error-Update " & rs10.Name & "-" & errorMessage)
            End If
            '******** Consignment History **********
            If Str4 > "" Then
                vr = Year(ps.Fields("duedate").Value & "")
                vm = Month(ps.Fields("duedate").Value & "")
                ' Consignment history is keyed by part, StoreCode area, year and month, and is
                ' written only when Info named a warehouse.
                rs11.Seek("=", Temp3, Temp2, vr, vm)
                If Not rs11.NoMatch Then
                    If EditRec(rs11) = False Then
                        Throw New Exception("Error-Edit " & rs11.Name & "-" & errorMessage)
                    End If


                Else
                    If AddNewRec(rs11) = False Then
                        Throw New Exception("Error-AddNew " & rs11.Name & "-" & errorMessage)
                    End If
                    rs11.Fields("Part").Value = Temp3
                    rs11.Fields("Area").Value = Temp2
                    rs11.Fields("Year").Value = vr
                    rs11.Fields("Month").Value = vm

                End If
                rs11.Fields("SalesQty").Value = Val(rs11.Fields("SalesQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                rs11.Fields("SalesVal").Value = Val(rs11.Fields("SalesVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
                rs11.Fields("ProfitVal").Value = Val(rs11.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")
                If UpdateRec(rs11) = False Then
                    Throw New Exception("Error-Update " & rs11.Name & "-" & errorMessage)
                End If
            End If

            ' All recordsets opened at the start are closed on success; rs3 was already closed
            ' inside the consignment block.
            II.Close()
            rs2.Close()
            rs10.Close()
            rs11.Close()
            Return "Success"
        Catch w As Exception
            ' rs3 is checked because it is opened only in the consignment path and may still be
            ' open if that path threw.
            If rs3 IsNot Nothing Then rs3.Close()
            II.Close()
            rs2.Close()
            rs10.Close()
            rs11.Close()
            ' Errors are returned instead of rethrown, marked by a leading "!" so the caller can
            ' tell them from "Success".
            Return "!" & w.Message
        End Try



    End Function

End Class

' Posts every stock line of an invoice held in stkO to the stock tables and builds the
' invoice-level totals kept in class fields (InvProfit, COGS, NSCOGS, RetailTax, InvLabour,
' InvParts, PartSalesTax, Items). For each line it reads the fields through VELVATIX.getO and adds
' to the tax, labour and parts totals. When the part exists in Product, it works out cost and
' profit from the stored row, then issues updates through VELVATIX.putD to Product, ProdCsgn (when
' CsgnYN is set), the monthly ProdGrph and CsgnGrph rows, any linked Stktrans order, back orders
' and COInv. Every line then posts a transaction through TrnUpdateSQL. The Product and ProdCsgn
' rows are read before they are updated, so profit percentages combine the stored totals with this
' line's amounts. The shared strings s and c are rebuilt for each statement.
Option Strict Off
Option Explicit On

Imports System
Imports System.io
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math

Partial Public Class UpdateInvoice
#Region " Stock Update SQL 92"
    ''' <summary>
    ''' Posts each stock line of the invoice and builds the invoice totals. Returns True when all
    ''' lines post. On any exception, the message goes to VELVATIX.errorMessage, the rest of the lines
    ''' are skipped, and the function returns False.
    ''' </summary>
    Private Function StkUpdateSQL() As Boolean
        ' A failure from TrnUpdateSQL is raised as an exception so that it ends up in the same
        ' Catch as database errors. Nothing in this function reverses statements already issued
        ' for earlier lines.
        Try
            Dim NewRec As Integer
            ' Sign multiplier for quantities and values. It is 1 for normal invoices and -1 for
            ' credits (InvType "C"), so a credit adds stock back and subtracts sales. Example:
            ' Supp 3 on a credit gives InStkQty - (3 * -1), so stock rises by 3.
            Dim stkRec As Integer = 1
            ' RFC is the stock quantity written into Product.LocalQty. It starts as
            ' Product.InStkQty and is replaced by the area quantity when a ProdCsgn sale is
            ' posted.
            Dim RFC, Supp As Single
            Dim Part, DueDate As String
            Dim InvPrice, Dif, InvCost, Profit As Double
            Dim nProfit, OSNett As Double
            Dim ZeroStock As Boolean
            Dim OrigPartReqd As Boolean
            Dim OSPrice As Double
            Dim Tot, Pc2 As Double
            Dim OSOrd, Brdr As Single
            Dim pdY, pdM As DataSet
            ' These are class-level totals. They are reset here and then only added to inside the
            ' loop, so each call rebuilds them from scratch.
            InvProfit = 0
            COGS = 0
            NSCOGS = 0
            RetailTax = 0
            InvLabour = 0
            InvParts = 0
            PartSalesTax = 0
            ' Credit notes flip the sign of every quantity and value posted below.
            If InvType = "C" Then stkRec = -1
            Items = 0
            ' Index 0 of stkO is never read, and lines run from 1 to Length - 1. If stkO holds
            ' only element 0, the loop is skipped and the function returns True with all totals at
            ' zero.
            For NewRec = 1 To stkO.Length - 1
                Part = VELVATIX.getO(stkO, NewRec, "Part")
                OrigPartReqd = False
                ' Val returns 0 for blank or non-numeric text, so a missing field counts as zero
                ' rather than raising an error.
                Supp = Val(VELVATIX.getO(stkO, NewRec, "Supp"))
                Brdr = Val(VELVATIX.getO(stkO, NewRec, "Bord"))
                InvCost = Val(VELVATIX.getO(stkO, NewRec, "UnitCost"))
                Profit = Val(VELVATIX.getO(stkO, NewRec, "Profit"))
                InvPrice = Val(VELVATIX.getO(stkO, NewRec, "Price"))
                OSNett = Val(VELVATIX.getO(stkO, NewRec, "Nett"))
                ' The header is always row 1 of velvatixO. DueDate text is parsed by position
                ' further down for the CsgnGrph month.
                DueDate = Trim(VELVATIX.getO(velvatixO, 1, "DueDate"))
                ' Single quotes are doubled so the text stays inside its SQL literal. For example,
                ' O'RING is written as O''RING.
                Dim PartText As String = QuoteSqlText(Part)
                Dim AreaText As String = QuoteSqlText(CsgnList)
                ' Comparing against Space(20) or Space(100) is true for any value holding a
                ' character above a space, so a line counts here if it has either a part code or a
                ' description. Fully blank lines add nothing to the tax totals.
                If Part > Space(20) Or VELVATIX.getO(stkO, NewRec, "Desc") > Space(100) Then
                    RetailTax = RetailTax + Val(VELVATIX.getO(stkO, NewRec, "RetailTax"))
                    PartSalesTax = PartSalesTax + Val(VELVATIX.getO(stkO, NewRec, "Salestax"))
                    ' A line with a description but no part, or with TaxCode "L", counts as
                    ' labour. Every other line with a part counts as parts.
                    If Part <= Space(20) Or VELVATIX.getO(stkO, NewRec, "TaxCode") = "L" Then
                        InvLabour = InvLabour + OSNett
                    Else
                        InvParts = InvParts + OSNett
                    End If
                End If
                ' Only lines that carry a part code touch the stock tables. Text-only lines skip
                ' straight to the profit total and TrnUpdateSQL.
                If Part > Space(20) Then
                    ' Only supplied quantities above 0.01 count as items, so zero and negative
                    ' quantities are left out.
                    If Supp > 0.01 Then Items = Items + 1
                    ZeroStock = False
                    Dim pds As New DataSet  ' product dataset
                    ' The stored sales and profit totals are read here, before any update, because
                    ' the percentage calculations later add this line's amounts to these old
                    ' values.
                    pds = VELVATIX.getD("Select Part,AveCost,LastCost,CurrCost,ZeroStock,InStkQty,SalValMtd,SalValYtd,PftValMtd,PftValYtd,FSaleDate,LSaleDate from Product where Part ='" & PartText & "'")
                    ' When the part is not in Product, no stock table changes. Profit keeps the
                    ' line's own Profit value, and OrigPartReqd stays False for TrnUpdateSQL.
                    If pds.Tables(0).Rows.Count > 0 Then
                        OrigPartReqd = True
                        RFC = Val(pds.Tables(0).Rows(0).Item("InStkQty") & "")
                        ' The line's UnitCost is replaced only for stock-tracked parts (ZeroStock
                        ' False) with a nonzero average cost. Otherwise the invoice cost stands.
                        If Not Val(pds.Tables(0).Rows(0).Item("AveCost")) = 0 And pds.Tables(0).Rows(0).Item("ZeroStock") = False Then
                            ' With ReCostItem on, supplying more than is on hand prices the units
                            ' in stock at AveCost and the excess at the line's cost. Example: Supp
                            ' 10, InStkQty 4, UnitCost 12, AveCost 9 gives (6 * 12 + 4 * 9) / 10 =
                            ' 10.8.
                            If BusinfoDS.Tables(0).Rows(0).Item("ReCostItem") = True And Supp > 0 And Supp > Val(pds.Tables(0).Rows(0).Item("InStkQty") & "") Then  ' as 04/01/2010
                                OSOrd = Val(pds.Tables(0).Rows(0).Item("InStkQty") & "")      ' as 04/01/2010
                                ' Negative stock is treated as none on hand, so every unit takes
                                ' the line cost.
                                If OSOrd < 0 Then OSOrd = 0
                                InvCost = ((Supp - OSOrd) * InvCost + OSOrd * Val(pds.Tables(0).Rows(0).Item("AveCost") & "")) / Supp ' as 04/01/2010
                            Else
                                InvCost = Val(pds.Tables(0).Rows(0).Item("AveCost") & "")
                            End If
                        End If
                        ' Retail tax is spread over each unit supplied. Example: RetailTax 5 over
                        ' Supp 10 adds 0.5 to the unit cost. A zero quantity skips this step to
                        ' avoid dividing by zero.
                        If Supp <> 0 Then InvCost = InvCost + (Val(VELVATIX.getO(stkO, NewRec, "RetailTax"))) / Supp
                        ' Profit is quantity times margin. Example: Supp 10, Price 15, cost 10.8
                        ' gives 42. When GSTInvPrice is nonzero, the line's SalesTax is taken off
                        ' both the profit and the sales value (nProfit) that get posted.
                        If GSTInvPrice = 0 Then
                            Profit = Supp * (InvPrice - InvCost)
                            nProfit = OSNett
                        Else
                            Profit = Supp * (InvPrice - InvCost) - Val(VELVATIX.getO(stkO, NewRec, "SalesTax"))
                            nProfit = OSNett - Val(VELVATIX.getO(stkO, NewRec, "SalesTax"))
                        End If

                        ' Non-stocked parts add their cost to both COGS and NSCOGS whether or not
                        ' stock is adjusted.
                        If pds.Tables(0).Rows(0).Item("ZeroStock") = True Then
                            COGS = COGS + (Supp * InvCost)
                            NSCOGS = NSCOGS + (Supp * InvCost)
                        End If
                        ' Stock quantities move only when the header AdjustStock is 1 and the part
                        ' is stock-tracked. The COGS added here uses the stored AveCost, not the
                        ' blended InvCost.
                        If Val(VELVATIX.getO(velvatixO, 1, "AdjustStock")) = 1 And pds.Tables(0).Rows(0).Item("ZeroStock") = False Then
                            COGS = COGS + Supp * Val(pds.Tables(0).Rows(0).Item("AveCost") & "")
                            RFC = Val(pds.Tables(0).Rows(0).Item("InStkQty") & "")
               ' update productcsgn
                            If CsgnYN = True Then
                                ' The area (consignment) row for this part is read before it is
                                ' changed, for the same reason as the Product row.
                                Dim pdc As New DataSet
                                pdc = VELVATIX.getD("Select Part,AveCost,LastCost,CurrCost,InStkQty,SalValMtd,SalValYtd,PftValMtd,PftValYtd,FSaleDate,LSaleDate from ProdCsgn where Part ='" & PartText & "' and Area ='" & AreaText & "'")
                                ' If no area row exists, one is inserted, and a blank row is added
                                ' to the local table so that Rows(0) can still be read. Its empty
                                ' fields become 0 through Val.
                                If pdc.Tables(0).Rows.Count = 0 Then
                                    VELVATIX.putD("Insert Into ProdCsgn (Part, Area) Values ('" & PartText & "','" & AreaText & "')")
                                    pdc.Tables(0).Rows.Add(pdc.Tables(0).NewRow())
                                End If
                                ' Trader invoices leave the area stock and sales figures
                                ' untouched, and RFC keeps the Product quantity.
                                If InvType = "T" Then   ' do not add to product csgn
                                Else
                                    s = "Update ProdCsgn Set"
                                    s = s & " InStkQty = InStkQty - " & Supp * stkRec   ' work from opposite common costing
                                    s = s & ", SalQtyMtd = SalQtyMtd + " & Supp * stkRec
                                    s = s & ", SalQtyYtd = SalQtyYtd + " & Supp * stkRec
                                    s = s & ", SalValMtd = SalValMtd + " & nProfit * stkRec
                                    s = s & ", SalValYtd = SalValYtd + " & nProfit * stkRec
                                    s = s & ", PftValMtd = PftValMtd + " & Profit * stkRec
                                    s = s & ", PftValYtd = PftValYtd + " & Profit * stkRec
                                    ' The product's cost figures are copied to the area row only
                                    ' where the area still holds zero, so existing area costs are
                                    ' kept.
                                    If Val(pdc.Tables(0).Rows(0).Item("AveCost") & "") = 0.0 Then s = s & ", AveCost = " & Val(pds.Tables(0).Rows(0).Item("AveCost") & "")
                                    If Val(pdc.Tables(0).Rows(0).Item("LastCost") & "") = 0.0 Then s = s & ", LastCost = " & Val(pds.Tables(0).Rows(0).Item("LastCost") & "")
                                    If Val(pdc.Tables(0).Rows(0).Item("CurrCost") & "") = 0.0 Then s = s & ", CurrCost = " & Val(pds.Tables(0).Rows(0).Item("CurrCost") & "")
                                    ' The month-to-date percentage is the pre-update total plus
                                    ' this line's amount. Example: SalValMtd 200 plus nProfit 100
                                    ' gives 300, and PftValMtd 50 plus Profit 42 gives 92, so
                                    ' PftPcMtd is 30.67. When the total is 0 the column is left
                                    ' unchanged.
                                    Tot = Val(pdc.Tables(0).Rows(0).Item("SalValMtd") & "") + nProfit * stkRec
                                    Dif = Val(pdc.Tables(0).Rows(0).Item("PftValMtd") & "") + Profit * stkRec
                                    Pc2 = 0
                                    If Tot <> 0 Then  ' compute average profit %
                                        Pc2 = Dif * 100 / Tot
                                        s = s & ", PftPcMtd = " & Pc2
                                    End If
                                    Tot = Val(pdc.Tables(0).Rows(0).Item("SalValYtd") & "") + nProfit * stkRec
                                    Dif = Val(pdc.Tables(0).Rows(0).Item("PftValYtd") & "") + Profit * stkRec
                                    Pc2 = 0
                                    If Tot <> 0 Then  ' compute average profit %
                                        Pc2 = Dif * 100 / Tot
                                        s = s & ", PftPcYtd = " & Pc2
                                    End If
                                    s = s & ", InStkVal = InStkQty * AveCost"      ' as 15/03/2013
                                    s = s & ", LocalQty = InStkQty - CustOrdQty - JCOrdQty"     ' as 15/03/2013
                                    s = s & ", LocalVal = InStkQty * AveCost"       ' as 15/03/2013
                                    s = s & ", LSaleDate = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                                    ' The first sale date is written only when the stored value is
                                    ' not a date. The last sale date is always overwritten.
                                    If Not IsDate(pdc.Tables(0).Rows(0).Item("FSaleDate")) Then
                                        s = s & ", FSaleDate = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                                    End If
                                    s = s & " where Part ='" & PartText & "' and Area = '" & AreaText & "'"
                                    VELVATIX.putD(s)
                                    ' This mirrors the SQL change locally: pre-update area stock
                                    ' minus the signed quantity. The result becomes RFC, so
                                    ' Product.LocalQty reflects the area stock.
                                    CsgnQty = Val(pdc.Tables(0).Rows(0).Item("InStkQty") & "") - Supp * stkRec
                                    RFC = CsgnQty
                                End If
                                ' With SyncLocationQty on, locations sorting below '0' are first
                                ' set to 'TBA'. The location is then re-read and passed to
                                ' updateLcnSQL with the negated signed quantity. The warehouse
                                ' area (CsgnList = CsgnWH) uses the Product location, and other
                                ' areas use their own ProdCsgn location. RC is not checked here.
                                If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                                    VELVATIX.putD("Update ProdCsgn Set Location = 'TBA' where Part ='" & PartText & "' and Area ='" & AreaText & "' and Location<'0'") ' do not add back again if TBA Locations Dec62
                                    VELVATIX.putD("Update Product Set Location = 'TBA' where Part ='" & PartText & "' and Location<'0'") ' do not add back again if TBA Locations
                                    If CsgnList = CsgnWH Then   ' add location onble if warehouse
                                        RC = updateLcnSQL(Part, CsgnFrom, VELVATIX.getD("select Location from Product where Part ='" & PartText & "'").Tables(0).Rows(0).Item("Location"), -(Supp * stkRec))
                                    Else
                                        RC = updateLcnSQL(Part, CsgnFrom, VELVATIX.getD("select Location from ProdCsgn where Part ='" & PartText & "' and Area='" & AreaText & "'").Tables(0).Rows(0).Item("Location"), -(Supp * stkRec))
                                    End If
                                End If
                                ' This is built after the ProdCsgn update above has been issued,
                                ' so that change is already applied when addCsgnSQL(Part) is
                                ' evaluated.
                                VELVATIX.putD("Update Product Set InStkQty = " & addCsgnSQL(Part) & " Where Part ='" & PartText & "'") ' sum of stock in all selected location
                            Else
                                ' non common costing : no product csgn except added location
                                VELVATIX.putD("Update Product Set InStkqty = InStkQty - " & Supp * stkRec & " where Part ='" & PartText & "'")
                                ' Without consignment costing, only the Product location is
                                ' synced, with the same 'TBA' step and negated quantity as above.
                                If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                                    VELVATIX.putD("Update Product Set Location = 'TBA' where Part ='" & PartText & "' and Location<'0'") ' do not add back again if TBA Locations
                                    RC = updateLcnSQL(Part, CsgnFrom, VELVATIX.getD("select Location from Product where Part ='" & PartText & "'").Tables(0).Rows(0).Item("Location"), -(Supp * stkRec))
                                End If
                            End If
                        End If
                        ' This Product summary update runs for every part found, even when stock
                        ' was not adjusted. LocalQty starts from the RFC value computed in code.
                        ' Example: RFC 6, CustOrdQty 2, JCOrdQty 1 gives 3.
                        s = "Update Product Set InStkVal = InStkqty * AveCost"
                        s = s & ",LocalQty = " & RFC & " - CustOrdQty - JCOrdQty"        ' as 15/03/2013
                        s = s & ",LocalVal = LocalQty * AveCost"        ' as 15/03/2013
                        If Not IsDate(pds.Tables(0).Rows(0).Item("FSaleDate")) Then
                            s = s & ",FSaleDate = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                        End If
                        ' Trader invoices either reverse purchase totals (TIUsage off) or add
                        ' usage (TIUsage on). They never touch sales totals or LSaleDate.
                        If InvType = "T" Then ' trader
                            If BusinfoDS.Tables(0).Rows(0).Item("TIUsage") = False Then
                                s = s & ",PurQtyMtd = PurQtyMtd - " & Supp * stkRec
                                s = s & ",PurQtyYtd = PurQtyYtd - " & Supp * stkRec
                                s = s & ",PurValMtd = PurValMtd - " & OSNett * stkRec
                                s = s & ",PurValYtd = PurValYtd - " & OSNett * stkRec
                            Else
                                s = s & ",UseQtyMtd = UseQtyMtd + " & Supp * stkRec
                                s = s & ",UseQtyYtd = UseQtyYtd + " & Supp * stkRec
                            End If
                        Else
                            s = s & ",LSaleDate = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                            s = s & ",SalQtyMtd = SalQtyMtd + " & Supp * stkRec
                            s = s & ",SalQtyYtd = SalQtyYtd + " & Supp * stkRec
                            s = s & ",SalValMtd = SalValMtd + " & nProfit * stkRec
                            s = s & ",SalValYtd = SalValYtd + " & nProfit * stkRec
                            s = s & ",PftValMtd = PftValMtd + " & Profit * stkRec
                            s = s & ",PftValYtd = PftValYtd + " & Profit * stkRec
                        End If
                        ' Unlike the area row, Product percentages are always written, and they
                        ' are 0 when the combined sales total is 0.
                        Tot = Val(pds.Tables(0).Rows(0).Item("SalValMtd") & "") + nProfit * stkRec
                        Dif = Val(pds.Tables(0).Rows(0).Item("PftValMtd") & "") + Profit * stkRec
                        Pc2 = 0
                        If Tot <> 0 Then  ' compute average profit %
                            Pc2 = Dif * 100 / Tot
                        End If
                        s = s & ",PftPcMtd = " & Pc2
                        Tot = Val(pds.Tables(0).Rows(0).Item("SalValYtd") & "") + nProfit * stkRec
                        Dif = Val(pds.Tables(0).Rows(0).Item("PftValYtd") & "") + Profit * stkRec
                        Pc2 = 0
                        If Tot <> 0 Then  ' compute average profit %
                            Pc2 = Dif * 100 / Tot
                        End If
                        s = s & ",PftPcYtd = " & Pc2
                        ' With ActivePartsOnly set, any part sold is marked active.
                        If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                            s = s & ",Active = 1"
                        End If
                        s = s & ",LastModified = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                        s = s & ",BatchNo = " & recBatchNo
                        s = s & " where Part ='" & PartText & "'"
                        VELVATIX.putD(s)
            'ProGrph
                        Mth = Month(DueDateDT)
                        ' The ProdGrph bucket comes from DueDateDT. A row for that part, year and
                        ' month is inserted first if missing, so the relative update below always
                        ' has a row to change.
                        Yr = Year(DueDateDT)
                        pdY = New DataSet
                        pdY = VELVATIX.getD("Select Part from ProdGrph where Part ='" & PartText & "' and Year =" & Yr & " and Month=" & Mth)
                        If pdY.Tables(0).Rows.Count = 0 Then VELVATIX.putD("Insert Into ProdGrph (Part, Year, Month) Values ('" & PartText & "'," & Yr & "," & Mth & ")")
                        s = "Update ProdGrph Set "
                        If InvType = "T" Then ' trader
                            If BusinfoDS.Tables(0).Rows(0).Item("TIUsage") = False Then
                                s = s & "PurchQty = PurchQty -" & Supp
                                s = s & ",PurchVal = PurchVal -" & OSNett
                            Else
                                s = s & "UsageQty = UsageQty +" & Supp
                            End If
                        Else
                            s = s & "SalesQty = SalesQty +" & Supp * stkRec
                            s = s & ",SalesVal = SalesVal +" & nProfit * stkRec
                            s = s & ",ProfitVal = ProfitVal +" & Profit * stkRec
                        End If
                        s = s & " where Part ='" & PartText & "' and Year =" & Yr & " and Month=" & Mth
                        VELVATIX.putD(s)
            ' update productcsgn grph
                        If CsgnYN = True Then
                            ' CsgnGrph instead parses the DueDate text by position: characters 4
                            ' to 5 give the month and 7 to 10 the year, which fits dd/MM/yyyy
                            ' text. Text that does not fit gives 0 through Val.
                            Mth = Val(Mid(DueDate, 4, 2))
                            Yr = Val(Mid(DueDate, 7, 4))
                            pdM = New DataSet
                            pdM = VELVATIX.getD("Select Part from CsgnGrph where Part ='" & PartText & "' and Area ='" & AreaText & "' and  Year =" & Yr & " and Month=" & Mth)
                            If pdM.Tables(0).Rows.Count = 0 Then VELVATIX.putD("Insert Into CsgnGrph (Part,Area,Year,Month) Values ('" & PartText & "','" & AreaText & "'," & Yr & "," & Mth & ")")
                            s = "Update CsgnGrph Set "
                            If InvType = "T" Then ' trader
                                If BusinfoDS.Tables(0).Rows(0).Item("TIUsage") = False Then
                                    s = s & "PurchQty = PurchQty - " & Supp
                                    s = s & ",PurchVal = PurchVal - " & OSNett
                                Else
                                    s = s & "UsageQty = UsageQty + " & Supp
                                End If
                            Else
                                s = s & "SalesQty = SalesQty +" & Supp * stkRec
                                s = s & ",SalesVal = SalesVal +" & nProfit * stkRec
                                s = s & ",ProfitVal = ProfitVal +" & Profit * stkRec
                            End If
                            s = s & " where Part ='" & PartText & "' and Area ='" & AreaText & "' and  Year =" & Yr & " and Month=" & Mth
                            VELVATIX.putD(s)
                        End If
                        ' An invoice or trader line with a UID is tied to an existing Stktrans
                        ' order row. That order's quantities are taken off Product (and off
                        ' ProdCsgn through c), and the order row is then closed.
                        If (InvType = "I" Or InvType = "T") And Val(VELVATIX.getO(stkO, NewRec, "UID")) > 0 Then
                            Dim dsO As New DataSet
                            dsO = VELVATIX.getD("Select ID,Trntype,Ord,Supp,BkOrd,Price,Nett from Stktrans where UID =" & Val(VELVATIX.getO(stkO, NewRec, "UID")))
                            If dsO.Tables(0).Rows.Count > 0 Then
                                ' Order values are removed at the order's own price, not the
                                ' invoice price.
                                OSPrice = Val(dsO.Tables(0).Rows(0).Item("Price") & "")
                                s = "Update Product Set"
                                ' c is only started and used when consignment is on. Its fragments
                                ' are added alongside s.
                                If CsgnYN = True Then c = "Update ProdCsgn Set"
                                If InfoDS.Tables(0).Rows(0).Item("BOSystem") = True Then   ' if BO system
                                    ' Under the back-order system, a "CO" row removes its full
                                    ' ordered quantity from customer orders, and a "BO" row
                                    ' removes its back-ordered quantity.
                                    If Trim(dsO.Tables(0).Rows(0).Item("Trntype") & "") = "CO" Then    '  update customer order if OS
                                        s = s & " CustOrdQty = CustOrdQty - " & Val(dsO.Tables(0).Rows(0).Item("Ord") & "")
                                        s = s & ", CustOrdVal = CustOrdVal - " & Val(dsO.Tables(0).Rows(0).Item("Ord")) * OSPrice
                                        If InfoDS.Tables(0).Rows(0).Item("COSupply") = True Then    '  update commit qty if set
                                            s = s & ",CommitQty = CommitQty - " & Val(dsO.Tables(0).Rows(0).Item("Supp") & "")
                                        End If
                                        If CsgnYN = True Then
                                            c = c & " CustOrdQty = CustOrdQty - " & Val(dsO.Tables(0).Rows(0).Item("Ord") & "")
                                            c = c & ", CustOrdVal = CustOrdVal - " & Val(dsO.Tables(0).Rows(0).Item("Ord")) * OSPrice
                                        End If
                                    End If
                                    If Trim(dsO.Tables(0).Rows(0).Item("Trntype") & "") = "BO" Then     '  update back order
                                        s = s & " BkOrdQty = BkOrdQty - " & Val(dsO.Tables(0).Rows(0).Item("BkOrd") & "")
                                        s = s & ", BkOrdVal = BkOrdVal - " & Val(dsO.Tables(0).Rows(0).Item("BkOrd")) * OSPrice
                                        If CsgnYN = True Then
                                            c = c & " BkOrdQty = BkOrdQty - " & Val(dsO.Tables(0).Rows(0).Item("BkOrd") & "")
                                            c = c & ",BkOrdVal = BkOrdVal - " & Val(dsO.Tables(0).Rows(0).Item("BkOrd")) * OSPrice
                                        End If
                                    End If
                                Else     '  old system
                                    ' In VB, arithmetic binds tighter than &, so Ord - Brdr is
                                    ' worked out before concatenation. Example: Ord 10, Brdr 3
                                    ' gives "CustOrdQty - 7", so the back-ordered part stays on
                                    ' customer order.
                                    s = s & " CustOrdQty = CustOrdQty - " & Val(dsO.Tables(0).Rows(0).Item("Ord") & "") - Brdr
                                    s = s & ", CustOrdVal = CustOrdVal - " & Val(dsO.Tables(0).Rows(0).Item("Ord")) * OSPrice - Brdr * InvPrice
                                    If CsgnYN = True Then
                                        ' The same net change is written as an addition. Ord 10,
                                        ' Brdr 3 gives "CustOrdQty + -7".
                                        c = c & " CustOrdQty = CustOrdQty + " & -Val(dsO.Tables(0).Rows(0).Item("Ord") & "") + Brdr
                                        c = c & ",CustOrdVal = CustOrdVal + " & -Val(dsO.Tables(0).Rows(0).Item("Ord")) * OSPrice + Brdr * InvPrice
                                    End If
                                    If InfoDS.Tables(0).Rows(0).Item("COSupply") = True Then
                                        s = s & ",CommitQty = CommitQty + " & -Val(dsO.Tables(0).Rows(0).Item("Supp") & "") + Brdr
                                    End If
                                End If
                                If CsgnYN = True Then
                                    c = c & ",LocalQty = InStkQty - CustOrdQty - JCOrdQty"     ' as 15/03/2013
                                    ' The area value uses the product's AveCost read earlier, as a
                                    ' literal number.
                                    c = c & ",LocalVal = LocalQty * " & Val(pds.Tables(0).Rows(0).Item("AveCost") & "")
                                End If
                                If CsgnYN = True Then
                                    c = c & " where Part ='" & PartText & "' and Area ='" & AreaText & "'"
                                    VELVATIX.putD(c)
                                End If
                                s = s & ",LocalQty = InStkQty - CustOrdQty - JCOrdQty"     ' as 15/03/2013
                                s = s & ",LocalVal = LocalQty * AveCost"        ' as 15/03/2013
                                s = s & ",LastModified ='" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                                s = s & ",BatchNo = " & recBatchNo
                                s = s & " where Part = '" & PartText & "'"
                                VELVATIX.putD(s)
                                ' Under the back-order system, IECOZero keeps the order row but
                                ' zeroes it and stamps the invoice number in RefNote. Otherwise
                                ' the row is deleted.
                                If InfoDS.Tables(0).Rows(0).Item("BOSystem") = True Then            ' remove stktrans IO
                                    If BusinfoDS.Tables(0).Rows(0).Item("IECOZero") = True Then
                                        s = "Update Stktrans Set "
                                        s = s & " Ord=0,Nett=0,CutQty=0,CommitQty=0,Supp=0,BkOrd=0,SelectYN=0,RefNote ='" & Trim(Str(InvoiceNo)) & "'"
                                        s = s & " where UID = " & Val(VELVATIX.getO(stkO, NewRec, "UID"))
                                    Else
                                        s = "Delete Stktrans "
                                        s = s & " where UID = " & Val(VELVATIX.getO(stkO, NewRec, "UID"))
                                    End If
                                Else   ' closeout if flagged Jan0209
                                    ' In the older system, a row with a quantity still on back
                                    ' order is also zeroed rather than deleted.
                                    If Brdr > 0 Or BusinfoDS.Tables(0).Rows(0).Item("IECOZero") = True Then
                                        s = "Update Stktrans Set "
                                        s = s & " Ord=0,Nett=0,CutQty=0,CommitQty=0,Supp=0,BkOrd=0,SelectYN=0,RefNote ='" & Trim(Str(InvoiceNo)) & "'"
                                        s = s & " where UID = " & Val(VELVATIX.getO(stkO, NewRec, "UID"))
                                    Else
                                        s = "Delete Stktrans "
                                        s = s & " where UID = " & Val(VELVATIX.getO(stkO, NewRec, "UID"))
                                    End If
                                End If
                                VELVATIX.putD(s)
                            End If
                        End If
                        ' Under the back-order system, a back-ordered quantity on an invoice or
                        ' trader line posts a "BO" transaction first. It then raises the
                        ' back-order quantity and value at the invoice price on Product and, with
                        ' consignment, on ProdCsgn.
                        If InfoDS.Tables(0).Rows(0).Item("BOSystem") = True Then
                            If Brdr > 0 And (InvType = "I" Or InvType = "T") Then     ' back order
                                If TrnUpdateSQL(NewRec, "BO", OrigPartReqd) = False Then
                                    Throw New System.Exception("Error TrnUpdate " & VELVATIX.errorMessage)
                                End If
                                s = "Update Product set BkOrdQty = BkOrdQty + " & Brdr
                                s = s & ", BkOrdVal =BkOrdVal + " & Brdr * InvPrice
                                s = s & " where Part ='" & PartText & "'"
                                VELVATIX.putD(s)
                                If CsgnYN = True Then
                                    c = "Update ProdCsgn set BkOrdQty = BkOrdQty + " & Brdr
                                    c = c & ", BkOrdVal =BkOrdVal + " & Brdr * InvPrice
                                    c = c & " where Part ='" & PartText & "' and Area ='" & AreaText & "'"
                                    VELVATIX.putD(c)
                                End If
                            End If
                        End If
                        ' When the header has a packing slip, the matching COInv row for this
                        ' customer, slip and part is marked as supplied with status IE, along with
                        ' the quantity, price and date.
                        If Trim(VELVATIX.getO(velvatixO, 1, "PackSlip")) > "" Then
                            s = "Update COInv Set"
                            s = s & " OrderNumber = '" & QuoteSqlText(Trim(VELVATIX.getO(velvatixO, 1, "OrderNumber"))) & "'"
                            s = s & ",InvoiceNumber = '" & QuoteSqlText(Trim(InvoiceNo)) & "'"
                            s = s & ",DateSupplied ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                            s = s & ",QtySupplied =" & Supp
                            s = s & ",PriceSupplied =" & InvPrice
                            s = s & ",Status ='IE'"
                            s = s & " where CustCode ='" & QuoteSqlText(Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))) & "'"
                            s = s & " and PackSlip ='" & QuoteSqlText(Trim(VELVATIX.getO(velvatixO, 1, "PackSlip"))) & "'"
                            s = s & " and Part ='" & PartText & "'"
                            VELVATIX.putD(s)
                        End If
                    End If
                End If
                ' Every line adds to InvProfit, including text lines and unknown parts, where
                ' Profit is still the line's own Profit field.
                InvProfit = InvProfit + Profit
                ' Every line posts a transaction: "TI" for trader invoices and "IE" for all
                ' others. OrigPartReqd tells TrnUpdateSQL whether the part was found in Product.
                If InvType = "T" Then
                    If TrnUpdateSQL(NewRec, "TI", OrigPartReqd) = False Then
                        Throw New System.Exception("Error-TrnUpdateSQL " & VELVATIX.errorMessage)
                    End If
                Else
                    If TrnUpdateSQL(NewRec, "IE", OrigPartReqd) = False Then
                        Throw New System.Exception("Error-TrnUpdateSQL " & VELVATIX.errorMessage)
                    End If
                End If

                ' On a credit, a line with an ID and a part adds the credited quantity to RFCQty
                ' on the Stktrans row with that Id and Part.
                If InvType = "C" Then
                    If Trim(VELVATIX.getO(stkO, NewRec, "ID")) > "" And Part > Space(20) Then
                        s = "Update Stktrans Set RFCQty = RFCQty + " & Supp
                        s = s & " where Id = '" & QuoteSqlText(Trim(VELVATIX.getO(stkO, NewRec, "ID"))) & "' and Part = '" & PartText & "'"
                        VELVATIX.putD(s)
                    End If
                End If
            Next
            ' Reached only when every line has posted without an exception.
            Return True
        Catch ex As Exception
            ' The message is kept for the caller to read. The return value alone only signals
            ' failure.
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appending "" turns Nothing into an empty string before the quotes are doubled, so callers
    ''' can pass field values directly.
    ''' </summary>
    Private Shared Function QuoteSqlText(ByVal value As Object) As String
        Return Replace(value & "", "'", "''")
    End Function

#End Region
End Class

' Books a supplier goods-in document: each line of stkO is read against its Product row, and one
' UPDATE is built and sent through VELVATIX.putD, along with writes to area stock (ProdCsgn),
' monthly history (ProdGrph, CsgnGrph), supplier links (ProdAlt), order invoice rows (SOInv),
' stock transactions (Stktrans) and serial numbers. Header values such as the invoice and order
' numbers come from row 1 of velvatixO. Class-level state steers every line: SupplierCode,
' DueDateDT, recBatchNo, the Recall mode, the CsgnYN/CsgnList area choice and the GITfr, KitMfg
' and DontUpdateSupplier switches. In Recall "R" mode the quantity and value of the earlier
' booking are netted out, so only the difference moves stock and totals. Within a line, the area
' row is written before the Product update, and a Stktrans row is inserted before it is filled in.
Partial Public Class UpdateGoodsin

    ''' <summary>
    ''' Books every goods-in line of stkO. Returns True when all lines are processed. Any exception
    ''' ends the loop, stores its message in VELVATIX.errorMessage and returns False; writes for earlier
    ''' lines have already been sent through VELVATIX.putD.
    ''' </summary>
    Private Function StkUpdateSQL() As Boolean

        Dim CurrTot As Double
        Dim JCnt As Integer
        Dim SOStr, SuppStr As Double
        Dim ZASVal, ZeroStockVal As Double
        Dim ZASQty As Single
        Dim ZASAllocVal, pval, sord, qty As Single
        Dim AveCost, CurrVal, CurrQty As Single
        Dim AvailQty1, Qty1, Qty2 As Single
        Dim AvailVal1, Val1, Val2 As Single
        Dim SuppOrdPrice, SuspQty As Single
        Dim TempStr, CLoc, Loc, csg As String
        Dim ZS As Boolean
        Dim ProdSize, UnitSale, UnitQty As Long
        Dim KitCost, uprice As Double
        Dim SuspPrice, pre1, pval1 As Single
        Dim TempDS1, TempDS, tempDS2, TempDS3, TempDS4 As DataSet
        Dim TempDR1, TempDR2, TempDR3, TempDR As DataRow
        Dim CSGParts As Boolean
        Dim DoSuspCheck As Boolean
        Dim SerNo, SerialNumber, SerialStr, LegendStr As String
        Dim Sqty, SuppShipQty As Single
        Dim Scost, Scost1 As Double
        Dim SupOrdDate As Boolean
        Dim tempDS5 As DataSet
        Dim i1, i2 As Integer
        Dim InvVal As Double
        Dim u As String
        Dim tempD6 As DataSet
        Dim Part As String
        Dim Supp As Single
        Dim Nett, PreTax, LastCost As Double
        Dim CAveCost, CurrCsgnQty, NewCsgnQty As Single
        Dim csgCurrTot As Double
        Dim SelStr, UpdStr, CmdStr As String

        ' The area code is copied once, and every ProdCsgn read and write for area stock uses this
        ' copy.
        csg = CsgnList
        ' Set True up front; only the Catch turns the result to False.
        StkUpdateSQL = True
        Try
            ' Rows run from index 1, so entry 0 of stkO is never booked as a line.
            For i As Integer = 1 To stkO.Length - 1
                ' A part compares above Space(20) only if it has a character sorting after a
                ' space, so blank lines and lines made of spaces are skipped.
                If VELVATIX.getO(stkO, i, "Part") > Space(20) Then
                    TempDS = New Data.DataSet
                    Part = VELVATIX.getO(stkO, i, "Part")
                    Supp = Val(VELVATIX.getO(stkO, i, "Supp"))
                    Nett = Val(VELVATIX.getO(stkO, i, "Nett"))
                    SelStr = "Select Part,PrefSupp,GrpCode,SubGroup,ZeroStock,FPurDate,LPurDate,Location,InStkQty,InStkVal"
                    SelStr &= ",SuppOrdQty,SuppOrdVal,SOTrnMtd,SOTrnYtd,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost"
                    SelStr &= ",Price1,Price2,Price3,Price4,Price5,Price6,FPurDate,LPurDate"
                    SelStr &= ",AveCost,CurrCost,PackSize,UnitSale,UnitQty,LastModified,SuppordDate"
                    ' Values are quoted through EscapeSql, so a part containing an apostrophe
                    ' still gives a valid string literal.
                    SelStr = SelStr & " from Product where Part ='" & EscapeSql(Part) & "'"
                    TempDS = VELVATIX.getD(SelStr)
                    ' An unknown part ends the whole run through the Catch. Writes sent for
                    ' earlier lines stay sent.
                    If TempDS.Tables(0).Rows.Count = 0 Then Throw New Exception("Part " & Part & " not Found ...")
                    TempDR = TempDS.Tables(0).Rows(0)
                    PreTax = Val(VELVATIX.getO(stkO, i, "PreTax"))

                    UpdStr = "Update Product Set"
                    UpdStr = UpdStr & " BatchNo =" & recBatchNo

                    ' ZASQty and ZASVal hold the earlier booking being replaced. They reset on
                    ' each line and stay 0 unless Recall is "R" with a UID.
                    ZASQty = 0
                    ZASVal = 0
                    AveCost = CSng(Val(TempDR.Item("AveCost") & ""))
                    CurrQty = CSng(Val(TempDR.Item("InStkQty") & ""))
                    ' Qty1 is the stock on hand plus this line's Supp, computed before the recall
                    ' lookup, and it is stored as the Stktrans InStkQty.
                    Qty1 = CurrQty + (Supp - ZASQty)

                    ' Recall "R" re-books an existing goods-in line. Example: earlier Supp 4 at
                    ' Price 10 and now Supp 6 give ZASQty 4 and ZASVal 40, so stock moves by 2 and
                    ' purchase value by Nett minus 40.
                    If Recall = "R" Then
                        If Val(VELVATIX.getO(stkO, i, "UID")) > 0 Then
                            TempDS2 = New Data.DataSet
                            TempDS2 = VELVATIX.getD("Select UID, ID,Part, Ord, Supp, BkOrd, Price, Nett, Suspended, EnteredFrom from Stktrans " & _
                            "where UID = " & Val(VELVATIX.getO(stkO, i, "UID")))
                            If TempDS2.Tables(0).Rows.Count = 0 Then
                                Throw New Exception("GI not found with UID " & Val(VELVATIX.getO(stkO, i, "UID")))
                            End If
                            ZASQty = CSng(Val(TempDS2.Tables(0).Rows(0).Item("Supp") & ""))
                            ZASVal = Val(TempDS2.Tables(0).Rows(0).Item("Supp") & "") * Val(TempDS2.Tables(0).Rows(0).Item("Price") & "")
                            ' When supplier order dates are shown, re-booking clears the product's
                            ' SuppOrdDate.
                            If BusinfoDS.Tables(0).Rows(0).Item("ShowSODate") = True Then
                                UpdStr = UpdStr & ",SuppOrdDate = Null"
                            End If
                        End If
                    End If

                    ' Last supplier, purchase date and invoice change only for a positive receipt
                    ' outside kit manufacture.
                    If Supp > 0 And KitMfg = 0 Then
                        UpdStr = UpdStr & ",LastSupp ='" & EscapeSql(SupplierCode) & "'"
                        UpdStr = UpdStr & ",LPurDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                        UpdStr = UpdStr & ",LastGIInvoice ='" & EscapeSql(VELVATIX.getO(velvatixO, 1, "InvNo")) & "'"
                    End If

                    ' FPurDate is set only while the product has no valid first purchase date, so
                    ' it keeps the earliest receipt.
                    If Not IsDate(TempDR.Item("FPurDate")) Then
                        UpdStr = UpdStr & ",FPurDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                    End If

                    ' Purchase totals, costs, prices and markup are updated only when GITfr is not
                    ' 1 and KitMfg is 0. Stock quantity is still moved below in either case.
                    If Not GITfr = 1 And KitMfg = 0 Then
                        If Not DontUpdateSupplier Then
                            If TempDR.Item("ZeroStock") = True Then
                                ZeroStockVal = ZeroStockVal + Nett - ZASVal
                            End If
                            ' Totals take the net change, Supp minus ZASQty and Nett minus ZASVal,
                            ' so a re-booked line is not counted twice.
                            UpdStr = UpdStr & ",PurQtyMtd = PurQtyMtd + " & (Supp - ZASQty)
                            UpdStr = UpdStr & ",PurQtyYtd = PurQtyYtd + " & (Supp - ZASQty)
                            UpdStr = UpdStr & ",PurValMtd = PurValMtd + " & (Nett - ZASVal)
                            UpdStr = UpdStr & ",PurValYtd = PurValYtd + " & (Nett - ZASVal)
                        End If

                        If Supp > 0 Then UpdStr = UpdStr & ",AllocQty = " & Val(TempDR.Item("LastCost") & "")
                        ' Freight is spread per unit received. Example: Freight 20 over Supp 5
                        ' gives KitCost 4, so LastCost is PreTax plus 4.
                        If Supp > 0 Then KitCost = Val(VELVATIX.getO(stkO, i, "Freight")) / Supp Else KitCost = 0
                        If Supp > 0 Then LastCost = PreTax + KitCost
                        If Supp > 0 Then
                            If UpdateCurrentCost Then
                                ' When current cost is updated, LastCost becomes the bare PreTax,
                                ' without freight, if the product has no preferred supplier, this
                                ' supplier is preferred, or the preferred-only rule is off. This
                                ' also needs the price to be above CurrCost or MarkupHigherOnly to
                                ' be off.
                                If BusinfoDS.Tables(0).Rows(0).Item("CurrCostOnlyPrefSupp") = False Or UCase(Trim(TempDR.Item("PrefSupp") & "")) = SupplierCode Or Trim(TempDR.Item("PrefSupp") & "") = "" Then
                                    If PreTax > Val(TempDR.Item("CurrCost") & "") Or PbsinfoDS.Tables(0).Rows(0).Item("MarkupHigherOnly") = False Then
                                        LastCost = PreTax
                                    End If
                                End If

                            End If
                        End If
                        ' From here on PreTax includes the per-unit freight. The average cost,
                        ' area LastCost, ProdAlt SuppCost and Stktrans Price all use this landed
                        ' figure.
                        PreTax = PreTax + KitCost

                        ' Qty2 is the stock quantity after the net move, and it is the divisor of
                        ' the weighted average.
                        Qty2 = CSng(Val(TempDR.Item("InStkQty") & "") + (Supp - ZASQty))
                        If TempDR.Item("ZeroStock") = True Then
                            UpdStr = UpdStr & ",AveCost = 0"
                            UpdStr = UpdStr & ",LastCost = 0"
                        Else
                            ' With no average yet, or fewer than 1 unit before or after the
                            ' receipt, the average restarts at the landed price instead of being
                            ' weighted.
                            If AveCost = 0 Or CurrQty < 1 Or Qty2 < 1 Then
                                UpdStr = UpdStr & ",AveCost = " & PreTax
                            Else
                                If ZASQty = 0 Then
                                    ' Weighted average. Example: 10 units at 5 plus 5 units at 8
                                    ' give (50 + 40) / 15 = 6.
                                    UpdStr = UpdStr & ",AveCost = " & (CurrQty * AveCost + Supp * PreTax) / Qty2
                                Else
                                    ' On re-booking, the earlier booking's value is taken out of
                                    ' the stock value before the new receipt is weighted in.
                                    CurrTot = CurrQty * AveCost - ZASVal
                                    UpdStr = UpdStr & ",AveCost = " & (CurrTot + Supp * PreTax) / Qty2
                                End If
                            End If
                            If Supp > 0 Then UpdStr = UpdStr & ",LastCost = " & LastCost
                        End If
                        ' AllocVal takes the product's Price1 or Price2 as read before this
                        ' update, chosen by the PriceLvl2 setting.
                        If InfoDS.Tables(0).Rows(0).Item("PriceLvl2") = False Then
                            UpdStr = UpdStr & ",AllocVal = " & Val(TempDR.Item("Price1") & "")
                        Else
                            UpdStr = UpdStr & ",AllocVal = " & Val(TempDR.Item("Price2") & "")
                        End If

                        If Not Val(TempDR.Item("Price1") & "" <> Val(VELVATIX.getO(stkO, i, "Price1")) Or _
                        Not Val(TempDR.Item("Price2") & "") = Val(VELVATIX.getO(stkO, i, "Price2")) Or _
                        Not Val(TempDR.Item("Price3") & "") = Val(VELVATIX.getO(stkO, i, "Price3"))) = 0 Then
                            UpdStr = UpdStr & ",PriceUpdated = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                        End If
                        ' All six prices are overwritten with the line's values on every line that
                        ' passes the gate above.
                        UpdStr = UpdStr & ",Price1 = " & Val(VELVATIX.getO(stkO, i, "Price1"))
                        UpdStr = UpdStr & ",Price2 = " & Val(VELVATIX.getO(stkO, i, "Price2"))
                        UpdStr = UpdStr & ",Price3 = " & Val(VELVATIX.getO(stkO, i, "Price3"))
                        UpdStr = UpdStr & ",Price4 = " & Val(VELVATIX.getO(stkO, i, "Price4"))
                        UpdStr = UpdStr & ",Price5 = " & Val(VELVATIX.getO(stkO, i, "Price5"))
                        UpdStr = UpdStr & ",Price6 = " & Val(VELVATIX.getO(stkO, i, "Price6"))

                        ' Markup is written only when the line supplies a non-blank value, so a
                        ' blank leaves the stored markup alone.
                        If Trim(VELVATIX.getO(stkO, i, "MU")) > "" Then
                            UpdStr = UpdStr & ",Markup = '" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "MU"))) & "'"
                        End If

                    End If
                    ' With areas in use, stock is first moved on the ProdCsgn row for this part
                    ' and area. The product quantity is then rebuilt from the areas.
                    If CsgnYN Then
                        TempDS1 = New Data.DataSet
                        SelStr = "Select Part,Location,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost"
                        SelStr = SelStr & ",CurrCost,FPurDate,LPurDate from ProdCsgn where Part ='" & EscapeSql(Part) & "' and Area ='" & EscapeSql(csg) & "'"
                        TempDS1 = VELVATIX.getD(SelStr)
                        ' The area row is created on demand, at once rather than in the script,
                        ' and read again, so row 0 exists for the reads below.
                        If TempDS1.Tables(0).Rows.Count = 0 Then
                            VELVATIX.UpdateD("Insert Into ProdCsgn (Part, Area) Values ('" & EscapeSql(Part) & "','" & EscapeSql(csg) & "')")
                            TempDS1 = VELVATIX.getD(SelStr)
                        End If

                        ' The area's own average and quantity drive the area average, in the same
                        ' way as the product calculation above.
                        CAveCost = Val(TempDS1.Tables(0).Rows(0).Item("AveCost") & "")
                        CurrCsgnQty = Val(TempDS1.Tables(0).Rows(0).Item("InStkQty") & "")
                        CmdStr = "Update ProdCsgn Set"
                        CmdStr = CmdStr & " PurQtyMtd = PurQtyMtd + " & (Supp - ZASQty)
                        CmdStr = CmdStr & ",PurQtyYtd = PurQtyYtd + " & (Supp - ZASQty)
                        CmdStr = CmdStr & ",PurValMtd = PurValMtd + " & Nett - ZASVal
                        CmdStr = CmdStr & ",PurValYtd = PurValYtd + " & Nett - ZASVal

                        ' Zero-stock parts keep the area quantity, average and last cost at 0
                        ' whatever is received.
                        If TempDR.Item("ZeroStock") = True Then
                            CmdStr = CmdStr & ",InStkQty = 0"
                            CmdStr = CmdStr & ",AveCost = 0"
                            CmdStr = CmdStr & ",LastCost = 0"
                        Else
                            CmdStr = CmdStr & ",InStkQty = InStkQty + " & (Supp - ZASQty)

                            ' The area LastCost is always the landed PreTax, unlike the product
                            ' LastCost rule above.
                            If Supp > 0 Then
                                CmdStr = CmdStr & ",LastCost =" & PreTax
                                NewCsgnQty = Val(TempDS1.Tables(0).Rows(0).Item("InStkQty") & "") + (Supp - ZASQty)
                                ' Same fallback as the product: with no average or fewer than 1
                                ' unit before or after, the area average restarts at the landed
                                ' price.
                                If CAveCost = 0 Or CurrCsgnQty < 1 Or NewCsgnQty < 1 Then
                                    CmdStr = CmdStr & ",AveCost =" & PreTax
                                Else
                                    If ZASQty = 0 Then
                                        CmdStr = CmdStr & ",AveCost =" & (CurrCsgnQty * CAveCost + Supp * PreTax) / NewCsgnQty
                                    Else
                                        csgCurrTot = CurrCsgnQty * CAveCost - ZASVal
                                        CmdStr = CmdStr & ",AveCost =" & (csgCurrTot + Supp * PreTax) / NewCsgnQty
                                    End If
                                End If
                            End If
                        End If
                        CmdStr = CmdStr & ",InStkVal = InStkQty * AveCost"
                        CmdStr = CmdStr & ",LPurDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                        If Not IsDate(TempDS1.Tables(0).Rows(0).Item("FPurDate")) Then
                            CmdStr = CmdStr & ",FPurDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                        End If
                        ' AvailQty1 is the area quantity after the move, and it is stored as the
                        ' Stktrans WHQty.
                        AvailQty1 = (Val(TempDS1.Tables(0).Rows(0).Item("InStkQty") & "") + (Supp - ZASQty))
                        If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                            If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                                ' Before the location quantity is moved, locations sorting below
                                ' '0' are reset to 'TBA' on both the area and product rows.
                                VELVATIX.putD("Update ProdCsgn Set Location = 'TBA' where Part ='" & EscapeSql(Part) & "' and Area ='" & EscapeSql(CsgnList) & "' and Location<'0'")
                                VELVATIX.putD("Update Product Set Location = 'TBA' where Part ='" & EscapeSql(Part) & "' and Location<'0'")
                                ' For the warehouse area, the location comes from the Product row;
                                ' for other areas, it comes from the ProdCsgn row. The result of
                                ' updateLcnSQL goes to rc.
                                If CsgnList = CsgnWH Then
                                    rc = updateLcnSQL(Part, CsgnList, Trim(TempDS.Tables(0).Rows(0).Item("Location") & ""), Supp - ZASQty)
                                Else
                                    rc = updateLcnSQL(Part, CsgnList, Trim(TempDS1.Tables(0).Rows(0).Item("Location") & ""), Supp - ZASQty)
                                End If
                            End If
                        End If
                        CmdStr = CmdStr & " where Part ='" & EscapeSql(Part) & "' and Area ='" & EscapeSql(csg) & "'"
                        ' The area row is written before the Product update that follows. Both
                        ' wait in the script, so the areas' total read now gets this line's move.
                        VELVATIX.putD(CmdStr)
                        If TempDR.Item("ZeroStock") = False Then
                            ' Product stock is set absolutely, to the value returned by
                            ' addCsgnSQL(Part) plus this line's move, not incremented. Example: 30
                            ' across areas and a move of 5 give 35.
                            UpdStr = UpdStr & ",InStkQty = " & addCsgnSQL(Part) + (Supp - ZASQty)
                        Else
                            UpdStr = UpdStr & ",InStkQty = 0"
                        End If
                    Else
                        ' Without areas, the product quantity is a plain increment by the net
                        ' move.
                        UpdStr = UpdStr & ",InStkQty = InStkQty + " & (Supp - ZASQty)
                        If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                            VELVATIX.putD("Update Product Set Location = 'TBA' where Part ='" & EscapeSql(Part) & "' and Location<'0'")
                            rc = updateLcnSQL(Part, "", TempDS.Tables(0).Rows(0).Item("Location"), Supp - ZASQty)
                        End If
                    End If

                    UpdStr = UpdStr & ",InStkVal = InStkQty * AveCost"

                    ' When only active parts are used, receiving stock marks the part active
                    ' again.
                    If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                        UpdStr = UpdStr & ",Active = 1"
                    End If
                    UpdStr = UpdStr & ",LastModified = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                    UpdStr = UpdStr & " where Part ='" & EscapeSql(Part) & "'"
                    ' One UPDATE carries every Product change for the line, so no Product column
                    ' is written twice for it.
                    VELVATIX.putD(UpdStr)

                    ' Recall "E" ties the receipt to the order line identified by UID and reduces
                    ' that order through SOReduceSQL.
                    If Recall = "E" Then
                        If Val(VELVATIX.getO(stkO, i, "UID")) > 0 Then
                            SuppShipQty = Supp
                            ' Without back orders, the full ordered quantity is reduced even if
                            ' less was supplied, so nothing stays open on the order.
                            If BackOrders = 0 Then
                                If Val(VELVATIX.getO(stkO, i, "Ord")) > 0 Then
                                    SuppShipQty = Val(VELVATIX.getO(stkO, i, "Ord"))
                                End If
                            End If

                            JCnt = i
                            ' A failed order reduction aborts the whole run with the message from
                            ' VELVATIX.
                            If Not SOReduceSQL(CDbl(Val(VELVATIX.getO(stkO, i, "UID"))), SuppShipQty) Then
                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                            End If
                        End If
                    End If

                    ' Monthly purchase history is kept under the same gates as the purchase
                    ' totals. The month row is inserted first when missing, so the increment below
                    ' always finds a row.
                    If GITfr = 0 And KitMfg = 0 And Not DontUpdateSupplier Then
                        'Update ProdGrph Sales & Purchases
                        Mth = Month(DueDateDT)
                        Yr = Year(DueDateDT)
                        TempDS3 = New Data.DataSet
                        TempDS3 = VELVATIX.getD("Select Part from ProdGrph where Part ='" & EscapeSql(Part) & "' and Year =" & Yr & " and Month=" & Mth)
                        If TempDS3.Tables(0).Rows.Count = 0 Then
                            VELVATIX.putD("Insert Into ProdGrph (Part, Year, Month) Values ('" & EscapeSql(Part) & "'," & Yr & "," & Mth & ")")
                        End If
                        UpdStr = "Update ProdGrph Set "
                        UpdStr = UpdStr & "PurchQty = PurchQty +" & (Supp - ZASQty)
                        UpdStr = UpdStr & ",PurchVal = PurchVal +" & (Nett - ZASVal)
                        UpdStr = UpdStr & " where Part ='" & EscapeSql(Part) & "' and Year =" & Yr & " and Month=" & Mth
                        VELVATIX.putD(UpdStr)
                        If CsgnYN Then
                            ' The area history takes its month from characters 4 and 5 of the
                            ' DueDate text and its year from characters 7 to 10. This fits a
                            ' day/month/year text with two-digit day and month.
                            Mth = Val(Mid(DueDate, 4, 2))
                            Yr = Val(Mid(DueDate, 7, 4))
                            TempDS4 = New DataSet
                            TempDS4 = VELVATIX.getD("Select Part from CsgnGrph where Part ='" & EscapeSql(Part) & "' and Area ='" & EscapeSql(CsgnList) & "' and  Year =" & Yr & " and Month=" & Mth)
                            If TempDS4.Tables(0).Rows.Count = 0 Then
                                VELVATIX.putD("Insert Into CsgnGrph (Part,Area,Year,Month) Values ('" & EscapeSql(Part) & "','" & EscapeSql(CsgnList) & "'," & Yr & "," & Mth & ")")
                            End If
                            UpdStr = "Update CsgnGrph Set "
                            UpdStr = UpdStr & "PurchQty = PurchQty +" & (Supp - ZASQty)
                            UpdStr = UpdStr & ",PurchVal = PurchVal +" & (Nett - ZASVal)
                            UpdStr = UpdStr & " where Part ='" & EscapeSql(Part) & "' and Area ='" & EscapeSql(CsgnList) & "' and  Year =" & Yr & " and Month=" & Mth
                            VELVATIX.putD(UpdStr)
                        End If
                    End If

                    'Update PartSuppliers
                    Dim AltPartSet As String = ""
                    ' The supplier–part link row is created on first receipt. For an existing row,
                    ' its SuppBCode is carried onto the Stktrans row as AltPart.
                    If GITfr = 0 And Val(VELVATIX.getO(stkO, i, "Supp")) > 0 And Not DontUpdateSupplier Then
                        If Val(VELVATIX.getO(stkO, i, "Supp")) > 0 Then
                            TempDS3 = New Data.DataSet
                            TempDS3 = VELVATIX.getD("Select * from ProdAlt where SuppProd ='" & EscapeSql(Part) & "' and SuppCode ='" & EscapeSql(SupplierCode) & "'")
                            If TempDS3.Tables(0).Rows.Count = 0 Then
                                VELVATIX.putD("Insert Into ProdAlt (SuppProd, SuppCode) Values ('" & EscapeSql(Part) & "','" & EscapeSql(SupplierCode) & "')")
                            Else
                                AltPartSet = ",AltPart = '" & EscapeSql(Trim(TempDS3.Tables(0).Rows(0).Item("SuppBCode") & "")) & "'"
                            End If
                            CmdStr = "Update ProdAlt Set"
                            CmdStr = CmdStr & " SuppCode ='" & EscapeSql(SupplierCode) & "'"
                            CmdStr = CmdStr & ",SuppProd ='" & EscapeSql(Part) & "'"
                            CmdStr = CmdStr & ",SuppPart ='" & EscapeSql(VELVATIX.getO(stkO, i, "SuppPart")) & "'"
                            ' SuppCost always takes the landed price, while SuppFOB changes only
                            ' when current cost is updated.
                            CmdStr = CmdStr & ",SuppCost =" & PreTax
                            If UpdateCurrentCost Then
                                CmdStr = CmdStr & ",SuppFOB =" & PreTax
                            End If

                            CmdStr = CmdStr & ",SuppInv ='" & EscapeSql(VELVATIX.getO(velvatixO, 1, "InvNo")) & "'"
                            CmdStr = CmdStr & ",SuppDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                            CmdStr = CmdStr & " Where SuppProd ='" & EscapeSql(Part) & "' and SuppCode ='" & EscapeSql(SupplierCode) & "'"
                            VELVATIX.putD(CmdStr)
                        End If
                    End If

                    'Update SOInv
                    If Trim(VELVATIX.getO(velvatixO, 1, "InvNo")) > "" Then
                        UpdStr = "Update SOInv Set"
                        UpdStr = UpdStr & " SuppCode = '" & EscapeSql(SupplierCode) & "'"
                        UpdStr = UpdStr & ",OrderNumber = '" & EscapeSql(VELVATIX.getO(velvatixO, 1, "OrderNo")) & "'"
                        UpdStr = UpdStr & ",Part = '" & EscapeSql(Part) & "'"
                        UpdStr = UpdStr & ",SupplierPart = '" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "SuppPart"))) & "'"
                        UpdStr = UpdStr & ",InvoiceNumber = '" & EscapeSql(Trim(VELVATIX.getO(velvatixO, 1, "InvNo"))) & "'"
                        UpdStr = UpdStr & ",DateSupplied ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                        UpdStr = UpdStr & ",QtySupplied =" & Supp
                        UpdStr = UpdStr & ",PriceSupplied =" & Val(VELVATIX.getO(stkO, i, "PreTax"))
                        UpdStr = UpdStr & ",Lne =" & i
                        UpdStr = UpdStr & ",Status ='GI'"
                        UpdStr = UpdStr & " where SuppCode ='" & EscapeSql(SupplierCode) & "'"
                        UpdStr = UpdStr & " and OrderNumber ='" & EscapeSql(VELVATIX.getO(velvatixO, 1, "OrderNo")) & "'"
                        UpdStr = UpdStr & " and Part ='" & EscapeSql(Part) & "'"
                        VELVATIX.putD(UpdStr)
                    End If
                    ' A transaction row is kept for any line with a supplied or ordered quantity,
                    ' or one that refers to an earlier entry by UID.
                    If Not Val(VELVATIX.getO(stkO, i, "Supp")) = 0 Or Not Val(VELVATIX.getO(stkO, i, "Ord")) = 0 Or Val(VELVATIX.getO(stkO, i, "UID")) > 0 Then
                        If Recall = "R" And Val(VELVATIX.getO(stkO, i, "UID")) > 0 Then
                            TempDS2 = New Data.DataSet
                            TempDS2 = VELVATIX.getD("Select UID, ID, DueDate,ShipDate, Ord, Supp, BkOrd, Price, Nett, Suspended, EnteredFrom, BatchNo from Stktrans " & _
                            "where UID = " & Val(VELVATIX.getO(stkO, i, "UID")))
                            If TempDS2.Tables(0).Rows.Count = 0 Then
                                Throw New Exception("Goods In not found with UID " & Val(VELVATIX.getO(stkO, i, "UID")))
                            End If
                            ' Re-booking reuses the stored row and takes its batch number. Since
                            ' recBatchNo is shared state, later new lines in this run get IDs from
                            ' that batch.
                            recBatchNo = Val(TempDS2.Tables(0).Rows(0).Item("BatchNo") & "")
                        Else
                            ' A new row is inserted with only ID and line number, which the UPDATE
                            ' below then uses as its key. Example: batch 123 gives ID 'GI123';
                            ' Trim removes the leading space Str puts before a positive number.
                            VELVATIX.putD("Insert Into Stktrans (ID, Lne) Values ('GI" & Trim(Str(recBatchNo)) & "'," & i & ")")
                        End If
                        UpdStr = "Update Stktrans Set"
                        UpdStr = UpdStr & " ID ='GI" & Trim(Str(recBatchNo)) & "'"
                        UpdStr = UpdStr & ",TrnType ='GI'"
                        UpdStr = UpdStr & ",OrderNo ='" & EscapeSql(VELVATIX.getO(velvatixO, 1, "OrderNo")) & "'"
                        UpdStr = UpdStr & ",Reference ='" & EscapeSql(SupplierCode) & "'"
                        UpdStr = UpdStr & ",InvNo ='" & EscapeSql(VELVATIX.getO(velvatixO, 1, "InvNo")) & "'"
                        UpdStr = UpdStr & ",DueDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                        UpdStr = UpdStr & ",Part ='" & EscapeSql(Part) & "'"
                        UpdStr = UpdStr & ",[Desc] ='" & EscapeSql(VELVATIX.getO(stkO, i, "Desc")) & "'"
                        UpdStr = UpdStr & ",Ord =" & Val(VELVATIX.getO(stkO, i, "Ord"))
                        UpdStr = UpdStr & ",Supp =" & Val(VELVATIX.getO(stkO, i, "Supp"))
                        UpdStr = UpdStr & ",Price =" & PreTax
                        UpdStr = UpdStr & ",PreTaxPrice =" & Val(VELVATIX.getO(stkO, i, "PreTax"))
                        UpdStr = UpdStr & ",SalesTax =" & Val(VELVATIX.getO(stkO, i, "SalesTax"))
                        UpdStr = UpdStr & ",GST =" & Val(VELVATIX.getO(stkO, i, "SalesTax"))
                        UpdStr = UpdStr & ",Nett =" & Val(VELVATIX.getO(stkO, i, "Nett"))
                        UpdStr = UpdStr & ",GrpCode ='" & EscapeSql(Trim(TempDR.Item("GrpCode") & "")) & "'"
                        UpdStr = UpdStr & ",Location ='" & EscapeSql(Trim(TempDR.Item("Location") & "")) & "'"
                        UpdStr = UpdStr & ",PackSlip ='" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "PackSlip"))) & "'"
                        UpdStr = UpdStr & ",PackSize ='" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "PkSize"))) & "'"
                        UpdStr = UpdStr & ",LaybyRef ='" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "Reference"))) & "'"
                        ' The recorded stock figures are the product quantity after the move
                        ' (Qty1) and the area quantity (AvailQty1).
                        UpdStr = UpdStr & ",InStkQty =" & Qty1
                        UpdStr = UpdStr & ",WHQty =" & AvailQty1
                        UpdStr = UpdStr & ",SuppPart ='" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "SuppPart"))) & "'" & AltPartSet
                        UpdStr = UpdStr & ",Freight =" & Val(VELVATIX.getO(stkO, i, "Freight"))
                        UpdStr = UpdStr & ",Lne =" & i
                        UpdStr = UpdStr & ",UserID ='" & EscapeSql(VELVATIXUser) & "'"
                        UpdStr = UpdStr & ",PartsLabour = 'P'"
                        UpdStr = UpdStr & ",BatchNo = " & recBatchNo
                        If CsgnYN Then
                            UpdStr = UpdStr & ",FromArea ='" & EscapeSql(CsgnList) & "'"
                        Else
                            UpdStr = UpdStr & ",FromArea ='" & EscapeSql(CsgnWH) & "'"
                        End If

                        ' SerialNo keeps the first serial followed by "+" when the text holds
                        ' several. Example: "A1,A2,A3" gives SerNo "A1+", while SerialNumbers
                        ' keeps the whole text.
                        SerialNumber = Trim(VELVATIX.getO(stkO, i, "SerialNo"))
                        SerNo = SerialNumber
                        SerialStr = SerialNumber
                        If SerialNumber > "" Then
                            i1 = InStr(SerialNumber, ",")
                            i2 = SerialNumber.Length
                            If i1 > 0 Then
                                SerNo = Mid(SerialNumber, 1, i1 - 1) & "+"
                            End If

                            If BusinfoDS.Tables(0).Rows(0).Item("TrackSerialNumbers") = True Then
                                SerialStr = ""
                                ' Characters build up until a comma or the last character, and
                                ' each collected value is inserted as one SerialNumbers row.
                                ' Example: "A1,A2" inserts "A1" at the comma and "A2" at the end.
                                For i1 = 1 To i2
                                    u = Mid(SerialNumber, i1, 1)
                                    If u = "," Or i1 = i2 Then
                                        If i1 = i2 Then
                                            SerialStr = SerialStr & u
                                        End If
                                        TempStr = "Insert Into SerialNumbers (SerialNumber,Part,SuppCode,PurchaseDate,Reference,PurchaseInvoice)"
                                        TempStr = TempStr & " Values ("
                                        TempStr = TempStr & "'" & EscapeSql(SerialStr) & "'"
                                        TempStr = TempStr & ",'" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "Part"))) & "'"
                                        TempStr = TempStr & ",'" & EscapeSql(SupplierCode) & "'"
                                        TempStr = TempStr & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                                        TempStr = TempStr & ",'" & EscapeSql(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo"))) & "'"
                                        TempStr = TempStr & ",'" & EscapeSql(VELVATIX.getO(velvatixO, 1, "InvNo")) & "'"
                                        TempStr = TempStr & ")"
                                        VELVATIX.putD(TempStr)
                                        SerialStr = ""
                                    Else
                                        SerialStr = SerialStr & u
                                    End If
                                Next
                            End If
                        End If
                        UpdStr = UpdStr & ",SerialNo ='" & EscapeSql(SerNo) & "'"
                        UpdStr = UpdStr & ",SerialNumbers ='" & EscapeSql(SerialNumber) & "'"
                        ' A re-booked line is matched by UID; a new line by the ID and line number
                        ' inserted above.
                        If Recall = "R" And Val(VELVATIX.getO(stkO, i, "UID")) > 0 Then
                            UpdStr = UpdStr & " where UID =" & Val(VELVATIX.getO(stkO, i, "UID"))
                        Else
                            UpdStr = UpdStr & " where ID ='GI" & Trim(Str(recBatchNo)) & "' and Lne = " & i
                        End If
                        VELVATIX.putD(UpdStr)

                        ' With job-card tracking on, a line supplied in full (Supp at least Ord
                        ' and above 0) sets Status 'R' on the JC and CO transactions for this pack
                        ' slip and part.
                        If PbsinfoDS.Tables(0).Rows(0).Item("GIJCActiveTracking") = True AndAlso (Val(VELVATIX.getO(stkO, i, "Supp")) >= Val(VELVATIX.getO(stkO, i, "Ord")) And Val(VELVATIX.getO(stkO, i, "Supp")) > 0) Then
                            VELVATIX.putD("Update Stktrans set Status ='R' where (id = 'JC" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "PackSlip"))) & "' or id = 'CO" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "PackSlip"))) & "') and Part = '" & EscapeSql(Trim(VELVATIX.getO(stkO, i, "Part"))) & "'")
                        End If

                    End If

                    If BusinfoDS.Tables(0).Rows(0).Item("AveVehicleCosts") = True Then
                        ' Vehicle average costing runs only for parts whose code starts with
                        ' "MCN-". A failure aborts the run with the message from VELVATIX.
                        If Mid(TempDR.Item("Part") & "", 1, 4) = "MCN-" Then
                            If AveVehiclesCostSQL(TempDR.Item("Part")) = False Then
                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                            End If
                        End If
                    End If
                End If
            Next
            StkUpdateSQL = True
        Catch ex As Exception
            ' Every failure, including the ones thrown above, ends up here. The message is kept
            ' for the caller, and the writes already sent are not undone here.
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, and turns Nothing into
    ''' an empty string through the &amp; "". Example: AB'C becomes AB''C.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        Return Replace(value & "", "'", "''")
    End Function

End Class

' Posts the stock effects of a point-of-sale document, one line at a time, from the row array stkO
' and header row 1 of velvatixO. For each line it updates the product record, the per-area record
' when areas are in use, and the monthly sales records, then writes a transaction through
' TrnUpdate. The document type in QOIType chooses which counters move. The credit flag in txtINV
' reverses the sign, and a credit also updates the matching earlier Stktrans row. The shared
' totals InvProfit, COGS and NSCOGS are rebuilt on each call, and the method relies on the
' recordsets and header fields already being open and loaded.
Partial Public Class UpdatePOS
    ''' <summary>
    ''' Posts each line of stkO to product, area, graph and transaction records. Any failure stops
    ''' at that line and returns False with the reason in VELVATIX.errorMessage.
    ''' </summary>
    Private Function StkUpdate() As Boolean

        ' Every failure inside the loop is raised as an exception and ends in the Catch, so the
        ' first failing line stops the run.
        Try
            Dim Qty, Qty1 As Single
            Dim unitcst, price, Nett, profit, PftPc, Val1, Val2 As Double
            Dim part, Desc, Disc, CsgnIE As String
            Dim NonStockItem As Boolean
            Dim CsgnLocalQty As Single
            Dim i1 As Integer
            Dim i As Integer
            ' These class-level totals are reset here, so after the call they hold only the sums
            ' for this document's lines.
            InvProfit = 0
            COGS = 0
            NSCOGS = 0
            i1 = 1
            ' i1 is the sign for every stock and sales amount below. For example, a sale of 3
            ' passes -3 to Qrec for InStkQty, while a credit of 3 passes -(3 × -1) = +3.
            If Trim(VELVATIX.getO(velvatixO, 1, "txtINV")) = "CREDIT" Then i1 = -1
            ' The Seek on Prodset matches on the current index, so it must be "Part" before the
            ' loop begins.
            Prodset.Index = "Part"
            ' Lines are read from index 1 to Length - 1, so element 0 of stkO is never processed.
            For i = 1 To stkO.Length - 1
                part = VELVATIX.getO(stkO, i, "Part")
                Desc = VELVATIX.getO(stkO, i, "Desc")
                Disc = VELVATIX.getO(stkO, i, "Disc")
                NonStockItem = False
                ' Qty is the ordered amount and Qty1 the supplied amount. Val turns blank or
                ' non-numeric text into 0.
                Qty = Val(VELVATIX.getO(stkO, i, "Ord"))
                Qty1 = Val(VELVATIX.getO(stkO, i, "Supp"))
                unitcst = Val(VELVATIX.getO(stkO, i, "UnitCost"))
                profit = Val(VELVATIX.getO(stkO, i, "Profit"))
                price = Val(VELVATIX.getO(stkO, i, "Price"))
                Nett = Val(VELVATIX.getO(stkO, i, "Nett"))
                ' The area code comes from header row 1, so every line uses the same area.
                CsgnIE = Trim(VELVATIX.getO(velvatixO, 1, "CsgnIE"))
                ' For a "PD*" line, price, profit and Nett are rebuilt from the retail price. With
                ' retail 12, cost 8, supplied 3 and tax 1.5, profit is (12 - 8) × 3 - 1.5 = 10.5
                ' and Nett is 36.
                If Disc = "PD*" Then
                    price = Val(VELVATIX.getO(stkO, i, "Retail"))
                    profit = (price - unitcst) * Qty1 - Val(VELVATIX.getO(stkO, i, "SalesTax"))
                    Nett = price * Qty1
                End If
                ' Invoice profit takes every line's profit, including lines that skip the product
                ' update below. The credit sign is not applied here.
                InvProfit = InvProfit + profit
                ' Product updates happen only when part compares above twenty spaces and the
                ' description contains neither "PREPAY" nor "CASHOUT". Other lines still reach
                ' TrnUpdate below.
                If part > Space(20) And InStr(UCase(Desc), "PREPAY") = 0 And InStr(UCase(Desc), "CASHOUT") = 0 Then
                    part = Trim(part)

                    Prodset.Seek("=", [part])
                    If Not Prodset.NoMatch Then
                        ' NonStockItem is set to True whenever the product record is found, and
                        ' this value is passed on to TrnUpdate.
                        NonStockItem = True
                        If VELVATIX.EditRec(Prodset) = False Then
                            Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                        End If
                        ' "I" updates stock and sales, "O" updates outstanding order quantities,
                        ' and "S" updates jobcard quantities. Any other type, such as "Q", changes
                        ' none of these counters, but it still gets the BatchNo and LastModified
                        ' stamp and the save.
                        If QOIType = "I" Then 'stock
                            ' A Zerostock product skips the quantity changes. Its cost is taken
                            ' from the line's unit cost and added to both COGS and NSCOGS.
                            If Prodset.Fields("Zerostock").Value = False Then
                                ' Stock is held per area only when areas are enabled and the
                                ' industry style is not "PX". Otherwise it is held on the product
                                ' record itself.
                                If CsgnYN And UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) <> "PX" Then
                                    ' The area key is taken from the header "CsgnIE" field and
                                    ' is the same for every line. A missing area record is
                                    ' created.
                                    CsgnSet.Seek("=", [part], CsgnIE)
                                    If Not CsgnSet.NoMatch Then
                                        If VELVATIX.EditRec(CsgnSet) = False Then
                                            Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                        End If
                                    Else
                                        If VELVATIX.AddNewRec(CsgnSet) = False Then
                                            Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                        End If
                                        CsgnSet.Fields("Part").Value = [part]
                                        CsgnSet.Fields("Area").Value = [CsgnIE]
                                    End If
                                    ' Sales values in this block and the ones below are the net
                                    ' amount without the line's sales tax, multiplied by the
                                    ' credit sign.
                                    VELVATIX.Qrec(CsgnSet, "SalQtyMtd", "", Qty1 * i1)
                                    VELVATIX.Qrec(CsgnSet, "SalValMtd", "", (Nett - Val(VELVATIX.getO(stkO, i, "SalesTax"))) * i1)
                                    VELVATIX.Qrec(CsgnSet, "PftValMtd", "", profit * i1)
                                    VELVATIX.Qrec(CsgnSet, "SalQtyYtd", "", Qty1 * i1)
                                    VELVATIX.Qrec(CsgnSet, "SalValYtd", "", (Nett - Val(VELVATIX.getO(stkO, i, "SalesTax"))) * i1)
                                    VELVATIX.Qrec(CsgnSet, "PftValYtd", "", profit * i1)
                                    CsgnSet.Fields("LSaleDate").Value = VelvatixDate
                                    ' The first sale date is set only when the area record does
                                    ' not yet hold a valid date, so the earliest sale is kept.
                                    If Not IsDate(CsgnSet.Fields("FSaleDate").Value) Then
                                        CsgnSet.Fields("FSaleDate").Value = VelvatixDate
                                    End If
                                    VELVATIX.Qrec(CsgnSet, "InStkQty", "", -(Qty1 * i1))
                                    ' This is read after the InStkQty change above, so the area's
                                    ' free quantity already reflects this line. With stock 10,
                                    ' customer orders 2 and jobcard orders 1, it gives 7.
                                    CsgnLocalQty = Val(CsgnSet.Fields("InStkqty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                    ' CsgnQty is a class-level value that holds this area's stock
                                    ' after the line.
                                    CsgnQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                    If [Businfoset].Fields("SyncLocationQty").Value = True Then
                                        ' A blank location is replaced with "TBA" before
                                        ' updateLcn, so the location movement always has a
                                        ' location name to post against.
                                        If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                        ' When the area is the one held in CsgnWH, the movement
                                        ' uses the product's location. Any other area uses its own
                                        ' location.
                                        If CsgnIE = CsgnWH Then
                                            rc = updateLcn([part], CsgnIE, Trim(Prodset.Fields("Location").Value & ""), -(Qty1 * i1)) 'deduct from prod loc
                                        Else
                                            rc = updateLcn([part], CsgnIE, Trim(CsgnSet.Fields("Location").Value & ""), -(Qty1 * i1)) 'deduct from csgn loc
                                        End If
                                    End If
                                    ' The area record is saved before the product fields that
                                    ' depend on it are set.
                                    If VELVATIX.UpdateRec(CsgnSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                    ' The product's stock comes from addCsgn for this part, and
                                    ' its LocalQty is set to the free quantity of this one area.
                                    Prodset.Fields("InStkQty").Value = addCsgn([part])
                                    Prodset.Fields("LocalQty").Value = CsgnLocalQty
                                Else
                                    If [Businfoset].Fields("SyncLocationQty").Value = True Then
                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                        rc = updateLcn([part], "", Trim(Prodset.Fields("Location").Value & ""), -(Qty1 * i1)) 'deduct from prod loc
                                    End If
                                    ' Without areas, stock moves on the product itself, and the
                                    ' free quantity is recomputed from the updated stock.
                                    VELVATIX.Qrec(Prodset, "InStkQty", "", -Qty1 * i1)
                                    Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InStkQty").Value & "") - Val(Prodset.Fields("CustordQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                End If
                                ' Cost of goods uses the product's average cost for the unsigned
                                ' supplied quantity, so a credit also increases COGS.
                                COGS = COGS + Qty1 * Val(Prodset.Fields("AveCost").Value & "")
                            Else
                                COGS = COGS + Qty1 * unitcst
                                NSCOGS = NSCOGS + Qty1 * unitcst
                            End If
                            ' Stock values are recomputed as quantity times average cost. For
                            ' example, 10 units at 2.5 gives 25.
                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            VELVATIX.Qrec(Prodset, "SalQtyMtd", "", Qty1 * i1)
                            VELVATIX.Qrec(Prodset, "SalQtyYtd", "", Qty1 * i1)
                            VELVATIX.Qrec(Prodset, "SalValMtd", "", (Nett - Val(VELVATIX.getO(stkO, i, "SalesTax"))) * i1)
                            VELVATIX.Qrec(Prodset, "SalValYtd", "", (Nett - Val(VELVATIX.getO(stkO, i, "SalesTax"))) * i1)
                            VELVATIX.Qrec(Prodset, "PftValMtd", "", profit * i1)
                            VELVATIX.Qrec(Prodset, "PftValYtd", "", profit * i1)
                            Prodset.Fields("LSaleDate").Value = VelvatixDate
                            ' The product's first sale date is set only when its numeric value is
                            ' 0, such as when it is blank.
                            If Val(Prodset.Fields("FSaleDate").Value & "") = 0 Then Prodset.Fields("FSaleDate").Value = VelvatixDate
                            Val2 = Val(Prodset.Fields("SalValMtd").Value)
                            Val1 = Val(Prodset.Fields("PftValMtd").Value)
                            PftPc = 0
                            ' Margin is profit as a percentage of sales, with zero sales leaving
                            ' it at 0. Profit 30 on sales 120 gives 25.
                            If Val2 <> 0 Then PftPc = Val1 * 100 / Val2
                            Prodset.Fields("PftPcMtd").Value = PftPc
                            Val2 = Val(Prodset.Fields("SalValYtd").Value)
                            Val1 = Val(Prodset.Fields("PftValYtd").Value)
                            PftPc = 0
                            If Val2 <> 0 Then PftPc = Val1 * 100 / Val2
                            Prodset.Fields("PftPcYtd").Value = PftPc
                            ' When only active parts are used, any sold product is marked active.
                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then
                                Prodset.Fields("Active").Value = True
                            End If
                        ElseIf QOIType = "O" Then 'order
                            ' An active customer or the BOSystem setting puts the outstanding
                            ' amount on customer orders. Otherwise it goes to jobcard orders.
                            ' Ordered 10 and supplied 4 adds 6 to the order quantity, passes -6
                            ' for LocalQty, and adds 6 × price to the order value.
                            If Custset.Fields("Active").Value = True Or Infoset.Fields("BOSystem").Value = True Then
                                VELVATIX.Qrec(Prodset, "CustOrdQty", "", Qty - Qty1)
                                VELVATIX.Qrec(Prodset, "LocalQty", "", (Qty - Qty1) * -1)
                                VELVATIX.Qrec(Prodset, "CustOrdVal", "", (Qty - Qty1) * price)
                            Else
                                VELVATIX.Qrec(Prodset, "JCOrdQty", "", Qty - Qty1)
                                VELVATIX.Qrec(Prodset, "LocalQty", "", (Qty - Qty1) * -1)
                                VELVATIX.Qrec(Prodset, "JCOrdVal", "", (Qty - Qty1) * price)
                            End If
                            ' Only the free value is recomputed here, because stock itself does
                            ' not change for an order.
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            ' The area record is found, or created for a new part and area pair,
                            ' and then the same outstanding quantity is added by direct field
                            ' arithmetic.
                            If CsgnYN Then
                                CsgnSet.Seek("=", [part], CsgnIE)
                                If Not CsgnSet.NoMatch Then
                                    If VELVATIX.EditRec(CsgnSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                Else
                                    If VELVATIX.AddNewRec(CsgnSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                    CsgnSet.Fields("Part").Value = [part]
                                    CsgnSet.Fields("Area").Value = [CsgnIE]
                                End If
                                If Custset.Fields("Active").Value = True Or Infoset.Fields("BOSystem").Value = True Then
                                    CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") + Qty - Qty1
                                    CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") + (Qty - Qty1) * price
                                Else
                                    CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") + Qty - Qty1
                                    CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") + (Qty - Qty1) * price
                                End If
                                ' The area's free quantity is stock less customer and jobcard
                                ' orders. It is valued at the product's average cost, because the
                                ' area record has no cost of its own here.
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                If VELVATIX.UpdateRec(CsgnSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                End If
                            End If
                        ElseIf QOIType = "S" Then 'jobcard
                            ' A jobcard commits the signed supplied quantity rather than the
                            ' outstanding amount.
                            VELVATIX.Qrec(Prodset, "JCOrdQty", "", Qty1 * i1)
                            VELVATIX.Qrec(Prodset, "LocalQty", "", Qty1 * i1 * -1)
                            VELVATIX.Qrec(Prodset, "JCOrdVal", "", Qty1 * price * i1)
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            If CsgnYN Then
                                CsgnSet.Seek("=", [part], CsgnIE)
                                If Not CsgnSet.NoMatch Then
                                    If VELVATIX.EditRec(CsgnSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                Else
                                    If VELVATIX.AddNewRec(CsgnSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                    CsgnSet.Fields("Part").Value = [part]
                                    CsgnSet.Fields("Area").Value = [CsgnIE]
                                End If
                                CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") + Qty1 * i1
                                CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") + Qty1 * price * i1
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                If VELVATIX.UpdateRec(CsgnSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                End If
                            End If
                        End If
                        ' Every found product is stamped with the batch number and date and then
                        ' saved, whatever the document type.
                        Prodset.Fields("BatchNo").Value = recBatchNo
                        Prodset.Fields("LastModified").Value = VelvatixDate
                        If VELVATIX.UpdateRec(Prodset) = False Then
                            Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                        End If
                        ' Monthly sales records are kept only for invoices. A missing record for
                        ' the part, year and month is created with its key fields.
                        If QOIType = "I" Then
                            ' VelvatixDate is read by position: characters 4-5 give the month and 7-10
                            ' the year, so a "dd/mm/yyyy" text gives Mth 3 for "xx/03/yyyy".
                            Mth = CInt(Val(Mid(VelvatixDate, 4, 2)))
                            Yr = CInt(Val(Mid(VelvatixDate, 7, 4)))
                            ' The lookup key is part, year and month, so each part has one record
                            ' per calendar month.
                            PGrphSet.Seek("=", [part], Yr, Mth)
                            If Not PGrphSet.NoMatch Then
                                If VELVATIX.EditRec(PGrphSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                End If
                            Else
                                If VELVATIX.AddNewRec(PGrphSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                End If
                                PGrphSet.Fields("Part").Value = [part]
                                PGrphSet.Fields("Year").Value = [Yr]
                                PGrphSet.Fields("Month").Value = [Mth]
                            End If
                            ' These totals follow the same signed quantities, net amounts and
                            ' profit as the product's month-to-date fields.
                            VELVATIX.Qrec(PGrphSet, "SalesQty", "", Qty1 * i1)
                            VELVATIX.Qrec(PGrphSet, "SalesVal", "", (Nett - Val(VELVATIX.getO(stkO, i, "SalesTax"))) * i1)
                            VELVATIX.Qrec(PGrphSet, "ProfitVal", "", profit * i1)
                            If VELVATIX.UpdateRec(PGrphSet) = False Then
                                Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                            End If
                            ' With areas in use, a second monthly record keyed by part, area, year
                            ' and month gets the same amounts.
                            If CsgnYN Then
                                Mth = CInt(Val(Mid(VelvatixDate, 4, 2)))
                                Yr = CInt(Val(Mid(VelvatixDate, 7, 4)))
                                CsgnGrphSet.Seek("=", [part], CsgnIE, Yr, Mth)
                                If Not CsgnGrphSet.NoMatch Then
                                    If VELVATIX.EditRec(CsgnGrphSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                Else
                                    If VELVATIX.AddNewRec(CsgnGrphSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                    CsgnGrphSet.Fields("Part").Value = [part]
                                    CsgnGrphSet.Fields("Area").Value = [CsgnIE]
                                    CsgnGrphSet.Fields("Year").Value = [Yr]
                                    CsgnGrphSet.Fields("Month").Value = [Mth]
                                End If
                                VELVATIX.Qrec(CsgnGrphSet, "SalesQty", "", Qty1 * i1)
                                VELVATIX.Qrec(CsgnGrphSet, "SalesVal", "", (Nett - Val(VELVATIX.getO(stkO, i, "SalesTax"))) * i1)
                                VELVATIX.Qrec(CsgnGrphSet, "ProfitVal", "", profit * i1)
                                If VELVATIX.UpdateRec(CsgnGrphSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                End If
                            End If
                        End If
                    End If
                End If
                ' A transaction is written for every line, including lines skipped by the product
                ' test. "I" posts as "IE", "S" posts as "CO", and "Q" posts as "QT".
                If QOIType = "I" Then 'stock
                    If Not TrnUpdate(i, "IE", NonStockItem) Then
                        Throw New System.Exception("Error TrnUpdate " & VELVATIX.errorMessage)
                    End If
                ElseIf QOIType = "O" And (Qty1 < Qty Or (Qty1 = 0 And Qty = 0 And Val(VELVATIX.getO(velvatixO, 1, "OrderTotal")) > 0 And Desc > Space(100))) Then
                    If Not TrnUpdate(i, "CO", NonStockItem) Then 'Order
                        Throw New System.Exception("Error TrnUpdate " & VELVATIX.errorMessage)
                    End If
                ElseIf QOIType = "S" Then
                    If Not TrnUpdate(i, "CO", NonStockItem) Then 'Sales
                        Throw New System.Exception("Error TrnUpdate " & VELVATIX.errorMessage)
                    End If
                ElseIf QOIType = "Q" Then
                    If Not TrnUpdate(i, "QT", NonStockItem) Then 'Quote
                        Throw New System.Exception("Error TrnUpdate " & VELVATIX.errorMessage)
                    End If
                End If
                ' For a credit, the supplied quantity is added unsigned to RfcQty on the earlier
                ' Stktrans row that has this line's ID and part.
                If Trim(VELVATIX.getO(velvatixO, 1, "txtINV")) = "CREDIT" Then
                    If Trim(VELVATIX.getO(stkO, i, "ID")) > "" And Trim(part) > Space(20) Then
                        ' Single quotes are doubled so that an ID or part containing an apostrophe
                        ' stays inside the SQL string.
                        Dim s As String = "Select * from Stktrans where Id = '" & Replace(Trim(VELVATIX.getO(stkO, i, "ID")), "'", "''") & "' and Part = '" & Replace(part, "'", "''") & "'"
                        Dim rs As DAO.Recordset = Pbsdb.OpenRecordset(s)
                        Try
                            ' Only the current record right after opening is edited. When no row
                            ' matches, nothing is changed and no error is raised.
                            If rs.RecordCount > 0 Then
                                If VELVATIX.EditRec(rs) = False Then Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                rs.Fields("RfcQty").Value = Val(rs.Fields("rfcQty").Value & "") + Qty1
                                If VELVATIX.UpdateRec(rs) = False Then Throw New System.Exception("Error StkUpdate " & VELVATIX.errorMessage)
                            End If
                        Finally
                            ' The recordset is closed even when the edit throws, before the
                            ' exception reaches the outer Catch.
                            rs.Close()
                        End Try
                    End If
                End If
            Next
            Return True
        Catch ex As System.Exception
            ' Changes already saved for earlier lines are not reversed here. The caller sees only
            ' False and this message.
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class

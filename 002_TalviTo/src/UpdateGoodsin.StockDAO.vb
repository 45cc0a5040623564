' Posts each received goods-in line to stock. For each entry of stkO whose part is found in
' Prodset, StkUpdateDAO applies the net received quantity to the product record, recomputes landed
' and weighted average cost, and replaces the sell prices. When areas are active (CsgnYN), it does
' the same to the area row and then re-derives the product total. It then applies the same
' quantity and value deltas to the monthly purchase history, the alternate-supplier row and any
' matching supplier-order invoice row, and writes or rewrites the GI stock transaction with its
' serial numbers. Header values such as DueDate, InvNo and OrderNo come from entry 1 of velvatixO,
' and class-level state (Recall, GITfr, KitMfg, recBatchNo, CsgnList, CsgnWH and the open
' recordsets) chooses the branches. On recall ("R") the earlier receipt's quantity and value are
' subtracted, so a reposted receipt replaces the old one instead of adding to it.
Partial Public Class UpdateGoodsin

    Private Function StkUpdateDAO() As Boolean

        Dim CsgnW As String
        Dim CsgnWh_Instkqty As Single
        Dim CsgnCallUp_Instkqty As Single
        Dim CsgnWHCost As Single
        Dim stkCost As Double
        Dim CsgnCost As Double
        Dim lneT As Integer
        Dim PrevAvePrice As Single
        Dim AdjustedAvePrice As Single
        Dim PrevCsgnAvePrice As Single
        Dim AdjustedCsgnAvePrice As Single
        Dim CsgnCostAdj As Double
        Dim DiscountPrice As Double
        Dim partToUpdate As String
        Dim AdjustedInstkqty As Single
        Dim AdjustedCsgnInstkqty As Single
        Dim prevInstkqty As Single
        Dim prevCsgnInstkqty As Single
        Dim PrevInstkVal As Double
        Dim RQty As Single
        Dim OldInvStkqty As Single
        Dim OldInvno As Double
        Dim ordSrl As Integer
        Dim grpCodeT As String
        Dim supplierCodeT As String
        Dim catT As Integer
        Dim SuppdAlt As Single
        Dim recBatchNoStr As String
        Dim loc As String
        Dim pos As Integer
        Dim srl As String
        Dim srl1 As String
        Dim srlRecname As DAO.Recordset
        Dim temprs As DAO.Recordset
        Dim qdf As DAO.QueryDef

        ' CsgnLit is a copy of CsgnList taken once at the start, and it is used as the area key
        ' for the monthly area history rows further down.
        Dim CsgnLit As String = CsgnList  'for literal use
        ' The result starts as True; only the Catch block turns it to False, so any exception
        ' raised inside the loop is the single failure path.
        StkUpdateDAO = True
        Try
            Dim orsid As String
            ' Entries are read from index 1 through Length - 1, so slot 0 of stkO is never
            ' visited.
            For lneT = 1 To stkO.Length - 1

                ' This is a string comparison against twenty spaces: an empty part, or one made
                ' only of spaces up to that length, sorts at or below it and the entry is skipped,
                ' while any visible character lifts it above.
                If VELVATIX.getO(stkO, lneT, "Part") > Space(20) Then


                    partToUpdate = VELVATIX.getO(stkO, lneT, "Part")

                    ' Seek matches on the table's current index; if nothing matches, the whole
                    ' entry is ignored, including history and transaction records.
                    Prodset.Seek("=", partToUpdate)

                    If Not Prodset.NoMatch Then
                        ' SuppdAlt is the supplied quantity and drives every quantity delta below;
                        ' stkCost is the line's Nett value and drives every value delta.
                        SuppdAlt = Val(VELVATIX.getO(stkO, lneT, "Supp"))

                        stkCost = Val(VELVATIX.getO(stkO, lneT, "Nett"))

                        ' EditRec must succeed before any Prodset field is written; on failure the
                        ' helper's message is raised as an exception so the Catch block reports
                        ' it.
                        If VELVATIX.EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function


                        ' CsgnCost starts as the pre-tax unit cost; freight per unit is added to
                        ' it later, but only inside the non-transfer, non-kit branch.
                        CsgnCost = Val(VELVATIX.getO(stkO, lneT, "PreTax"))

                        ' These two figures are reset for every entry, so only a recall with a
                        ' matching earlier record makes them non-zero.
                        OldInvStkqty = 0 : OldInvno = 0
                        If Recall = "R" Then
                            If Val(VELVATIX.getO(stkO, lneT, "UID")) > 0 Then
                                GIStkSet.Seek("=", Val(VELVATIX.getO(stkO, lneT, "UID")))
                                If Not GIStkSet.NoMatch Then
                                    ' On recall the earlier GI record found by UID gives the
                                    ' quantity received last time (OldInvStkqty) and its value as
                                    ' quantity times price (OldInvno). For example, 3 at 5.00
                                    ' gives 15, and both are subtracted from the new figures so
                                    ' the receipt is replaced rather than counted twice.
                                    OldInvStkqty = Val(GIStkSet.Fields("Supp").Value & "")
                                    OldInvno = Val(GIStkSet.Fields("Supp").Value & "") * Val(GIStkSet.Fields("Price").Value & "")

                                    ' When the business shows supplier-order dates, a recalled
                                    ' receipt clears the product's SuppordDate.
                                    If Businfoset.Fields("ShowSODate").Value = True Then
                                        Prodset.Fields("SuppordDate").Value = System.DBNull.Value
                                    End If


                                End If
                            End If
                        End If

                        ' The previous average cost and quantity are captured before InstkQty is
                        ' overwritten, because the average-cost formulas below need the
                        ' pre-receipt figures.
                        PrevAvePrice = Val(Prodset.Fields("AveCost").Value & "")

                        prevInstkqty = Val(Prodset.Fields("InStkQty").Value & "")

                        ' Net change is new supplied minus previously received. For example, 10 in
                        ' stock, recall of a receipt of 3 now posted as 4: 10 + (4 - 3) = 11.
                        AdjustedInstkqty = prevInstkqty + (SuppdAlt - OldInvStkqty)
                        Prodset.Fields("InstkQty").Value = AdjustedInstkqty

                        ' Last supplier, last purchase date and last invoice are updated only when
                        ' something was actually supplied and this is not kit manufacture; the
                        ' invoice number is cut to the column width.
                        If SuppdAlt > 0 And KitMfg = 0 Then
                            Prodset.Fields("LastSupp").Value = SupplierCode
                            Prodset.Fields("LPurDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
                            Prodset.Fields("LastGIInvoice").Value = Mid(VELVATIX.getO(velvatixO, 1, "InvNo"), 1, Prodset.Fields("LastGIInvoice").Size)
                        End If

                        ' First purchase date is set only once, when the field does not yet hold a
                        ' date.
                        If Not IsDate(Prodset.Fields("FPurDate").Value & "") Then Prodset.Fields("FpurDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")


                        ' Cost, price and purchase statistics are skipped for transfers (GITfr =
                        ' 1) and kit manufacture; in those cases CsgnCost stays the bare pre-tax
                        ' cost for everything written later.
                        If Not GITfr = 1 And KitMfg = 0 Then
                            ' Qrec is given the net deltas, so a recalled receipt moves
                            ' month-to-date and year-to-date purchases only by the difference.
                            If DontUpdateSupplier = False Then
                                If Prodset.Fields("ZeroStock").Value = True Then
                                    DiscountPrice += stkCost - OldInvno
                                End If
                                VELVATIX.Qrec(Prodset, "PurQtyMtd", "", SuppdAlt - OldInvStkqty)
                                VELVATIX.Qrec(Prodset, "PurQtyYtd", "", SuppdAlt - OldInvStkqty)
                                VELVATIX.Qrec(Prodset, "PurValMtd", "", stkCost - OldInvno)
                                VELVATIX.Qrec(Prodset, "PurValYtd", "", stkCost - OldInvno)
                            End If


                            ' The old LastCost is copied into AllocQty before LastCost is replaced
                            ' two steps down; the order matters.
                            If SuppdAlt > 0 Then Prodset.Fields("AllocQty").Value = Val(Prodset.Fields("LastCost").Value & "")


                            ' Freight is spread per unit. For example, freight 20 over 4 units
                            ' gives 5, so a pre-tax cost of 10 becomes a landed LastCost of 15.
                            ' With nothing supplied no division happens and the adjustment is 0.
                            If SuppdAlt > 0 Then
                                CsgnCostAdj = Val(VELVATIX.getO(stkO, lneT, "Freight")) / SuppdAlt
                            Else
                                CsgnCostAdj = 0
                            End If

                            'Breaks gst Income statetment
                            If SuppdAlt > 0 Then
                                Prodset.Fields("LastCost").Value = CsgnCost + CsgnCostAdj
                            End If


                            'update dealer cost first
                            If UpdateCurrentCost And SuppdAlt > 0 Then
                                ' Current cost changes only when the preferred-supplier rule is
                                ' off, the part's preferred supplier (upper-cased) equals
                                ' SupplierCode, or the part has no preferred supplier.
                                If Businfoset.Fields("CurrCostOnlyPrefSupp").Value = False Or (UCase(Trim(Prodset.Fields("PrefSupp").Value & "")) = SupplierCode) Or (Trim(Prodset.Fields("PrefSupp").Value & "") = "") Then
                                    ' With MarkupHigherOnly on, CurrCost may only rise. Note that
                                    ' it receives the pre-freight cost, because freight is added
                                    ' to CsgnCost only afterwards.
                                    If CsgnCost > Val(Prodset.Fields("CurrCost").Value & "") Or Pbsinfoset.Fields("MarkupHigherOnly").Value = False Then
                                        Prodset.Fields("CurrCost").Value = CsgnCost
                                    End If
                                End If
                            End If

                            ' From here on CsgnCost is the landed unit cost, used for the average,
                            ' the area row, the alternate-supplier cost and the GI record price.
                            CsgnCost = CsgnCost + CsgnCostAdj

                            ' Despite its name, CsgnWHCost holds the product's quantity after this
                            ' receipt, read back from the field written above.
                            CsgnWHCost = Val(Prodset.Fields("InStkQty").Value & "")

                            ' If there was no prior average or the stock before or after is below
                            ' one unit, the average is simply the landed cost; this also keeps the
                            ' divisions below from using a zero or negative quantity.
                            If PrevAvePrice = 0 Or prevInstkqty < 1 Or CsgnWHCost < 1 Then
                                Prodset.Fields("AveCost").Value = CsgnCost
                            ElseIf OldInvStkqty = 0 Then
                                ' This is a weighted average for a fresh receipt. For example, 10
                                ' at 5.00 plus 4 at 6.00 over 14 units: (50 + 24) / 14 is about
                                ' 5.29.
                                Prodset.Fields("AveCost").Value = ((prevInstkqty * PrevAvePrice) + (SuppdAlt * CsgnCost)) / CsgnWHCost
                            Else
                                ' On recall, the earlier receipt's value is taken out of the old
                                ' stock value first. For example, (10 × 5.00) - 15 = 35, then (35
                                ' + 4 × 6.00) / 11 is about 5.36.
                                PrevInstkVal = ((prevInstkqty) * PrevAvePrice) - OldInvno
                                Prodset.Fields("AveCost").Value = (PrevInstkVal + (SuppdAlt * CsgnCost)) / CsgnWHCost

                            End If

                            ' AllocVal keeps the product's current level 1 or level 2 price before
                            ' the new prices are written over it just below.
                            If Infoset.Fields("PriceLvl2").Value = False Then
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price1").Value & "")
                            Else
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price2").Value & "")
                            End If

                            If Not Val(Val(Prodset.Fields("Price1").Value & "") <> Val(VELVATIX.getO(stkO, lneT, "Price1")) Or _
                            (Not Val(Prodset.Fields("Price2").Value & "") = Val(VELVATIX.getO(stkO, lneT, "Price2"))) Or _
                            (Not Val(Prodset.Fields("Price3").Value & "") = Val(VELVATIX.getO(stkO, lneT, "Price3")))) = 0 Then Prodset.Fields("PriceUpdated").Value = VelvatixDate


                            ' All six sell prices are replaced by the entry's values; a missing or
                            ' non-numeric value becomes 0 through Val.
                            Prodset.Fields("Price1").Value = Val(VELVATIX.getO(stkO, lneT, "Price1"))
                            Prodset.Fields("Price2").Value = Val(VELVATIX.getO(stkO, lneT, "Price2"))
                            Prodset.Fields("Price3").Value = Val(VELVATIX.getO(stkO, lneT, "Price3"))
                            Prodset.Fields("Price4").Value = Val(VELVATIX.getO(stkO, lneT, "Price4"))
                            Prodset.Fields("Price5").Value = Val(VELVATIX.getO(stkO, lneT, "Price5"))
                            Prodset.Fields("Price6").Value = Val(VELVATIX.getO(stkO, lneT, "Price6"))


                            ' Markup changes only when the entry carries one.
                            If Trim(VELVATIX.getO(stkO, lneT, "MU")) > "" Then Prodset.Fields("Markup").Value = Trim(VELVATIX.getO(stkO, lneT, "MU"))

                        End If


                        ' With areas active, the area row keyed by part and CsgnList is edited, or
                        ' created with its key fields when missing.
                        If CsgnYN Then
                            CsgnSet.Seek("=", partToUpdate, CsgnList)
                            If Not CsgnSet.NoMatch Then
                                If VELVATIX.EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function
                            Else
                                If VELVATIX.AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function
                                CsgnSet.Fields("Part").Value = partToUpdate
                                CsgnSet.Fields("Area").Value = CsgnList
                            End If
                            ' The area's own prior quantity and average are captured, reusing
                            ' PrevAvePrice, so the same averaging rules run on area figures.
                            prevCsgnInstkqty = Val(CsgnSet.Fields("InStkQty").Value & "")
                            PrevAvePrice = Val(CsgnSet.Fields("AveCost").Value & "")

                            ' The area gets the same net quantity and value deltas as the product;
                            ' its InStkQty is then read back as the post-receipt area quantity.
                            VELVATIX.Qrec(CsgnSet, "PurQtyMtd", "", SuppdAlt - OldInvStkqty)
                            VELVATIX.Qrec(CsgnSet, "PurQtyYtd", "", SuppdAlt - OldInvStkqty)
                            VELVATIX.Qrec(CsgnSet, "PurValMtd", "", stkCost - OldInvno)
                            VELVATIX.Qrec(CsgnSet, "PurValYtd", "", stkCost - OldInvno)
                            VELVATIX.Qrec(CsgnSet, "InStkQty", "", SuppdAlt - OldInvStkqty)

                            ' Area cost and average change only when something was supplied, using
                            ' the same three cases as the product average with area quantities.
                            If SuppdAlt > 0 Then
                                CsgnSet.Fields("LastCost").Value = CsgnCost
                                AdjustedCsgnInstkqty = Val(CsgnSet.Fields("InStkQty").Value & "")

                                If PrevAvePrice = 0 Or prevCsgnInstkqty < 1 Or AdjustedCsgnInstkqty < 1 Then

                                    CsgnSet.Fields("AveCost").Value = CsgnCost

                                ElseIf OldInvStkqty = 0 Then

                                    CsgnSet.Fields("AveCost").Value = ((prevCsgnInstkqty * PrevAvePrice) + (SuppdAlt * CsgnCost)) / AdjustedCsgnInstkqty

                                Else

                                    PrevInstkVal = (prevCsgnInstkqty * PrevAvePrice) - OldInvno
                                    CsgnSet.Fields("AveCost").Value = (PrevInstkVal + (SuppdAlt * CsgnCost)) / AdjustedCsgnInstkqty

                                End If
                            End If

                            ' Area values are rebuilt from quantity times average. LocalQty is
                            ' stock less customer and job-card orders; for example 20 - 3 - 2 =
                            ' 15.
                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                            CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                            CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                            ' Zero-stock parts have every area quantity, value and cost forced to
                            ' 0 after the calculations, whatever they produced.
                            If Prodset.Fields("ZeroStock").Value = True Then
                                CsgnSet.Fields("InStkVal").Value = 0
                                CsgnSet.Fields("InStkQty").Value = 0
                                CsgnSet.Fields("LocalQty").Value = 0
                                CsgnSet.Fields("LocalVal").Value = 0
                                CsgnSet.Fields("AveCost").Value = 0
                                CsgnSet.Fields("LastCost").Value = 0
                            End If

                            ' Area last purchase date always takes the receipt's DueDate; the
                            ' first purchase date is set only if empty.
                            CsgnSet.Fields("LPurDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
                            If Not IsDate(CsgnSet.Fields("FPurDate").Value) Then CsgnSet.Fields("FPurDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")

                            ' CsgnWh_Instkqty holds the area quantity after the receipt; it feeds
                            ' the product LocalQty and the WHQty on the GI record.
                            CsgnWh_Instkqty = Val(CsgnSet.Fields("InStkqty").Value & "")

                            ' With location sync on, blank locations become "TBA" before
                            ' updateLcnDAO, so a location value is always passed along with the
                            ' net quantity.
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"

                                'Update location field for part if Warehouse selected 
                                If CsgnList = CsgnWH Then
                                    ' For the warehouse area the product's location is used; for
                                    ' any other area, the area row's own location is used.
                                    If Not updateLcnDAO(Pbsdb, partToUpdate, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), SuppdAlt - OldInvStkqty) Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function
                                Else
                                    If Not updateLcnDAO(Pbsdb, partToUpdate, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), SuppdAlt - OldInvStkqty) Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function
                                End If
                            End If

                            ' The area row is saved before the warehouse row is looked up, since
                            ' this Seek moves CsgnSet off the record just written.
                            If (VELVATIX.UpdateRec(CsgnSet) = False) Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function
                            CsgnSet.Seek("=", partToUpdate, CsgnWH)

                            If Not CsgnSet.NoMatch Then
                                ' After this, the product LocalQty becomes the area quantity less
                                ' customer orders, and the product InStkQty is replaced by the
                                ' value addCsgnDAO returns for the part, called only after the
                                ' area row has been saved.
                                CsgnCallUp_Instkqty = Val(CsgnSet.Fields("InStkqty").Value & "")
                            Else
                                CsgnCallUp_Instkqty = 0
                            End If

                            'Update Qty on Hand
                            Prodset.Fields("LocalQty").Value = CsgnWh_Instkqty - Val(Prodset.Fields("CustOrdQty").Value & "")

                            'Update InstkQty after change quantities in area
                            Prodset.Fields("InStkQty").Value = addCsgnDAO(Pbsdb, partToUpdate)


                        Else
                            ' Without areas, location sync passes an empty area name to
                            ' updateLcnDAO.
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                '
                                'Update location field for part if --- NO --- areas are active 
                                If Not updateLcnDAO(Pbsdb, partToUpdate, "", Trim(Prodset.Fields("Location").Value & ""), SuppdAlt - OldInvStkqty) Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                            End If

                            ' Without areas, LocalQty is stock less customer and job-card orders,
                            ' taken from the product's own quantity.
                            Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InStkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")

                            CsgnCallUp_Instkqty = Val(Prodset.Fields("InStkQty").Value & "")
                        End If

                        ' Product values are rebuilt from the final quantities and average, then
                        ' zeroed for zero-stock parts the same way as the area row.
                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                        If Prodset.Fields("ZeroStock").Value = True Then
                            Prodset.Fields("InStkVal").Value = 0
                            Prodset.Fields("InStkQty").Value = 0
                            Prodset.Fields("LocalQty").Value = 0
                            Prodset.Fields("LocalVal").Value = 0
                            Prodset.Fields("AveCost").Value = 0
                            Prodset.Fields("LastCost").Value = 0
                        End If

                        ' When only active parts are allowed, receiving stock marks the part
                        ' active.
                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                        Prodset.Fields("LastModified").Value = VelvatixDate

                        ' recBatchNo is class-level; a recall further down can change it, and that
                        ' value is then stamped on the products of later entries.
                        Prodset.Fields("BatchNo").Value = recBatchNo

                        ' The product row is saved here, before the order reduction and history
                        ' updates, so those steps run against the committed product.
                        If VELVATIX.UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                        ' In mode "E", entries linked to an order line (UID) reduce that order. By
                        ' default the supplied quantity is used, but when BackOrders is 0 and an
                        ' ordered quantity exists, the ordered quantity is used instead.
                        If Recall = "E" Then
                            If Val(VELVATIX.getO(stkO, lneT, "UID")) > 0 Then
                                RQty = SuppdAlt
                                If BackOrders = 0 Then
                                    If Val(VELVATIX.getO(stkO, lneT, "Ord")) > 0 Then
                                        RQty = Val(VELVATIX.getO(stkO, lneT, "Ord"))
                                    End If
                                End If
                                ordSrl = lneT

                                ' SOReduceDAO is called with the order line UID and the chosen
                                ' quantity; a False result aborts the run.
                                If Not SOReduceDAO(Val(VELVATIX.getO(stkO, lneT, "UID")), RQty) Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                            End If
                        End If


                        ' Monthly purchase history is kept only for real supplier receipts: not
                        ' transfers, not kit manufacture, and only when supplier updates are
                        ' allowed.
                        If GITfr = 0 And KitMfg = 0 And DontUpdateSupplier = False Then

                            ' Month and year are cut from fixed positions of DueDate, characters
                            ' 4-5 and 7-10, so DueDate must be laid out as a two-digit day, a
                            ' two-digit month and a four-digit year.
                            Mth = CInt(Val(Mid(VELVATIX.getO(velvatixO, 1, "DueDate"), 4, 2)))
                            Yr = CInt(Val(Mid(VELVATIX.getO(velvatixO, 1, "DueDate"), 7, 4)))

                            ' The history row keyed by part, year and month is edited, or created
                            ' with those keys; the net deltas are then applied to it.
                            PGrphSet.Seek("=", partToUpdate, Yr, Mth)
                            If Not PGrphSet.NoMatch Then
                                If VELVATIX.EditRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function
                            Else
                                If VELVATIX.AddNewRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                                PGrphSet.Fields("Part").Value = partToUpdate
                                PGrphSet.Fields("Year").Value = Yr
                                PGrphSet.Fields("Month").Value = Mth
                            End If
                            VELVATIX.Qrec(PGrphSet, "PurchQty", "", SuppdAlt - OldInvStkqty)
                            VELVATIX.Qrec(PGrphSet, "PurchVal", "", stkCost - OldInvno)

                            If VELVATIX.UpdateRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function


                            If CsgnYN Then

                                ' The area history row uses CsgnLit as its area key, alongside
                                ' part, year and month.
                                CsgnGrphSet.Seek("=", partToUpdate, CsgnLit, Yr, Mth)    'Tixgraph  CsgnLit for literal use

                                If Not CsgnGrphSet.NoMatch Then
                                    If VELVATIX.EditRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function
                                Else
                                    If VELVATIX.AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                                    CsgnGrphSet.Fields("Part").Value = partToUpdate
                                    CsgnGrphSet.Fields("Area").Value = CsgnLit    'Tixgraph
                                    CsgnGrphSet.Fields("Year").Value = Yr
                                    CsgnGrphSet.Fields("Month").Value = Mth
                                End If

                                VELVATIX.Qrec(CsgnGrphSet, "PurchQty", "", SuppdAlt - OldInvStkqty)
                                VELVATIX.Qrec(CsgnGrphSet, "PurchVal", "", stkCost - OldInvno)

                                If VELVATIX.UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                            End If

                        End If

                        'updating Suppliers and SOInvoice registers

                        If GITfr = 0 And Val(VELVATIX.getO(stkO, lneT, "Supp")) > 0 And DontUpdateSupplier = False Then
                            ' The alternate-supplier row is keyed by the part code (held in
                            ' supplierCodeT) and SupplierCode; a new row gets the supplier code
                            ' cut to the column width.
                            If Val(VELVATIX.getO(stkO, lneT, "Supp")) > 0 Then

                                'Update altSupp register
                                supplierCodeT = CStr(Prodset.Fields("Part").Value & "")
                                Altset.Seek("=", supplierCodeT, SupplierCode)

                                If Not Altset.NoMatch Then
                                    If VELVATIX.EditRec(Altset) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function
                                Else
                                    If VELVATIX.AddNewRec(Altset) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                                    Altset.Fields("SuppProd").Value = VELVATIX.getO(stkO, lneT, "Part")
                                    Altset.Fields("SuppCode").Value = Mid(SupplierCode, 1, Altset.Fields("SuppCode").Size)

                                End If

                                ' Supplier part number and invoice number are written only when
                                ' present, so existing values survive blank entries.
                                If VELVATIX.getO(stkO, lneT, "SuppPart") > "" Then Altset.Fields("SuppPart").Value = VELVATIX.getO(stkO, lneT, "SuppPart")

                                ' SuppCost receives CsgnCost, which includes freight only when the
                                ' cost branch ran; SuppFOB follows only when current costs are
                                ' being updated.
                                Altset.Fields("SuppCost").Value = CsgnCost


                                If UpdateCurrentCost Then Altset.Fields("SuppFOB").Value = CsgnCost

                                If VELVATIX.getO(velvatixO, 1, "InvNo") > "" Then Altset.Fields("SuppInv").Value = Mid(VELVATIX.getO(velvatixO, 1, "InvNo"), 1, Altset.Fields("SuppInv").Size)

                                Altset.Fields("SuppDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")

                                If VELVATIX.UpdateRec(Altset) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                            End If
                        End If 'Test supplier

                        ' updating SOinvoiceTrack
                        If Trim(VELVATIX.getO(velvatixO, 1, "InvNo")) > "" Then

                            ' A supplier-order invoice row is updated only if one already exists
                            ' for this supplier, order number and part; none is created here.
                            SOInvSet.Seek("=", SupplierCode, VELVATIX.getO(velvatixO, 1, "OrderNo"), VELVATIX.getO(stkO, lneT, "Part"))

                            If Not SOInvSet.NoMatch Then

                                If VELVATIX.EditRec(SOInvSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                                If VELVATIX.getO(velvatixO, 1, "InvNo") > "" Then SOInvSet.Fields("InvoiceNumber").Value = VELVATIX.getO(velvatixO, 1, "InvNo")

                                SOInvSet.Fields("DateSupplied").Value = VELVATIX.getO(velvatixO, 1, "DueDate")

                                ' It records the gross supplied quantity and pre-tax price, not
                                ' the net recall delta, and marks the row "GI".
                                SOInvSet.Fields("QtySupplied").Value = Val(VELVATIX.getO(stkO, lneT, "Supp"))

                                SOInvSet.Fields("PriceSupplied").Value = Val(VELVATIX.getO(stkO, lneT, "PreTax"))

                                SOInvSet.Fields("Status").Value = "GI"

                                If VELVATIX.UpdateRec(SOInvSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                            End If

                        End If

                        ' A GI transaction is written when the entry has a supplied or ordered
                        ' quantity, or is linked by UID.
                        If Not (Val(VELVATIX.getO(stkO, lneT, "Supp")) = 0 And Val(VELVATIX.getO(stkO, lneT, "Ord")) = 0) _
                         Or Val(VELVATIX.getO(stkO, lneT, "UID")) > 0 Then
                            ' On recall the earlier GI record is edited in place, so it is
                            ' replaced rather than duplicated; if it is gone, a new one is added.
                            If Recall = "R" And Val(VELVATIX.getO(stkO, lneT, "UID")) > 0 Then 'recall
                                GIStkSet.Seek("=", Val(VELVATIX.getO(stkO, lneT, "UID"))) ' search recall record
                                If Not GIStkSet.NoMatch Then                         'and update if found
                                    If VELVATIX.EditRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                                    ' The recalled record's batch number is taken over, so the
                                    ' rewritten record keeps its original ID.
                                    recBatchNo = Val(GIStkSet.Fields("BatchNo").Value & "")

                                Else
                                    If VELVATIX.AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                                End If
                            Else

                                If VELVATIX.AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                            End If
                            ' Str puts a leading space before positive numbers, which Trim
                            ' removes; for example, batch 1234 gives the ID "GI1234".
                            GIStkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
                            ' Text fields are cut with Mid to each column's Size, so long header
                            ' or line values are truncated instead of failing the update.
                            If VELVATIX.getO(velvatixO, 1, "InvNo") > "" Then GIStkSet.Fields("InvNo").Value = Mid(VELVATIX.getO(velvatixO, 1, "InvNo") & "", 1, GIStkSet.Fields("InvNo").Size)
                            GIStkSet.Fields("Reference").Value = SupplierCode
                            GIStkSet.Fields("DueDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")

                            If VELVATIX.getO(velvatixO, 1, "OrderNo") > "" Then GIStkSet.Fields("OrderNo").Value = Mid(VELVATIX.getO(velvatixO, 1, "OrderNo"), 1, GIStkSet.Fields("OrderNo").Size)

                            GIStkSet.Fields("TrnType").Value = "GI"
                            If VELVATIX.getO(stkO, lneT, "Part") > "" Then GIStkSet.Fields("Part").Value = Trim(VELVATIX.getO(stkO, lneT, "Part"))
                            If VELVATIX.getO(stkO, lneT, "Desc") > "" Then GIStkSet.Fields("Desc").Value = Trim(Mid(VELVATIX.getO(stkO, lneT, "Desc"), 1, GIStkSet.Fields("Desc").Size))

                            GIStkSet.Fields("Ord").Value = Val(VELVATIX.getO(stkO, lneT, "Ord"))
                            GIStkSet.Fields("Supp").Value = Val(VELVATIX.getO(stkO, lneT, "Supp"))
                            ' Price stores the unit cost as it stands at this point (landed when
                            ' the cost branch ran); PreTaxPrice keeps the entry's raw pre-tax
                            ' value.
                            GIStkSet.Fields("Price").Value = CsgnCost
                            GIStkSet.Fields("PreTaxPrice").Value = Val(VELVATIX.getO(stkO, lneT, "PreTax"))
                            GIStkSet.Fields("SalesTax").Value = Val(VELVATIX.getO(stkO, lneT, "SalesTax"))
                            GIStkSet.Fields("GST").Value = Val(VELVATIX.getO(stkO, lneT, "SalesTax"))
                            GIStkSet.Fields("Nett").Value = Val(VELVATIX.getO(stkO, lneT, "Nett"))
                            If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then GIStkSet.Fields("Grpcode").Value = Mid(Prodset.Fields("GrpCode").Value & "", 1, GIStkSet.Fields("Grpcode").Size)

                            If Trim(Prodset.Fields("Location").Value & "") > "" Then GIStkSet.Fields("Location").Value = Mid(Prodset.Fields("Location").Value & "", 1, GIStkSet.Fields("Location").Size)

                            ' For an area other than the warehouse, the record's location is
                            ' replaced by that area row's location, or blank if the area row is
                            ' not found.
                            If CsgnList > "" And Not (CsgnList = CsgnWH) Then
                                CsgnSet.Seek("=", VELVATIX.getO(stkO, lneT, "Part"), CsgnList)
                                If Not CsgnSet.NoMatch Then
                                    GIStkSet.Fields("Location").Value = Mid(Trim(CsgnSet.Fields("Location").Value & ""), 1, GIStkSet.Fields("Location").Size)

                                Else
                                    GIStkSet.Fields("Location").Value = ""
                                End If
                            End If

                            If VELVATIX.getO(stkO, lneT, "PackSlip") > "" Then GIStkSet.Fields("PackSlip").Value = Trim(VELVATIX.getO(stkO, lneT, "PackSlip"))
                            If VELVATIX.getO(stkO, lneT, "PKSize") > "" Then GIStkSet.Fields("PackSize").Value = Mid(VELVATIX.getO(stkO, lneT, "PkSize"), 1, GIStkSet.Fields("PackSize").Size)
                            If VELVATIX.getO(stkO, lneT, "Reference") > "" Then GIStkSet.Fields("LaybyRef").Value = Mid(VELVATIX.getO(stkO, lneT, "Reference"), 1, GIStkSet.Fields("LaybyRef").Size)

                            ' Instkqty is the product quantity computed before any area re-total;
                            ' WHQty is the area quantity, assigned only in the area branch.
                            GIStkSet.Fields("Instkqty").Value = AdjustedInstkqty
                            GIStkSet.Fields("WHQty").Value = CsgnWh_Instkqty
                            If VELVATIX.getO(stkO, lneT, "SuppPart") > "" Then GIStkSet.Fields("SuppPart").Value = VELVATIX.getO(stkO, lneT, "SuppPart")
                            If Val(VELVATIX.getO(stkO, lneT, "Freight")) <> 0 Then GIStkSet.Fields("Freight").Value = Val(VELVATIX.getO(stkO, lneT, "Freight"))
                            GIStkSet.Fields("Lne").Value = lneT
                            GIStkSet.Fields("KitUpdated").Value = True
                            If VELVATIXUser > "" Then GIStkSet.Fields("UserID").Value = Mid(VELVATIXUser, 1, GIStkSet.Fields("UserID").Size)
                            GIStkSet.Fields("PartsLabour").Value = "P"
                            GIStkSet.Fields("BatchNo").Value = recBatchNo

                            ' FromArea is the area list when areas are active, otherwise the
                            ' warehouse code, in each case only if non-empty.
                            If CsgnYN Then
                                If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                            Else
                                If CsgnWH > "" Then GIStkSet.Fields("FromArea").Value = CsgnWH
                            End If

                            ' SerialNo keeps the first serial followed by "+" when the entry holds
                            ' a comma list, for example "A1,B2" gives "A1+"; SerialNumbers keeps
                            ' the whole list, cut to fit.
                            srl = Trim(VELVATIX.getO(stkO, lneT, "SerialNo"))

                            If srl > "" Then
                                pos = InStr(srl, ",")
                                If pos > 0 Then
                                    GIStkSet.Fields("SerialNo").Value = Left(Mid(srl, 1, pos - 1) & "+", GIStkSet.Fields("SerialNo").Size)
                                Else
                                    GIStkSet.Fields("SerialNo").Value = Left(srl, GIStkSet.Fields("SerialNo").Size)
                                End If
                                GIStkSet.Fields("SerialNumbers").Value = Left(srl, GIStkSet.Fields("SerialNumbers").Size)

                                ' With serial tracking on, each comma-separated serial gets its
                                ' own SerialNumbers row carrying the part, supplier, date, invoice
                                ' and order reference.
                                If Businfoset.Fields("GITrackSerialNumbers").Value = True Then

                                    srlRecname = Pbsdb.OpenTable("SerialNumbers")

                                    srl1 = ""
                                    ' The list is scanned one character at a time: characters
                                    ' build up in srl1, and each comma, or the last character
                                    ' after it is appended, writes a row. For example, "A1,B2"
                                    ' writes "A1" and then "B2".
                                    For j As Integer = 1 To Len(srl)
                                        loc = Mid(srl, j, 1)
                                        If (loc = "," Or j = Len(srl)) Then
                                            If (j = Len(srl)) Then srl1 &= loc

                                            VELVATIX.AddNewRec(srlRecname)
                                            srlRecname.Fields("SerialNumber").Value = srl1
                                            srlRecname.Fields("Part").Value = Trim(VELVATIX.getO(stkO, lneT, "Part"))
                                            srlRecname.Fields("SuppCode").Value = SupplierCode
                                            srlRecname.Fields("PurchaseDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
                                            srlRecname.Fields("PurchaseInvoice").Value = VELVATIX.getO(velvatixO, 1, "InvNo")
                                            srlRecname.Fields("Reference").Value = VELVATIX.getO(velvatixO, 1, "OrderNo")
                                            VELVATIX.UpdateRec(srlRecname)
                                            srl1 = ""
                                        Else
                                            srl1 &= loc
                                        End If
                                    Next
                                End If
                            End If

                            ' The GI record is saved only after every field, including the serial
                            ' fields, is set.
                            If VELVATIX.UpdateRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function


                            ' With job-card tracking on and the line fully supplied, the "JC" plus
                            ' packing-slip transaction in Pbsdb and the "CO" plus packing-slip
                            ' transaction in Pbodb for this part get status "R".
                            If Pbsinfoset.Fields("GIJCActiveTracking").Value = True Then
                                If (Val(VELVATIX.getO(stkO, lneT, "Supp")) >= Val(VELVATIX.getO(stkO, lneT, "Ord"))) And Val(VELVATIX.getO(stkO, lneT, "Supp")) > 0 Then
                                    ' The id and part go in as query parameters, not joined into
                                    ' the SQL text; only the current row of each result is edited.
                                    qdf = Pbsdb.CreateQueryDef("", "PARAMETERS pId Text ( 255 ), pPart Text ( 255 ); Select * from stktrans where id = pId and Part = pPart")
                                    qdf.Parameters("pId").Value = "JC" & Trim(VELVATIX.getO(stkO, lneT, "PackSlip"))
                                    qdf.Parameters("pPart").Value = Trim(VELVATIX.getO(stkO, lneT, "Part"))
                                    temprs = qdf.OpenRecordset()
                                    If temprs.RecordCount > 0 Then

                                        If VELVATIX.EditRec(temprs) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                                        temprs.Fields("Status").Value = "R"

                                        If VELVATIX.UpdateRec(temprs) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function


                                    End If
                                    qdf = Pbodb.CreateQueryDef("", "PARAMETERS pId Text ( 255 ), pPart Text ( 255 ); Select * from stktrans where id = pId and Part = pPart")
                                    qdf.Parameters("pId").Value = "CO" & Trim(VELVATIX.getO(stkO, lneT, "PackSlip"))
                                    qdf.Parameters("pPart").Value = Trim(VELVATIX.getO(stkO, lneT, "Part"))
                                    temprs = qdf.OpenRecordset()
                                    If temprs.RecordCount > 0 Then

                                        If VELVATIX.EditRec(temprs) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                                        temprs.Fields("Status").Value = "R"

                                        If VELVATIX.UpdateRec(temprs) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                                    End If
                                End If

                            End If

                        End If 'recall

                        '***********manage Ave Present Vehicles
                        If Businfoset.Fields("AveVehicleCosts").Value = True Then
                            ' Parts whose code starts with "MCN-" also get vehicle cost averaging
                            ' when that business option is on.
                            If Mid(Prodset.Fields("Part").Value & "", 1, 4) = "MCN-" Then
                                If AveVehiclesCostDAO(Prodset.Fields("Part").Value) = False Then Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage) : Exit Function

                            End If
                        End If

                    End If

                End If


            Next

            ' Reached only when every entry went through; rows saved before a failure are not
            ' undone by anything in this method.
            StkUpdateDAO = True

        Catch ex As Exception
            ' Every helper failure was rethrown with the helper's message, so the caller sees one
            ' message in VELVATIX.errorMessage and a False result.
            VELVATIX.errorMessage = ex.Message
            StkUpdateDAO = False
        End Try
    End Function

End Class

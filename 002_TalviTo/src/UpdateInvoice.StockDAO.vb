' Posts the lines of an invoice (InvType "I"), credit ("C") or "T" document to stock. For each
' line in stkO it first adds to invoice-level totals (labour, parts, retail and sales tax, cost of
' goods, profit). For lines whose part code is found in Prodset it then adjusts on-hand quantity,
' stock value, sales or purchase/usage figures and profit percentages on the product record and,
' when CsgnYN is set, on the area record in CsgnSet. It also rolls each line into the monthly rows
' of PGrphSet and CsgnGrphSet, settles any linked order line in Stktrans, raises new backorders,
' marks matching COInvSet rows supplied and writes a transaction through TrnUpdateDAO. Prodset,
' CsgnSet, Businfoset, Infoset, stkO, velvatixO and the other recordsets and flags it reads must
' be open and set before the call. Results go to class-level totals, with the Boolean return and
' errorMessage reporting failure.
Imports DAO

Partial Public Class UpdateInvoice

    ''' <summary>
    ''' Returns True only after every line has been processed. Any failed EditRec, AddNewRec,
    ''' UpdateRec, DeleteRec or TrnUpdateDAO call throws, and the Catch at the end turns that into a
    ''' False return with errorMessage set, so the remaining lines are not processed.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        '   For each stock item, checks existing stock balance and updates stock qty, ave cost and sale information
        '   COSet, Backorder set and StkSet (stock transactions) can be amended if required

        Dim PrevQty As Single
        Dim BOn As Boolean
        ' Quantity read from the line's "Bord" field. It drives both the new backorder raised near
        ' the end and the amount left outstanding on a settled order line.
        Dim BOQty As Single
        Dim StkTransSet As DAO.Recordset
        Dim DueDate As String
        Dim I As Integer
        Dim Value As Double
        Dim BOPrice As Double
        Dim Part As String
        Dim PartBO As Boolean
        Dim ProfitV As Double
        Dim ProfitP As Double
        Dim SalePrice As Double
        Dim Profit As Double
        Dim Qty As Single
        Dim SalesVal As Double
        Dim I1 As Integer
        Dim Nett As Double
        ' Despite its name, this holds the line's "Supp" value and is used everywhere as the
        ' quantity supplied, never as a money amount.
        Dim CostVal As Single
        ' Starts as the line's UnitCost and may be replaced by the product's average or blended
        ' cost, plus retail tax per unit, before profit is worked out.
        Dim OrdPrice As Double

        Try

            ' Opened on the UID index so that a line's UID can be sought directly when settling
            ' the order line it came from. It is closed in the Finally block whether or not
            ' posting succeeds.
            StkTransSet = Pbodb.OpenTable("Stktrans")
            StkTransSet.Index = "UID"
            ' Sign multiplier applied to quantities, values and profit so that one code path
            ' serves both sales (+1) and credits (-1).
            I1 = 1
            ' These totals are class-level and accumulate across lines, so they are reset here to
            ' keep a repeated call from adding to the previous document's figures.
            InvProfit = 0
            COGS = 0
            NSCOGS = 0
            RetailTax = 0
            InvLabour = 0
            InvParts = 0
            PartSalesTax = 0

            '   Sales types are set to 1, credits to -1
            If InvType = "C" Then I1 = -1

            ' Prodset must be on the Part index for the Seek below to match by part code.
            Prodset.Index = "Part"
            Items = 0

            ' The loop starts at index 1, so element 0 of stkO is never processed as a line.
            For I = 1 To stkO.Length - 1

                Part = getO(stkO, I, "Part")
                PartBO = False

                CostVal = Val(getO(stkO, I, "Supp"))

                BOQty = CSng(Val(getO(stkO, I, "Bord")))

                OrdPrice = Val(getO(stkO, I, "UnitCost"))
                Profit = Val(getO(stkO, I, "Profit"))
                SalePrice = Val(getO(stkO, I, "Price"))

                Value = Val(getO(stkO, I, "Nett"))

                ' The due date is taken from the header row, so it is the same for every line. It
                ' supplies the month and year of the history rows and the supply date written to
                ' COInvSet.
                DueDate = Trim(getO(velvatixO, 1, "DueDate"))


                ' String comparison against a run of spaces: a blank or all-space value does not
                ' sort above it, so only lines with a part code or a non-blank description count
                ' toward the totals.
                If Part > Space(20) Or getO(stkO, I, "Desc") > Space(100) Then
                    RetailTax = RetailTax + Val(getO(stkO, I, "RetailTax"))
                    PartSalesTax = PartSalesTax + Val(getO(stkO, I, "Salestax"))
                    ' A line with no part code, or with tax code "L", is labour. Every other
                    ' counted line is parts. Either way its Nett value is added.
                    If Part <= Space(20) Or getO(stkO, I, "TaxCode") = "L" Then
                        InvLabour = InvLabour + Value
                    Else
                        InvParts = InvParts + Value
                    End If
                End If

                If Part > Space(20) Then
                    ' Items counts part lines with a supplied quantity above 0.01. A line with
                    ' quantity 0 or less, or 0.005, is not counted.
                    If CostVal > 0.01 Then
                        Items = Items + 1
                    End If

                    BOn = False

                    Prodset.Seek("=", Part)
                    If Prodset.NoMatch = False And Part > Space(20) Then

                        ' PartBO becomes True only when the part exists in Prodset. It stays False
                        ' for unknown or blank parts, and its value is passed to both TrnUpdateDAO
                        ' calls for this line.
                        PartBO = True
                        ' The product record must be in edit mode before any of its fields change.
                        ' A failure aborts the whole posting.
                        If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        PrevQty = CSng(Val(Prodset.Fields("InStkQty").Value & ""))
                        ' With consignment areas, the starting quantity comes from the warehouse
                        ' area row (CsgnWH) rather than the product total, or 0 when that row does
                        ' not exist.
                        If CsgnYN Then
                            CsgnSet.Seek("=", Part, CsgnWH)
                            If CsgnSet.NoMatch = False Then
                                PrevQty = CSng(Val(CsgnSet.Fields("InStkqty").Value & ""))
                            Else
                                PrevQty = 0
                            End If
                        End If

                        'CORRECT LOCAL ITEM TOTAL PRICE IF CODE HAS CHANGED SINCE ORDER
                        If Not Val(Prodset.Fields("AveCost").Value & "") = 0 And Prodset.Fields("ZeroStock").Value = False Then
                            ' When recosting is on and more is supplied than is in stock, the line
                            ' cost blends the stock on hand at average cost with the shortfall at
                            ' the ordered cost. For example, 10 supplied with 4 in stock, UnitCost
                            ' 5 and AveCost 3 gives (6*5 + 4*3)/10 = 4.2. Negative stock counts as
                            ' 0, so the whole quantity is costed at UnitCost.
                            If Businfoset.Fields("ReCostItem").Value = True And CostVal > 0 And CostVal > Val(Prodset.Fields("InStkQty").Value & "") Then
                                Qty = Val(Prodset.Fields("InStkQty").Value & "")
                                If Qty < 0 Then Qty = 0
                                OrdPrice = ((CostVal - Qty) * OrdPrice + Qty * Val(Prodset.Fields("AveCost").Value & "")) / CostVal
                            Else
                                ' Otherwise the product's average cost replaces the ordered cost.
                                ' Neither branch runs for ZeroStock items or when AveCost is zero,
                                ' so the line's UnitCost is kept.
                                OrdPrice = Val(Prodset.Fields("AveCost").Value & "")
                            End If
                        End If

                        If CostVal <> 0 Then
                            ' Retail tax is spread per unit, so a line with tax 6 and quantity 10
                            ' adds 0.6 to the unit cost. A zero quantity skips this step, which
                            ' avoids dividing by zero.
                            OrdPrice = OrdPrice + Val(getO(stkO, I, "RetailTax")) / CostVal  'INCLUDE RETAIL TAX IN COST
                        End If

                        ' When GSTInvPrice is non-zero, prices include sales tax, so the line's
                        ' SalesTax is taken off both profit and nett. For example, 2 units at 11.5
                        ' with cost 6 and tax 1.5 give profit 2*5.5 - 1.5 = 9.5.
                        If GSTInvPrice = 0 Then

                            Profit = CostVal * (SalePrice - OrdPrice)
                            Nett = Value
                        Else

                            Profit = CostVal * (SalePrice - OrdPrice) - Val(getO(stkO, I, "SalesTax"))
                            Nett = Value - Val(getO(stkO, I, "SalesTax"))
                        End If

                        ' Items that do not hold stock add the line cost (OrdPrice, including
                        ' retail tax) to both COGS and NSCOGS. Stocked items add to COGS only in
                        ' the AdjustStock branch below.
                        If Prodset.Fields("ZeroStock").Value = True Then
                            COGS = COGS + (CostVal * OrdPrice)
                            NSCOGS = NSCOGS + (CostVal * OrdPrice)
                        End If

                        ' Stock moves only when the header's AdjustStock is 1 and the item holds
                        ' stock. The quantity is negated and signed, so a sale passes a negative
                        ' amount and a credit a positive one.
                        If Val(getO(velvatixO, 1, "AdjustStock")) = 1 And Prodset.Fields("ZeroStock").Value = False Then
                            Qrec(Prodset, "InStkQty", "", -(CostVal * I1))
                            ' Cost of goods for stocked items uses the product's average cost, not
                            ' OrdPrice, so recosting and retail tax do not enter it here.
                            COGS = COGS + (CostVal * Val(Prodset.Fields("AveCost").Value & ""))
                            ' PrevQty is set at the start of each product line and again here or in
                            ' the consignment branch. LocalQty further down subtracts customer orders
                            ' from it.
                            PrevQty = CSng(Val(Prodset.Fields("InStkQty").Value & ""))

                            If CsgnYN Then


                                ' The movement is booked against the selling area CsgnList,
                                ' whereas PrevQty was read from the warehouse area. A missing area
                                ' row is created with its two key fields, Part and Area.
                                CsgnSet.Seek("=", Part, CsgnList)
                                If CsgnSet.NoMatch = False Then

                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Else

                                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    CsgnSet.Fields("Part").Value = Part
                                    CsgnSet.Fields("Area").Value = CsgnList
                                End If

                                ' "T" documents skip the area's sales, value and profit figures.
                                ' Only the quantity and cost fields below are updated for them.
                                If InvType <> "T" Then
                                    Qrec(CsgnSet, "SalQtyMtd", "", CostVal * I1)  'SALES QTY
                                    Qrec(CsgnSet, "SalQtyYtd", "", CostVal * I1)  'SALES QTY

                                    Qrec(CsgnSet, "SalValMtd", "", Nett * I1)  'SALES VALUE
                                    Qrec(CsgnSet, "SalValYtd", "", Nett * I1)  'SALES VALUE

                                    Qrec(CsgnSet, "PftValMtd", "", Profit * I1)  'PROFIT VALUE 
                                    Qrec(CsgnSet, "PftValYtd", "", Profit * I1)  'PROFIT VALUE 

                                    ' Sale dates are stored as "dd/MMM/yyyy" text. The first-sale
                                    ' date is written only while the field does not hold a valid
                                    ' date, so once set it is kept.
                                    CsgnSet.Fields("LSaleDate").Value = VELVATIXDateDT.ToString("dd/MMM/yyyy")
                                    If IsDate(CsgnSet.Fields("FSaleDate").Value) = False Then
                                        CsgnSet.Fields("FSaleDate").Value = VELVATIXDateDT.ToString("dd/MMM/yyyy")
                                    End If


                                End If
                                ' The area's on-hand quantity moves by the same signed amount as
                                ' the product's.
                                Qrec(CsgnSet, "InStkQty", "", -(CostVal * I1))
                                ' Costs are copied from the product only while the area's own
                                ' value is zero and the product's is positive, so existing area
                                ' costs are never overwritten here.
                                If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                ' The area's stock value is recomputed after the cost copy, so a
                                ' newly created row is valued at the product's average cost.
                                CsgnSet.Fields("InStkVal").Value = Val(CsgnSet.Fields("InStkQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                ' The area's new on-hand quantity is left in the class-level
                                ' CsgnQty.
                                CsgnQty = CSng(Val(CsgnSet.Fields("InStkQty").Value & ""))


                                ' Local (free) quantity is on hand less customer orders. For
                                ' example, 8 on hand with 3 on order gives 5.
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                CsgnSet.Fields("LSaleDate").Value = VELVATIXDateDT.ToString("dd/MMM/yyyy")
                                If IsDate(CsgnSet.Fields("FSaleDate").Value) = False Then CsgnSet.Fields("FSaleDate").Value = VELVATIXDateDT.ToString("dd/MMM/yyyy")

                                SalesVal = Val(CsgnSet.Fields("SalValMtd").Value & "")

                                ProfitV = Val(CsgnSet.Fields("PftValMtd").Value & "")
                                ProfitP = 0
                                ' Month-to-date profit percentage comes from the running totals.
                                ' For example, profit 25 on sales 200 gives 12.5. It is left at 0
                                ' when sales are zero, which avoids dividing by zero.
                                If SalesVal <> 0 Then ProfitP = (ProfitV * 100) / SalesVal

                                CsgnSet.Fields("PftPcMtd").Value = ProfitP

                                SalesVal = Val(CsgnSet.Fields("SalValYtd").Value & "")

                                ProfitV = Val(CsgnSet.Fields("PftValYtd").Value & "")
                                ProfitP = 0
                                If SalesVal <> 0 Then ProfitP = (ProfitV * 100) / SalesVal

                                CsgnSet.Fields("PftPcYtd").Value = ProfitP

                                'MOD 7 SavedQty
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    ' Blank locations are set to "TBA" first, so updateLcnDAO
                                    ' always receives a location.
                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    ' When selling from the warehouse area, the product's location
                                    ' is used. Otherwise the area row's own location is used.
                                    If CsgnList = CsgnWH Then
                                        rc = CInt(updateLcnDAO(Pbsdb, Part, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), -(CostVal * I1)))
                                    Else
                                        rc = CInt(updateLcnDAO(Pbsdb, Part, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), -(CostVal * I1)))
                                    End If
                                End If

                                ' The area row must be saved before seeking the warehouse row,
                                ' because the Seek moves CsgnSet to another record and unsaved
                                ' edits would be lost.
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                ' PrevQty is reread from the warehouse area after the movement, so
                                ' the product's LocalQty below is based on the warehouse quantity.
                                CsgnSet.Seek("=", Part, CsgnWH)
                                If CsgnSet.NoMatch = False Then
                                    PrevQty = CSng(Val(CsgnSet.Fields("InStkqty").Value & ""))  'SAVE PREVQTY TO COMPARE WITH PRODSET
                                Else
                                    PrevQty = 0
                                End If
                                ' The product's on-hand figure is replaced by the value returned
                                ' from addCsgnDAO, overriding the direct adjustment made to this
                                ' record earlier.
                                Prodset.Fields("InStkQty").Value = addCsgnDAO(Pbsdb, Part)

                            Else


                                ' Without consignment areas, only the product location is filled
                                ' in, and the saved location quantity moves by the signed amount.
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                If Businfoset.Fields("SyncLocationQty").Value = True Then 'Update the SavedQty
                                    rc = CInt(updateLcnDAO(Pbsdb, Part, "", Trim(Prodset.Fields("Location").Value & ""), -(CostVal * I1)))
                                End If
                            End If

                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            ' PrevQty here is the product's adjusted on-hand, or the warehouse
                            ' area's quantity when consignment is in use.
                            Prodset.Fields("LocalQty").Value = PrevQty - Val(Prodset.Fields("CustOrdQty").Value & "")
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        End If

                        ' The first-sale date is filled in whether or not stock was adjusted,
                        ' including on "T" documents.
                        If IsDate(Prodset.Fields("FSaleDate").Value) = False Then Prodset.Fields("FSaleDate").Value = VELVATIXDateDT.ToString("dd/MMM/yyyy")
                        ' "T" documents are not sales. With TIUsage off they reduce month-to-date
                        ' purchase quantity and value. With it on they add to usage for both month
                        ' and year.
                        If InvType = "T" Then
                            If Businfoset.Fields("TIUsage").Value = False Then
                                Prodset.Fields("PurQtyMtd").Value = Val(Prodset.Fields("PurQtyMtd").Value & "") - CostVal * I1
                                Prodset.Fields("PurValMtd").Value = Prodset.Fields("PurValMtd").Value - (Value * I1)
                            Else
                                Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + (CostVal * I1)
                                Prodset.Fields("UseQtyYtd").Value = Prodset.Fields("UseQtyYtd").Value + (CostVal * I1)
                            End If
                        Else

                            ' For invoices and credits, the sales, value and profit figures are
                            ' signed by I1, so a credit reverses a sale.
                            Prodset.Fields("LSaleDate").Value = VELVATIXDateDT.ToString("dd/MMM/yyyy")
                            Qrec(Prodset, "SalQtyMtd", "", CostVal * I1)  'SALES QTY
                            Qrec(Prodset, "SalQtyYtd", "", CostVal * I1)  'SALES QTY
                            Qrec(Prodset, "SalValMtd", "", Nett * I1)  'SALES VALUE
                            Qrec(Prodset, "SalValYtd", "", Nett * I1)  'SALES VALUE

                            Qrec(Prodset, "PftValMtd", "", Profit * I1)  'PROFIT VALUE 
                            Qrec(Prodset, "PftValYtd", "", Profit * I1)  'PROFIT VALUE 
                        End If


                        ' Percentages are recomputed from the month and year totals after the
                        ' update, as for the area row.
                        SalesVal = Val(Prodset.Fields("SalValMtd").Value & "")

                        ProfitV = Val(Prodset.Fields("PftValMtd").Value & "")
                        ProfitP = 0
                        If SalesVal <> 0 Then ProfitP = (ProfitV * 100) / SalesVal

                        Prodset.Fields("PftPcMtd").Value = ProfitP

                        SalesVal = Val(Prodset.Fields("SalValYtd").Value & "")

                        ProfitV = Val(Prodset.Fields("PftValYtd").Value & "")
                        ProfitP = 0
                        If SalesVal <> 0 Then ProfitP = (ProfitV * 100) / SalesVal

                        Prodset.Fields("PftPcYtd").Value = ProfitP

                        ' When ActivePartsOnly is set, any part that is posted is marked active.
                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                        Prodset.Fields("LastModified").Value = VELVATIXDateDT.ToString("dd/MMM/yyyy")
                        Prodset.Fields("BatchNo").Value = recBatchNo
                        ' The product is saved here. It is reopened further down if an order line
                        ' or backorder must be settled.
                        If UpdateRec(Prodset) = False Then
                            Throw New Exception("Error StkUpdate " & errorMessage)
                        End If

                        ' Month and year are taken from characters 4-5 and 7-10 of the due date,
                        ' which assumes a two-digit day, two-digit month and four-digit year.
                        Mth = CInt(Val(Mid(DueDate, 4, 2)))
                        Yr = CInt(Val(Mid(DueDate, 7, 4)))
                        ' Monthly history rows are keyed by part, year and month. A missing row is
                        ' created with those keys before it is added to.
                        PGrphSet.Seek("=", Part, Yr, Mth)

                        If PGrphSet.NoMatch = False Then
                            If EditRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        Else

                            If AddNewRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            PGrphSet.Fields("Part").Value = Part
                            PGrphSet.Fields("Year").Value = Yr
                            PGrphSet.Fields("Month").Value = Mth
                        End If

                        ' For "T" documents the sign is fixed rather than taken from I1: purchases
                        ' are reduced and usage is increased.
                        If InvType = "T" Then
                            If Businfoset.Fields("TIUsage").Value = False Then
                                Qrec(PGrphSet, "PurchQty", "", CostVal * -1)
                                Qrec(PGrphSet, "PurchVal", "", Value * -1)
                            Else
                                Qrec(PGrphSet, "UsageQty", "", CostVal * 1)
                            End If
                        Else
                            Qrec(PGrphSet, "SalesQty", "", CostVal * I1)  'SALES QTY
                            Qrec(PGrphSet, "SalesVal", "", Nett * I1)  'SALES VALUE
                            Qrec(PGrphSet, "ProfitVal", "", Profit * I1)  'PROFIT VALUE
                        End If

                        If UpdateRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        If CsgnYN Then

                            Mth = CInt(Val(Mid(DueDate, 4, 2)))
                            Yr = CInt(Val(Mid(DueDate, 7, 4)))
                            ' The area's history rows carry the selling area as an extra key.
                            ' Otherwise they follow the same rules as the product's.
                            CsgnGrphSet.Seek("=", Part, CsgnList, Yr, Mth)


                            If CsgnGrphSet.NoMatch = False Then
                                If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            Else

                                If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                CsgnGrphSet.Fields("Part").Value = Part
                                CsgnGrphSet.Fields("Area").Value = CsgnList
                                CsgnGrphSet.Fields("Year").Value = Yr
                                CsgnGrphSet.Fields("Month").Value = Mth
                            End If


                            If InvType = "T" Then
                                If Businfoset.Fields("TIUsage").Value = False Then
                                    Qrec(CsgnGrphSet, "PurchQty", "", CostVal * -1)
                                    Qrec(CsgnGrphSet, "PurchVal", "", Value * -1)
                                Else
                                    Qrec(CsgnGrphSet, "UsageQty", "", CostVal * 1)
                                End If
                            Else
                                Qrec(CsgnGrphSet, "SalesQty", "", CostVal * I1)
                                Qrec(CsgnGrphSet, "SalesVal", "", Nett * I1)
                                Qrec(CsgnGrphSet, "ProfitVal", "", Profit * I1)
                            End If

                            If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If

                        'Take the work out of the transaction line by manipulating
                        'the BkOrdQty in the TRN set
                        If (InvType = "I" Or InvType = "T") And Val(getO(stkO, I, "UID")) > 0 Then
                            ' Only invoice and "T" lines that carry a positive UID are matched to
                            ' their originating Stktrans line. Credits never settle an order line
                            ' here.
                            StkTransSet.Seek("=", Val(getO(stkO, I, "UID")))
                            If StkTransSet.NoMatch = False Then
                                ' The order line's own price is used to remove its value, so the
                                ' amount taken off matches what was added when the order was
                                ' raised, even if the sale price has changed.
                                BOPrice = Val(StkTransSet.Fields("Price").Value & "")
                                ' The product was saved above, so it must be put back into edit
                                ' mode before order figures change.
                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                If CsgnYN Then
                                    CsgnSet.Seek("=", Part, CsgnList)
                                    If CsgnSet.NoMatch = False Then
                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        CsgnSet.Fields("Part").Value = Part
                                        CsgnSet.Fields("Area").Value = CsgnList
                                    End If
                                End If

                                ' With the backorder system on, a "CO" line removes its ordered
                                ' quantity and value from customer orders (and its Supp from
                                ' CommitQty when COSupply is on). A "BO" line removes its
                                ' backorder quantity and value instead.
                                If Infoset.Fields("BOSystem").Value = True Then
                                    If StkTransSet.Fields("Trntype").Value & "" = "CO" Then
                                        Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(StkTransSet.Fields("Ord").Value & "")

                                        Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (Val(StkTransSet.Fields("Ord").Value & "") * BOPrice)
                                        If Infoset.Fields("COSupply").Value = True Then
                                            Prodset.Fields("CommitQty").Value = Val(Prodset.Fields("CommitQty").Value & "") - Val(StkTransSet.Fields("Supp").Value & "")
                                        End If

                                        If CsgnYN Then
                                            CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(StkTransSet.Fields("Ord").Value & "")
                                            CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - (Val(StkTransSet.Fields("Ord").Value & "") * BOPrice)
                                        End If
                                    End If


                                    If StkTransSet.Fields("Trntype").Value & "" = "BO" Then

                                        'Then adjust backorder automatically (That delivery complete)
                                        Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") - Val(StkTransSet.Fields("BkOrd").Value & "")

                                        Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") - (Val(StkTransSet.Fields("BkOrd").Value & "") * BOPrice)

                                        If CsgnYN Then
                                            CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") - Val(StkTransSet.Fields("BkOrd").Value & "")
                                            CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") - (Val(StkTransSet.Fields("BkOrd").Value & "") * BOPrice)

                                        End If
                                    End If


                                Else
                                    ' With the backorder system off, any shortfall stays on the
                                    ' customer order. The ordered quantity is removed and BOQty
                                    ' added back. For example, CustOrdQty 25 with Ord 10 and BOQty
                                    ' 4 becomes 19.
                                    Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(StkTransSet.Fields("Ord").Value & "") + BOQty

                                    Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (Val(StkTransSet.Fields("Ord").Value & "") * BOPrice) + (BOQty * SalePrice)

                                    If CsgnYN Then

                                        CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(StkTransSet.Fields("Ord").Value & "") + BOQty

                                        CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - (Val(StkTransSet.Fields("Ord").Value & "") * BOPrice) + (BOQty * SalePrice)
                                    End If

                                    If Infoset.Fields("COSupply").Value = True Then
                                        Prodset.Fields("CommitQty").Value = Val(Prodset.Fields("CommitQty").Value & "") - Val(StkTransSet.Fields("Ord").Value & "") + BOQty
                                    Else
                                        ' Without COSupply, the committed quantity is cleared
                                        ' outright rather than adjusted.
                                        Prodset.Fields("CommitQty").Value = 0 'Reset Qty as set to zero
                                    End If
                                End If


                                ' Order totals are never allowed below zero, for either the
                                ' product or the area.
                                If Val(Prodset.Fields("CustOrdQty").Value & "") < 0 Then Prodset.Fields("CustOrdQty").Value = 0
                                If Val(Prodset.Fields("CustOrdVal").Value & "") < 0 Then Prodset.Fields("CustOrdVal").Value = 0
                                If CsgnYN Then

                                    If Val(CsgnSet.Fields("CustOrdQty").Value & "") < 0 Then CsgnSet.Fields("CustOrdQty").Value = 0
                                    If Val(CsgnSet.Fields("CustOrdVal").Value & "") < 0 Then CsgnSet.Fields("CustOrdVal").Value = 0

                                    ' The area's value uses the product's average cost, not the
                                    ' area's own.
                                    CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - CsgnSet.Fields("CustOrdQty").Value
                                    CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                End If

                                If CsgnYN Then
                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If

                                If Val(Prodset.Fields("CommitQty").Value & "") < 0 Then Prodset.Fields("CommitQty").Value = 0

                                ' LocalQty is recomputed against the updated customer-order
                                ' quantity, using the PrevQty established above.
                                Prodset.Fields("LocalQty").Value = PrevQty - Prodset.Fields("CustOrdQty").Value
                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                                Prodset.Fields("LastModified").Value = VELVATIXDateDT.ToString("dd/MMM/yyyy")
                                Prodset.Fields("BatchNo").Value = recBatchNo

                                ' With the backorder system on, a settled order line is either
                                ' kept with all quantities zeroed and the invoice number in
                                ' RefNote (IECOZero), or deleted.
                                If Infoset.Fields("BOSystem").Value = True Then
                                    If Businfoset.Fields("IECOZero").Value = True Then
                                        If EditRec(StkTransSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        StkTransSet.Fields("Ord").Value = 0
                                        StkTransSet.Fields("Nett").Value = 0
                                        StkTransSet.Fields("CutQty").Value = 0
                                        StkTransSet.Fields("CommitQty").Value = 0
                                        StkTransSet.Fields("Supp").Value = 0
                                        StkTransSet.Fields("BkOrd").Value = 0
                                        StkTransSet.Fields("SelectYN").Value = False
                                        StkTransSet.Fields("RefNote").Value = Trim(Str(InvoiceNo))
                                        If UpdateRec(StkTransSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If DeleteRec(StkTransSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If
                                Else
                                    ' With it off, the line is kept when a shortfall remains or
                                    ' IECOZero is set, and is rewritten as an order for BOQty at
                                    ' SalePrice. For example, BOQty 4 at 12.5 leaves Ord 4 and
                                    ' Nett 50. Otherwise the line is deleted.
                                    If BOQty > 0 Or Businfoset.Fields("IECOZero").Value = True Then
                                        If EditRec(StkTransSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        StkTransSet.Fields("Ord").Value = BOQty
                                        StkTransSet.Fields("Nett").Value = BOQty * SalePrice
                                        StkTransSet.Fields("CutQty").Value = 0
                                        StkTransSet.Fields("CommitQty").Value = 0
                                        StkTransSet.Fields("Supp").Value = BOQty
                                        StkTransSet.Fields("BkOrd").Value = 0
                                        StkTransSet.Fields("SelectYN").Value = False
                                        StkTransSet.Fields("RefNote").Value = Trim(Str(InvoiceNo))
                                        If UpdateRec(StkTransSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If DeleteRec(StkTransSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If
                                End If

                                ' Saves the product changes made while settling the order line.
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If

                        End If

                        If Infoset.Fields("BOSystem").Value = True Then
                            ' A new backorder is raised only when the backorder system is on,
                            ' BOQty is positive and the document is an invoice or "T".
                            ' TrnUpdateDAO writes a "BO" line into BOSet, then the product and
                            ' area backorder totals rise by BOQty valued at SalePrice.
                            If BOQty > 0 And (InvType = "I" Or InvType = "T") Then
                                If TrnUpdateDAO(BOSet, I, "BO", PartBO) = False Then
                                    Throw New Exception("Error TrnUpdate " & errorMessage)
                                End If
                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Qrec(Prodset, "BkOrdQty", "", BOQty * 1)
                                Qrec(Prodset, "BkOrdVal", "", BOQty * SalePrice)
                                UpdateRec(Prodset)
                                If CsgnYN Then
                                    ' The area row is found or created again, because CsgnSet may
                                    ' have moved to another record since it was last edited.
                                    CsgnSet.Seek("=", Part, CsgnList)
                                    If CsgnSet.NoMatch = False Then
                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        CsgnSet.Fields("Part").Value = Part
                                        CsgnSet.Fields("Area").Value = CsgnList
                                    End If
                                    CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") + BOQty
                                    CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") + (BOQty * SalePrice)
                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                            End If
                        End If

                        ' When the header names a packing slip, the matching COInvSet row
                        ' (customer, slip, part) is marked "IE" with the invoice number, supply
                        ' date, quantity and price. Without a match, nothing is changed.
                        If Trim(getO(velvatixO, 1, "PackSlip")) > "" Then
                            COInvSet.Seek("=", Trim(getO(velvatixO, 1, "CustCode")), Trim(getO(velvatixO, 1, "PackSlip")), Trim(Prodset.Fields("Part").Value & ""))

                            If COInvSet.NoMatch = False Then
                                If EditRec(COInvSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                If Trim(getO(velvatixO, 1, "OrderNumber")) > "" Then COInvSet.Fields("OrderNumber").Value = Trim(getO(velvatixO, 1, "OrderNumber"))
                                COInvSet.Fields("InvoiceNumber").Value = InvoiceNo
                                COInvSet.Fields("DateSupplied").Value = Trim(getO(velvatixO, 1, "DueDate"))
                                COInvSet.Fields("QtySupplied").Value = CostVal
                                COInvSet.Fields("PriceSupplied").Value = SalePrice
                                COInvSet.Fields("Status").Value = "IE"
                                If UpdateRec(COInvSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If
                        End If

                    End If

                End If
                ' Every line adds to InvProfit. For lines without a matching part, Profit keeps
                ' the value read from the line's own "Profit" field.
                InvProfit = InvProfit + Profit

                'Create transactions for each item or the layby
                If InvType = "T" Then
                    ' Every line, including labour and unknown parts, gets a stock transaction:
                    ' "TI" for "T" documents and "IE" otherwise.
                    If TrnUpdateDAO(StkSet, I, "TI", PartBO) = False Then
                        Throw New Exception("Error-TrnUpdate " & errorMessage)
                    End If
                Else
                    If TrnUpdateDAO(StkSet, I, "IE", PartBO) = False Then
                        Throw New Exception("Error-TrnUpdate " & errorMessage)
                    End If
                End If

                If InvType = "C" Then
                    ' On credits, the original Stktrans record with the line's ID and part has the
                    ' credited quantity added to RfcQty. Only the first record returned is
                    ' changed.
                    If Trim(getO(stkO, I, "ID")) > "" And (Part > Space(20)) Then
                        Dim rcSet As DAO.Recordset
                        Dim qd As DAO.QueryDef
                        Dim Sel As String
                        ' The ID and part are passed as query parameters rather than built into
                        ' the SQL text, so quotes in either value do not break the statement.
                        Sel = "PARAMETERS pId Text, pPart Text; Select * from Stktrans where Id = pId and Part = pPart"
                        qd = Pbsdb.CreateQueryDef("", Sel)
                        qd.Parameters("pId").Value = Trim(getO(stkO, I, "ID"))
                        qd.Parameters("pPart").Value = Part
                        rcSet = qd.OpenRecordset()
                        Try
                            If rcSet.RecordCount > 0 Then
                                If EditRec(rcSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                rcSet.Fields("RfcQty").Value = Val(rcSet.Fields("rfcQty").Value & "") + CostVal
                                If UpdateRec(rcSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If
                        Finally
                            ' The recordset and query are closed even when the edit or update
                            ' throws, before the exception reaches the outer handler.
                            rcSet.Close()
                            qd.Close()
                        End Try
                    End If
                End If

            Next 'Proceed to next item on the screen

            ' Reached only when every line was processed without an exception.
            StkUpdateDAO = True

        Catch exErr As Exception
            ' The exception text is kept in errorMessage for the caller. Records already written
            ' during this call are not undone here.
            errorMessage = exErr.Message
            StkUpdateDAO = False
        Finally
            ' StkTransSet stays Nothing if OpenTable failed, hence the check before closing.
            If StkTransSet IsNot Nothing Then StkTransSet.Close()
        End Try

    End Function

End Class

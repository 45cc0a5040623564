' Posts kit lines from the stkO stock entries by drawing down each kit's components and then
' adding the built quantity to the kit itself. Each component's usage, stock, location, PGrphSet
' and CsgnGrphSet history and "KM" movement record are written first. Each component's AveCost
' times Usage is summed into TotalCost, and that total is the per-unit cost used to re-average the
' kit's AveCost. The shared recordsets (KitInvset, Prodset, CsgnSet, PGrphSet, CsgnGrphSet,
' StkSet) are positioned with Seek. Each one is edited or added and then updated before it is
' sought again. Class-level values CsgnQty, Mth, Yr, rc and errorMessage are set along the way,
' and any failing EditRec, AddNewRec or UpdateRec raises an exception that the Catch turns into a
' False result.
Partial Public Class UpdatePOS
    ''' <summary>
    ''' Returns True once every stkO entry has been handled, or early when the CsgnYN/KitFromCsgn
    ''' test says kit posting does not apply. Returns False with errorMessage set when any step
    ''' throws.
    ''' </summary>
    Private Function UpdateKits() As Boolean
        ' this function will check for Kits that are associated with the stock items and reduce component stock figures
        Dim TotalCost, KitCost As Double
        Dim StockLevel As Single
        Dim ComponentCost As Double
        Dim Mstr, SqlText As String
        Dim Compnt As DAO.Recordset
        Dim KitQuery As DAO.QueryDef
        Dim Part As String
        Dim Usage, InStock As Single
        Dim StockQty As Single
        Dim Shortfall As Single
        Dim NewCost As Double
        Dim Storage As String
        ' Multiplier applied to every quantity movement: 1 normally and -1 when InvType is "C", so
        ' the same code both consumes and restores components.
        Dim Sign As Integer
        ' Area used for CsgnSet lookups on this line: CsgnIEFrom when InvType is "X", otherwise
        ' CsgnList.
        Dim Lcn As String
        Dim Qty As Single
        Dim StkIdx, CompIdx As Integer
        Try
            ' Needs to Process Kit Deliveries In Parts Group
            TotalCost = 0.0
            ' Starts at index 1 and stops at Length - 1, so entry 0 of stkO is never read.
            ' TotalCost is reset per entry so each kit's cost is built only from its own
            ' components.
            For StkIdx = 1 To stkO.Length - 1
                Storage = getO(stkO, StkIdx, "Part")
                TotalCost = 0.0
                ' get the stock item code

                If InvType = "X" Then
                    Lcn = CsgnIEFrom
                Else
                    Lcn = CsgnList
                End If

                Part = Trim(getO(stkO, StkIdx, "Part"))
                ' Val yields 0 for a blank or non-numeric Supp, and such a line is then skipped by
                ' the test below.
                Qty = Val(getO(stkO, StkIdx, "Supp"))
                ' The part code is compared as a string against twenty spaces, so an empty trimmed
                ' code fails and the line is ignored, as is any line with zero quantity.
                If Trim(Part) > Space(20) And Qty <> 0 Then
                    '  If Kit processing not required get out
                    If CsgnYN AndAlso (Infoset.Fields("KitFromCsgn").Value = False And UCase(Lcn) <> UCase(CsgnWH)) Then
                        UpdateKits = True
                        Exit Function
                    End If
                    ' Check its a Kit Number
                    KitInvset.Seek("=", Part)
                    ' Only codes present in KitInvset are treated as kits; any other part falls
                    ' through untouched.
                    If KitInvset.NoMatch = False Then
                        ' check the Kit Product exists
                        Prodset.Seek("=", Part)
                        If Not Prodset.NoMatch Then
                            ' With KitCheckStockLvl on, only the part of Qty that current stock
                            ' cannot cover is built. For example, instkqty -3 and Qty 5 give
                            ' StockLevel 2 and a shortfall of 3, so Qty becomes 3; instkqty 2 and
                            ' Qty 5 give StockLevel 7, no shortfall, and Qty becomes 0, which
                            ' skips the build.
                            If Pbsinfoset.Fields("KitCheckStockLvl").Value = True Then
                                StockLevel = Val(Prodset.Fields("instkqty").Value & "") + Qty
                                If CsgnYN Then
                                    ' When CsgnYN is set, the CsgnSet row for the kit at Lcn
                                    ' replaces the Prodset figure. A missing row gives StockLevel
                                    ' 0, so the whole Qty is treated as shortfall.
                                    CsgnSet.Seek("=", Part, Lcn)
                                    If Not CsgnSet.NoMatch Then
                                        StockLevel = Val(CsgnSet.Fields("instkqty").Value & "") + Qty
                                    Else
                                        StockLevel = 0
                                    End If
                                End If

                                ' A negative level is clamped so it cannot inflate the shortfall
                                ' beyond Qty.
                                If StockLevel < 0 Then StockLevel = 0 ' check stock exists
                                Shortfall = 0.0
                                If Qty > StockLevel Then Shortfall = Qty - StockLevel
                                Qty = Shortfall
                            End If
                            ' Components are only consumed for kits not flagged KitManual and when
                            ' there is still a quantity to build after the stock check.
                            If Prodset.Fields("KitManual").Value = False And Qty <> 0 Then
                                ' The kit code is passed as a query parameter rather than
                                ' concatenated into the SQL text.
                                SqlText = "PARAMETERS pKitCode Text; SELECT * FROM Kit Where KitCode = pKitCode"
                                KitQuery = Pbsdb.CreateQueryDef("", SqlText)
                                KitQuery.Parameters("pKitCode").Value = Part
                                Compnt = KitQuery.OpenRecordset()
                                If Compnt.RecordCount > 0 Then
                                    ' Moving to the last record and back makes the DAO RecordCount
                                    ' reflect every row, so the For loop visits each component
                                    ' exactly once.
                                    Compnt.MoveLast()
                                    Compnt.MoveFirst()
                                    For CompIdx = 1 To Compnt.RecordCount
                                        Sign = 1
                                        If InvType = "C" Then Sign = -1
                                        ' updating the ProdSet Qtys
                                        Mstr = Trim(Compnt.Fields("KitPart").Value & "")
                                        ' Usage is the quantity of this component per kit; every
                                        ' movement below is Usage × Qty × Sign, e.g. Usage 2, Qty
                                        ' 3, Sign 1 consumes 6.
                                        Usage = Val(Compnt.Fields("KitQty").Value & "")
                                        Prodset.Seek("=", Mstr)
                                        ' A component that is missing from Prodset, or has a blank
                                        ' code, gets no stock, history or movement record; the
                                        ' loop just moves on.
                                        If Not Prodset.NoMatch And Mstr > Space(20) Then
                                            'Kit Component found

                                            If EditRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            StockQty = Val(Prodset.Fields("InStkQty").Value & "")

                                            InStock = 0.0
                                            ' Cost of one kit's worth of this component, taken
                                            ' before any edits. For ZeroStock components this
                                            ' value is what the movement record carries.
                                            ComponentCost = Val(Prodset.Fields("AveCost").Value & "") * Usage
                                            ' ZeroStock components skip all stock and usage
                                            ' updates and add nothing to TotalCost, but still get
                                            ' parts-group history and a movement record below.
                                            If Prodset.Fields("ZeroStock").Value = False Then
                                                Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + (Usage * Qty * Sign)
                                                Prodset.Fields("UseQtyYtd").Value = Val(Prodset.Fields("UseQtyYtd").Value & "") + (Usage * Qty * Sign)
                                                If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                    Prodset.Fields("SalQtyMtd").Value = Val(Prodset.Fields("SalQtyMtd").Value & "") + (Usage * Qty * Sign)
                                                    Prodset.Fields("SalQtyYtd").Value = Val(Prodset.Fields("SalQtyYtd").Value & "") + (Usage * Qty * Sign)
                                                End If
                                                ' This LocalQty uses InstkQty before the
                                                ' consumption; it is overwritten at the end of this
                                                ' branch from the post-movement figure.
                                                Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InstkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                InStock = Val(Prodset.Fields("InstkQty").Value & "")


                                                ' With CsgnYN set, the component is drawn from its
                                                ' CsgnSet row for Lcn, and the row is created when
                                                ' none exists yet.
                                                If CsgnYN And Lcn <> "" Then
                                                    CsgnSet.Seek("=", Mstr, Lcn)
                                                    If CsgnSet.NoMatch = False Then
                                                        If EditRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                    Else
                                                        If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                        CsgnSet.Fields("Part").Value = Mstr
                                                        CsgnSet.Fields("Area").Value = Lcn
                                                    End If
                                                    CsgnSet.Fields("UseQtyMtd").Value = Val(CsgnSet.Fields("UseQtyMtd").Value & "") + (Usage * Qty * Sign)
                                                    CsgnSet.Fields("UseQtyYtd").Value = Val(CsgnSet.Fields("UseQtyYtd").Value & "") + (Usage * Qty * Sign)
                                                    If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                        CsgnSet.Fields("SalQtyMtd").Value = Val(CsgnSet.Fields("SalQtyMtd").Value & "") + (Usage * Qty * Sign)
                                                        CsgnSet.Fields("SalQtyYtd").Value = Val(CsgnSet.Fields("SalQtyYtd").Value & "") + (Usage * Qty * Sign)
                                                    End If

                                                    ' The row's stock falls by the consumed amount, and
                                                    ' CsgnQty keeps the result for the WHQty column of
                                                    ' the movement record written later.
                                                    CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - (Usage * Qty * Sign)
                                                    CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                                    CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                                    CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                                    CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                                    ' With SyncLocationQty on, blank locations are
                                                    ' defaulted to "TBA" before updateLcn is told of the
                                                    ' negative movement. The Prodset location is used
                                                    ' when CsgnIEFrom equals CsgnWH, the CsgnSet
                                                    ' location otherwise.
                                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                        If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                        If CsgnIEFrom = CsgnWH Then
                                                            rc = updateLcn(Mstr, CsgnIEFrom, Trim(Prodset.Fields("Location").Value & ""), -Usage * Qty * Sign)
                                                        Else
                                                            rc = updateLcn(Mstr, CsgnIEFrom, Trim(CsgnSet.Fields("Location").Value & ""), -Usage * Qty * Sign)
                                                        End If

                                                    End If
                                                    ' The CsgnSet edit must be saved before the Seek
                                                    ' below, because moving to another record in DAO
                                                    ' discards an unsaved edit.
                                                    If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                    ' InStock is taken from the component's CsgnWH row
                                                    ' (0 if none) and feeds LocalQty below, while the
                                                    ' product's InStkQty is replaced by whatever addCsgn
                                                    ' returns for this component code.
                                                    CsgnSet.Seek("=", Mstr, CsgnWH)
                                                    If Not CsgnSet.NoMatch Then
                                                        InStock = Val(CsgnSet.Fields("InStkqty").Value & "")
                                                    Else
                                                        InStock = 0.0
                                                    End If
                                                    Storage = Mstr
                                                    Prodset.Fields("InStkQty").Value = addCsgn(Storage)
                                                Else
                                                    ' Without CsgnYN, the movement goes straight onto
                                                    ' the Prodset stock figure and, when SyncLocationQty
                                                    ' is on, onto the product's own location.
                                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                        rc = updateLcn(Mstr, "", Trim(Prodset.Fields("Location").Value & ""), -Usage * Qty * Sign)
                                                    End If

                                                    Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("InStkqty").Value & "") - (Usage * Qty * Sign)
                                                    InStock = Val(Prodset.Fields("InstkQty").Value & "")
                                                End If
                                                ' LocalQty is recalculated from the stock figure
                                                ' chosen above, CsgnWH stock or product stock, then
                                                ' valued at AveCost.
                                                Prodset.Fields("LocalQty").Value = InStock - Val(Prodset.Fields("CustOrdQty").Value & "")
                                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                                ' Only components with stock tracking add to
                                                ' TotalCost, so TotalCost ends as the per-kit-unit
                                                ' cost of the tracked components. For example, 2 at
                                                ' AveCost 1.5 plus 1 at AveCost 3 gives 6.
                                                ComponentCost = Val(Prodset.Fields("AveCost").Value & "") * Usage
                                                TotalCost = TotalCost + ComponentCost
                                                ' StockQty after the update is what the movement
                                                ' record reports as InStkQty.
                                                StockQty = Val(Prodset.Fields("InStkQty").Value & "")
                                                UpdateRec(Prodset)
                                            End If
                                            ' Month is taken from characters 4–5 and year from
                                            ' characters 7–10 of the first velvatixO ShipDate,
                                            ' which fits a two-digit day, two-digit month and
                                            ' four-digit year with single-character separators.
                                            ' Mth and Yr are class-level and key the history rows
                                            ' below.
                                            Mth = Val(Mid(Trim(getO(velvatixO, 1, "ShipDate")), 4, 2))
                                            Yr = Val(Mid(Trim(getO(velvatixO, 1, "ShipDate")), 7, 4))
                                            'update the PartsGroup table
                                            Storage = Mstr
                                            ' One PGrphSet row per part, year and month
                                            ' accumulates UsageQty, and a row is created the first
                                            ' time a period is seen.
                                            PGrphSet.Seek("=", Storage, Yr, Mth)
                                            If Not PGrphSet.NoMatch Then
                                                If EditRec(PGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            Else
                                                If AddNewRec(PGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                PGrphSet.Fields("Part").Value = Storage
                                                PGrphSet.Fields("Year").Value = Yr
                                                PGrphSet.Fields("Month").Value = Mth

                                            End If
                                            PGrphSet.Fields("UsageQty").Value = Val(PGrphSet.Fields("UsageQty").Value & "") + (Usage * Qty * Sign)
                                            If UpdateRec(PGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            If CsgnYN = True Then
                                                ' The CsgnGrphSet history is keyed on CsgnList, not
                                                ' on Lcn, so for InvType "X" the usage is booked
                                                ' against CsgnList even though stock came from
                                                ' CsgnIEFrom.
                                                CsgnGrphSet.Seek("=", Storage, CsgnList, Yr, Mth)
                                                If Not CsgnGrphSet.NoMatch Then
                                                    If EditRec(CsgnGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                Else
                                                    If AddNewRec(CsgnGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                    CsgnGrphSet.Fields("Part").Value = Storage
                                                    CsgnGrphSet.Fields("Area").Value = CsgnList
                                                    CsgnGrphSet.Fields("Year").Value = Yr
                                                    CsgnGrphSet.Fields("Month").Value = Mth
                                                End If
                                                CsgnGrphSet.Fields("UsageQty").Value = Val(CsgnGrphSet.Fields("UsageQty").Value & "") + (Usage * Qty * Sign)
                                                If UpdateRec(CsgnGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                            ' Create Stock Movement Record
                                            If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                                If AddNewRec(StkSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                Qtrn(StkSet, "ID", "KM" & Trim(InvoiceNo))
                                                Qtrn(StkSet, "Reference", Trim(getO(velvatixO, 1, "CustCode")))
                                                Qtrn(StkSet, "OrderNo", Trim(getO(velvatixO, 1, "OrderNumber")))
                                                Qtrn(StkSet, "InvNo", InvoiceNo)
                                                Qtrn(StkSet, "DueDate", Trim(getO(velvatixO, 1, "ShipDate")))
                                                Qtrn(StkSet, "TrnType", "KM")
                                                Qtrn(StkSet, "Part", Mstr)
                                                Qtrn(StkSet, "Supp", -Usage * Qty * Sign)
                                                Qtrn(StkSet, "Cost", ComponentCost)
                                                Qtrn(StkSet, "InStkQty", StockQty)
                                                ' CsgnQty holds the last CsgnSet stock set in this
                                                ' run, so without CsgnYN it carries over whatever an
                                                ' earlier step left there.
                                                Qtrn(StkSet, "WHQty", CsgnQty)
                                                Qtrn(StkSet, "BatchNo", recBatchNo)
                                                ' FromArea defaults to CsgnList. For InvType "X" it
                                                ' is overwritten with CsgnIEFrom and ToArea is set
                                                ' to CsgnList.
                                                If Infoset.Fields("CsgnYN").Value = True Then
                                                    Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                                    If InvType = "X" Then
                                                        Qtrn(StkSet, "FromArea", Trim(CsgnIEFrom))
                                                        Qtrn(StkSet, "ToArea", Trim(CsgnList))
                                                    End If
                                                End If


                                                If UpdateRec(StkSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                        End If
                                        Compnt.MoveNext()
                                    Next
                                End If
                                ' Closed whether or not any components were found. Setting both to
                                ' Nothing stops the Catch from closing them again when a later
                                ' entry fails.
                                Compnt.Close()
                                Compnt = Nothing
                                KitQuery.Close()
                                KitQuery = Nothing

                                ' Now we Must check and change the Costs
                                ' DO the update of the Kit Stock Item

                                Sign = 1
                                If InvType = "C" Then Sign = -1
                                ' Prodset was moved onto component records, so the kit itself must
                                ' be sought again before its stock and cost are updated.
                                Prodset.Seek("=", Part)
                                If Not Prodset.NoMatch Then
                                    'Update Kit Product Stock

                                    InStock = 0.0
                                    ' These are read before any edit, so a ZeroStock kit's
                                    ' movement record reports its unchanged cost and stock.
                                    StockQty = Val(Prodset.Fields("InStkQty").Value & "")
                                    KitCost = Val(Prodset.Fields("AveCost").Value & "")

                                    ' ZeroStock kits keep their stock and cost untouched; only the
                                    ' movement record below is written for them.
                                    If Prodset.Fields("ZeroStock").Value = False Then


                                        If EditRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                        Dim OldStock, NewStock As Single
                                        Dim OldCost As Double
                                        OldCost = Val(Prodset.Fields("AveCost").Value & "")
                                        ' InStkQty has not been changed for this build yet, so the
                                        ' current figure is taken as the old stock and the build
                                        ' is added to give the new stock. Example: InStkQty 6, AveCost 5,
                                        ' Qty 4 and TotalCost 6 give OldStock 6, NewStock 10 and
                                        ' AveCost (6*5 + 4*6)/10 = 5.4.
                                        OldStock = Val(Prodset.Fields("InStkQty").Value & "")
                                        NewStock = (OldStock) + (Qty * Sign)
                                        NewCost = TotalCost
                                        Prodset.Fields("LastCost").Value = TotalCost
                                        ' When there is no prior cost, the old stock is 1 or less,
                                        ' or the new stock falls below 1, blending is skipped and
                                        ' AveCost becomes TotalCost outright. For example,
                                        ' OldStock 1 with TotalCost 6 gives AveCost 6. LastCost is
                                        ' always TotalCost.
                                        If OldCost = 0 Or OldStock <= 1 Or NewStock < 1 Then
                                            Prodset.Fields("AveCost").Value = TotalCost
                                        Else
                                            Prodset.Fields("AveCost").Value = ((OldStock * OldCost) + (Qty * Sign * TotalCost)) / NewStock
                                        End If
                                        Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        InStock = Val(Prodset.Fields("InStkQty").Value & "")
                                        ' With CsgnYN set, the built kits are added to the kit's
                                        ' CsgnSet row at Lcn, and the row is created when missing.
                                        ' CsgnQty is refreshed for the movement record.
                                        If CsgnYN And Lcn <> "" Then
                                            CsgnSet.Seek("=", Part, Lcn)
                                            If CsgnSet.NoMatch = False Then
                                                If EditRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            Else
                                                If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                CsgnSet.Fields("Part").Value = Part
                                                CsgnSet.Fields("Area").Value = Lcn
                                            End If
                                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + (Qty * Sign)
                                            CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                            CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                            CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                            ' Location sync mirrors the component case, except
                                            ' that the quantity passed to updateLcn is positive
                                            ' because kits are being added.
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"

                                                If CsgnIEFrom = CsgnWH Then
                                                    rc = updateLcn(Part, CsgnIEFrom, Trim(Prodset.Fields("Location").Value & ""), (Qty * Sign))
                                                Else
                                                    rc = updateLcn(Part, CsgnIEFrom, Trim(CsgnSet.Fields("Location").Value & ""), (Qty * Sign))
                                                End If
                                            End If
                                            ' Saved before the Seek to the CsgnWH row, which would
                                            ' otherwise discard the pending edit.
                                            If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            CsgnSet.Seek("=", Part, CsgnWH)
                                            If Not CsgnSet.NoMatch Then
                                                InStock = Val(CsgnSet.Fields("InStkqty").Value & "")
                                            Else
                                                InStock = 0
                                            End If

                                            Storage = Part
                                            ' As with components, the kit's InStkQty becomes the
                                            ' addCsgn result, and LocalQty below uses the CsgnWH
                                            ' row's stock.
                                            Prodset.Fields("InStkQty").Value = addCsgn(Storage)
                                        Else
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"

                                                rc = updateLcn(Part, "", Trim(Prodset.Fields("Location").Value & ""), (Qty * Sign))
                                            End If
                                            ' Without CsgnYN, the built quantity is added directly
                                            ' to the kit's own stock figure.
                                            Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("Instkqty").Value & "") + (Qty * Sign)
                                            InStock = Val(Prodset.Fields("InstkQty").Value & "")
                                        End If
                                        Prodset.Fields("LocalQty").Value = InStock - Val(Prodset.Fields("CustOrdQty").Value & "")
                                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                        ' Cost and stock are re-read after the update so the kit
                                        ' movement record carries the new average cost and stock.
                                        KitCost = Val(Prodset.Fields("AveCost").Value & "")
                                        StockQty = Val(Prodset.Fields("InStkQty").Value & "")
                                        If UpdateRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                    End If

                                    'Lets now Create A StkMovements Record
                                    If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                        If AddNewRec(StkSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                        ' Str puts a leading space before a positive number, which
                                        ' Trim$ removes so the ID matches the component records'
                                        ' "KM" prefix form.
                                        Qtrn(StkSet, "ID", "KM" & Trim$(Str(InvoiceNo)))
                                        Qtrn(StkSet, "Reference", Trim(getO(velvatixO, 1, "CustCode")))
                                        Qtrn(StkSet, "OrderNo", Trim(getO(velvatixO, 1, "OrderNo")))
                                        Qtrn(StkSet, "InvNo", InvoiceNo)
                                        Qtrn(StkSet, "DueDate", Trim(getO(velvatixO, 1, "ShipDate")))
                                        Qtrn(StkSet, "TrnType", "KM")
                                        Qtrn(StkSet, "Part", Part)
                                        Qtrn(StkSet, "Supp", Qty * Sign)
                                        Qtrn(StkSet, "Cost", KitCost)
                                        Qtrn(StkSet, "InStkQty", StockQty)
                                        Qtrn(StkSet, "WHQty", CsgnQty)
                                        Qtrn(StkSet, "BatchNo", recBatchNo)
                                        If Infoset.Fields("CsgnYN").Value = True Then
                                            Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                            If InvType = "X" Then
                                                Qtrn(StkSet, "FromArea", Trim(CsgnIEFrom))
                                                Qtrn(StkSet, "ToArea", Trim(CsgnList))
                                            End If
                                        End If
                                        If UpdateRec(StkSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Reached only after every stkO entry has been processed without an exception.
            UpdateKits = True
        Catch ex As System.Exception
            ' Only objects still open are closed, because the normal path sets both to Nothing
            ' after closing them.
            If Compnt IsNot Nothing Then Compnt.Close()
            If KitQuery IsNot Nothing Then KitQuery.Close()
            ' The exception message is kept in errorMessage so the caller can report why kit
            ' posting returned False.
            errorMessage = ex.Message
            UpdateKits = False
            Exit Function
        End Try
    End Function
End Class

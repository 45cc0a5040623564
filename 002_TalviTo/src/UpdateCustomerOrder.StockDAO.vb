' Posts each line of an in-memory order or quote (stkO, read through VELVATIX.getO) into the DAO
' tables. For every line it adjusts the committed quantities and values on the product record
' (Prodset) and, when CsgnYN is set, on the per-area record (CsgnSet). For orders it also keeps
' one CO line in COInvSet per customer, pack slip and part, then adds, edits or deletes the order
' line record itself in StkOrderSet. Each Seek depends on the recordset's current index matching
' the key passed: UID, part, part plus area, or customer, pack slip and part. Custset must already
' be positioned on a record, because its GSTExempt is read.
Imports DAO

Partial Public Class UpdateCustomerOrder

#Region " Stock Update DAO "

    ''' <summary>
    ''' Returns True once every line has been posted. Any failed lookup or write raises an
    ''' exception, which the Catch turns into a False result. This method has no rollback of its
    ''' own, so records already written for earlier lines or steps stay written when a later one
    ''' fails.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Dim cGSList As String
        Dim fBOrd As Single
        Dim stk As Integer
        Dim cLne As Integer
        Dim fInStkQty As Single = 0
        Dim fNett As Double
        Dim cOrderPart As String
        Dim fOrd As Single
        Dim cPart As String
        Dim lProdFound As Boolean
        Dim cPrice As Double
        Dim cRefPrice As Double
        Dim fSupp As Single
        Try
            ' cGSList names the area record in CsgnSet that receives the committed quantities. It
            ' is the transfer's source area when CsgnFrom is set, otherwise CsgnList. Inside the
            ' order branch below CsgnFrom is always blank, so there it is always CsgnList.
            If CsgnFrom = "" Then
                cGSList = CsgnList
            Else
                cGSList = CsgnFrom
            End If
            ' Entry 0 of stkO is never read. Line data starts at index 1 and runs to the last
            ' element.
            For stk = 1 To stkO.Length - 1
                cPart = Trim(VELVATIX.getO(stkO, stk, "Part"))
                fOrd = Val(VELVATIX.getO(stkO, stk, "Ord"))
                fSupp = Val(VELVATIX.getO(stkO, stk, "Supp"))
                fBOrd = Val(VELVATIX.getO(stkO, stk, "BOrd"))
                ' RefPrice and Price are both read from the same "Price" column, so the stored
                ' RefPrice always equals the line price.
                cRefPrice = Val(VELVATIX.getO(stkO, stk, "Price"))
                cPrice = Val(VELVATIX.getO(stkO, stk, "Price"))
                fNett = Val(VELVATIX.getO(stkO, stk, "Nett"))
                cLne = Val(VELVATIX.getO(stkO, stk, "Lne"))
                ' fInStkQty and lProdFound are reset for each line. Lines that take no stock
                ' branch below (quotes, transfers and unchanged recalled lines) therefore store 0
                ' in InStkQty and get no product-derived fields.
                fInStkQty = 0
                lProdFound = False
                ' cPart is already trimmed, so a blank part becomes an empty string, which sorts
                ' below twenty spaces. Such lines are skipped entirely: no stock totals, no
                ' COInvSet row and no order record.
                If cPart > Space(20) Then
                    ' Items counts only the non-blank lines. This method adds to it but never
                    ' resets it.
                    Items += 1

                    ' Stock commitments are changed only for customer orders that are not
                    ' consignment transfers. Quotes and transfers fall through to the plain
                    ' product lookup further down.
                    If QOType = "O" And CsgnFrom = "" Then
                        'Try the delete based on UID
                        If Recall > "" And RetrievedFromQuote = 0 And Val(VELVATIX.getO(stkO, stk, "UID")) > 0 Then
                            ' This is a recalled line that already exists as a saved order record
                            ' (UID > 0) and was not carried over from a quote. The saved record is
                            ' found by UID so its old quantities can be compared with the new
                            ' line.
                            StkOrderSet.Seek("=", Val(VELVATIX.getO(stkO, stk, "UID")))
                            If StkOrderSet.NoMatch Then
                                ' A UID that no longer exists aborts the whole update rather than
                                ' silently adding a fresh line.
                                Throw New Exception("Order not found with UID " & Val(VELVATIX.getO(stkO, stk, "UID")))
                            ElseIf cPart <> Trim(CStr(StkOrderSet.Fields("Part").Value & "")) Or fOrd <> Val(StkOrderSet.Fields("Ord").Value & "") Or cPrice <> Val(StkOrderSet.Fields("Price").Value & "") Or Trim(CStr(StkOrderSet.Fields("Trntype").Value & "")) = "BO" Then
                                'update the relevant stock onhand qty to adjust out the order qty
                                cOrderPart = Trim(CStr(StkOrderSet.Fields("Part").Value & ""))
                                ' This is reached only when the part, Ord or Price differs from
                                ' the saved record, or the saved record is a back order. Its old
                                ' effect is reversed against the saved part (cOrderPart), which
                                ' may differ from the line's new part. When nothing changed, both
                                ' the reversal and the re-add are skipped, so the totals stay as
                                ' they were.
                                Prodset.Seek("=", cOrderPart)
                                If Not Prodset.NoMatch Then

                                    fInStkQty = Val(Prodset.Fields("InStkQty").Value & "") 'Note: if there is an issue with this check if the WH InStkQty is different to the product file one - these need to be the same in the product file.
                                    ' WAS not updating the correct InStkQty value if static qty on hand used (need to use the Warehouse file)
                                    If CsgnYN Then
                                        ' With consignment stock on, stock on hand comes from the
                                        ' part's record in area CsgnWH instead of the product
                                        ' record. A missing area record counts as 0 on hand.
                                        CsgnSet.Seek("=", cOrderPart, CsgnWH)
                                        If Not CsgnSet.NoMatch Then
                                            fInStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                        Else
                                            fInStkQty = 0
                                        End If
                                    End If
                                    'Don't need to delete item - just reduce the order amount to zero
                                    If VELVATIX.EditRec(Prodset) = False Then
                                        Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                    ' The reversal uses the saved record's own Ord and price, not
                                    ' the new line's. For example, a saved CO line of Ord 5 at
                                    ' 2.00 removes 5 from the quantity and 10.00 from the value.
                                    ' Suspended lines are taken out of the JC totals and others
                                    ' out of the customer-order totals.
                                    If StkOrderSet.Fields("Trntype").Value & "" = "CO" Then
                                        If StkOrderSet.Fields("Suspended").Value = True Then
                                            Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - (Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & ""))
                                        Else
                                            Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & ""))
                                        End If
                                        ' LocalQty is what is left uncommitted: stock on hand less
                                        ' customer and JC commitments. For example, 10 on hand, 3
                                        ' customer and 2 JC gives 5, and LocalVal is 5 times
                                        ' AveCost. It is recomputed here only for CO records.
                                        Prodset.Fields("LocalQty").Value = fInStkQty - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                    End If
                                    ' A back-order record holds its quantity in BkOrd, so it is
                                    ' BkOrd, rather than Ord, that is taken off the back-order
                                    ' totals.
                                    If StkOrderSet.Fields("Trntype").Value & "" = "BO" Then
                                        Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") - Val(StkOrderSet.Fields("BkOrd").Value & "")
                                        Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") - (Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("BkOrd").Value & ""))
                                    End If
                                    If VELVATIX.UpdateRec(Prodset) = False Then
                                        Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If


                                    If CsgnYN Then
                                        ' CsgnSet is re-sought from the CsgnWH record used for
                                        ' stock on hand to the cGSList area record. That is the
                                        ' one holding this order's commitments. If no area record
                                        ' exists, the area side of the reversal is skipped.
                                        CsgnSet.Seek("=", cOrderPart, cGSList)
                                        If Not CsgnSet.NoMatch Then
                                            If VELVATIX.EditRec(CsgnSet) = False Then
                                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                            End If
                                            ' Zero cost fields on the area record are filled from
                                            ' the product's costs before use. This way the area's
                                            ' LocalVal below is not forced to zero by a missing
                                            ' AveCost.
                                            If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then
                                                CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                            End If
                                            If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then
                                                CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                            End If
                                            If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then
                                                CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                            End If
                                            If StkOrderSet.Fields("Trntype").Value & "" = "CO" Then
                                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - (Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & ""))
                                            End If
                                            If StkOrderSet.Fields("Trntype").Value & "" = "BO" Then
                                                CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") - Val(StkOrderSet.Fields("BkOrd").Value & "")
                                                CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") - (Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("BkOrd").Value & ""))
                                            End If
                                            ' For the area record, LocalQty subtracts only
                                            ' CustOrdQty, not JC quantities, and uses the area's
                                            ' own InStkQty.
                                            CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                            CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                            If VELVATIX.UpdateRec(CsgnSet) = False Then
                                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                            End If
                                        End If
                                    End If
                                End If

                                'now add the item again to the order file but in the CO line
                                Prodset.Seek("=", cPart)
                                ' The re-add works on the new line's part, which may differ from
                                ' the part just reversed, so the product record is looked up
                                ' again.
                                If Not Prodset.NoMatch Then
                                    lProdFound = True
                                    fInStkQty = Val(Prodset.Fields("InStkQty").Value & "") 'Note: if there is an issue with this check if the WH InStkQty is different to the product file one - these need to be the same in the product file.
                                    ' WAS not updating the correct InStkQty value if static qty on hand used (need to use the Warehouse file)
                                    If CsgnYN Then
                                        ' The same stock-on-hand rule as the reversal applies: the
                                        ' CsgnWH area record's quantity when consignment stock is
                                        ' on, otherwise the product's.
                                        CsgnSet.Seek("=", cPart, CsgnWH)
                                        If Not CsgnSet.NoMatch Then
                                            fInStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                        Else
                                            fInStkQty = 0
                                        End If
                                    End If
                                    If VELVATIX.EditRec(Prodset) = False Then
                                        Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                    ' Whether the new quantity counts as JC or customer-order
                                    ' depends on the Suspended flag of the saved record found by
                                    ' UID, not on anything in the line data.
                                    If StkOrderSet.Fields("Suspended").Value = True Then
                                        Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") + fOrd
                                        Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") + (cPrice * fOrd)
                                    Else
                                        Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") + fOrd
                                        Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") + (cPrice * fOrd)
                                    End If

                                    ' Example: 10 on hand, CustOrdQty 3 before, JCOrdQty 2, and a
                                    ' new Ord of 4. CustOrdQty becomes 7, so LocalQty is 10 - 7 -
                                    ' 2 = 1.
                                    Prodset.Fields("LocalQty").Value = fInStkQty - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                    Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                    If VELVATIX.UpdateRec(Prodset) = False Then
                                        Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                    If CsgnYN Then
                                        CsgnSet.Seek("=", cPart, cGSList)
                                        If Not CsgnSet.NoMatch Then
                                            If VELVATIX.EditRec(CsgnSet) = False Then
                                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                            End If
                                        Else
                                            ' When the part has no record in the target area, a
                                            ' new one is added, keyed by the product's part and
                                            ' cGSList. Its blank quantity fields read as 0 through
                                            ' Val, so CustOrdQty starts at fOrd.
                                            If VELVATIX.AddNewRec(CsgnSet) = False Then
                                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                            Else
                                                CsgnSet.Fields("Part").Value = Trim(CStr(Prodset.Fields("Part").Value & ""))
                                                CsgnSet.Fields("Area").Value = cGSList
                                            End If
                                        End If

                                        ' On the area record the quantity always goes to
                                        ' CustOrdQty, whatever the Suspended flag.
                                        CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") + fOrd
                                        CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") + (cPrice * fOrd)
                                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                        ' The area's LocalVal is priced at the product's AveCost,
                                        ' not the area record's.
                                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        If VELVATIX.UpdateRec(CsgnSet) = False Then
                                            Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                        End If
                                    End If
                                End If

                            End If
                        Else
                            ' This handles lines that are new to the order, lines with no UID, and
                            ' recalled lines that came from a quote. Their full quantity is added
                            ' as a fresh customer-order commitment with no reversal.
                            Prodset.Seek("=", cPart)
                            If Not Prodset.NoMatch Then
                                lProdFound = True
                                fInStkQty = Val(Prodset.Fields("InStkQty").Value & "") 'Note: if there is an issue with this check if the WH InStkQty is different to the product file one - these need to be the same in the product file.
                                ' WAS not updating the correct InStkQty value if static qty on hand used (need to use the Warehouse file)
                                If CsgnYN Then
                                    CsgnSet.Seek("=", cPart, CsgnWH)
                                    If Not CsgnSet.NoMatch Then
                                        fInStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                    Else
                                        fInStkQty = 0
                                    End If
                                End If
                                If VELVATIX.EditRec(Prodset) = False Then
                                    Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                End If


                                ' New lines always commit to CustOrdQty. JC quantities are touched
                                ' only on the recalled path above.
                                Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") + fOrd
                                Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") + (fOrd * cPrice)
                                Prodset.Fields("LocalQty").Value = fInStkQty - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                If VELVATIX.UpdateRec(Prodset) = False Then
                                    Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                End If
                                If CsgnYN Then
                                    ' The target area record is found or created exactly as on the
                                    ' recalled path, then the line's quantity and value are added
                                    ' to it.
                                    CsgnSet.Seek("=", cPart, cGSList)
                                    If Not CsgnSet.NoMatch Then
                                        If VELVATIX.EditRec(CsgnSet) = False Then
                                            Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                        End If
                                    Else
                                        If VELVATIX.AddNewRec(CsgnSet) = False Then
                                            Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                        Else
                                            CsgnSet.Fields("Part").Value = Trim(CStr(Prodset.Fields("Part").Value & ""))
                                            CsgnSet.Fields("Area").Value = cGSList
                                        End If
                                    End If
                                    CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") + fOrd
                                    CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") + (cPrice * fOrd)
                                    CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                    CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                    If VELVATIX.UpdateRec(CsgnSet) = False Then
                                        Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                    End If
                                End If

                            End If
                        End If
                    Else
                        ' Quotes and consignment transfers change no stock totals. The product is
                        ' looked up only so its pack, group and unit fields can be copied onto the
                        ' order record later.
                        Prodset.Seek("=", cPart)
                        If Not Prodset.NoMatch Then
                            lProdFound = True
                        End If
                    End If

                    If QOType = "O" Then
                        If QOType = "O" Then
                            ' One COInvSet row is kept per customer, trimmed pack slip and part. A
                            ' second line for the same part on the same pack slip finds that row
                            ' again and overwrites its values.
                            COInvSet.Seek("=", CustomerCode, Trim(PackSlipNo), cPart)
                            If Not COInvSet.NoMatch Then
                                If VELVATIX.EditRec(COInvSet) = False Then
                                    Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                End If
                            Else
                                If VELVATIX.AddNewRec(COInvSet) = False Then
                                    Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                                End If
                            End If
                            COInvSet.Fields("CustCode").Value = CustomerCode
                            ' Blank pack slip and order numbers leave any value already on an
                            ' edited row in place.
                            If Trim(PackSlipNo) > "" Then
                                COInvSet.Fields("PackSlip").Value = Trim(PackSlipNo)
                            End If
                            If Trim(OrderNo) > "" Then
                                COInvSet.Fields("OrderNumber").Value = OrderNo
                            End If
                            COInvSet.Fields("Part").Value = cPart
                            If Trim(VELVATIX.getO(stkO, stk, "Desc")) > "" Then
                                ' Text fields are cut to the column's defined Size so that a long
                                ' description cannot overflow the field.
                                COInvSet.Fields("Description").Value = Left(Trim(VELVATIX.getO(stkO, stk, "Desc")), COInvSet.Fields("Description").Size)
                            End If
                            If Trim(VELVATIX.getO(stkO, stk, "PackSlip")) > "" Then
                                COInvSet.Fields("CustomerPart").Value = Trim(VELVATIX.getO(stkO, stk, "PackSlip"))
                            End If
                            ' 11.1.09 - now updating the due date in the CO file as well (they are saved with a blank due date)
                            COInvSet.Fields("DateOrdered").Value = DueDate
                            ' QtyOrdered is filled from the supplied quantity (Supp), not from
                            ' Ord.
                            COInvSet.Fields("QtyOrdered").Value = fSupp
                            COInvSet.Fields("PriceOrdered").Value = cPrice
                            ' Here Lne is the line's position in stkO, whereas the order record
                            ' below stores the Lne value carried in the line data.
                            COInvSet.Fields("Lne").Value = stk
                            COInvSet.Fields("Status").Value = "CO"
                            If VELVATIX.UpdateRec(COInvSet) = False Then
                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                            End If

                        End If
                    End If

                    ' A recalled line whose description is exactly "Deleted" has its saved record
                    ' removed. The stock and COInvSet steps above have already run for that line
                    ' by this point.
                    If Trim(VELVATIX.getO(stkO, stk, "Desc")) = "Deleted" And Recall > "" And Val(VELVATIX.getO(stkO, stk, "UID")) > 0 Then
                        StkOrderSet.Seek("=", Val(VELVATIX.getO(stkO, stk, "UID")))
                        If StkOrderSet.NoMatch Then
                            Throw New Exception("Order not found with UID " & Val(VELVATIX.getO(stkO, stk, "UID")))
                        Else
                            If VELVATIX.DeleteRec(StkOrderSet) = False Then
                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                            End If
                        End If
                    Else
                        'Try to edit the order based on UID
                        If Recall > "" And Val(VELVATIX.getO(stkO, stk, "UID")) > 0 Then
                            ' A recalled line with a UID edits its saved record in place, even
                            ' when the order was retrieved from a quote. Any other line gets a new
                            ' record.
                            StkOrderSet.Seek("=", Val(VELVATIX.getO(stkO, stk, "UID")))
                            If StkOrderSet.NoMatch Then
                                Throw New Exception("Order not found with UID " & Val(VELVATIX.getO(stkO, stk, "UID")))
                            ElseIf VELVATIX.EditRec(StkOrderSet) = False Then
                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                            End If
                        Else
                            If VELVATIX.AddNewRec(StkOrderSet) = False Then
                                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                            End If
                        End If

                        ' Must have an ID and Trn Type to have a record
                        If QOType = "O" Then
                            ' Example: for pack slip "1234", orders get ID "CO1234", consignment
                            ' transfers get "CT1234" and quotes get "QT1234". The TrnType matches
                            ' the prefix.
                            StkOrderSet.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                            StkOrderSet.Fields("TrnType").Value = "CO"
                            If CsgnFrom > "" Then
                                StkOrderSet.Fields("ID").Value = "CT" & Trim(PackSlipNo)
                                StkOrderSet.Fields("TrnType").Value = "CT"
                            End If
                        Else
                            StkOrderSet.Fields("ID").Value = "QT" & Trim(PackSlipNo)
                            StkOrderSet.Fields("TrnType").Value = "QT"
                        End If
                        StkOrderSet.Fields("SelectYN").Value = False
                        StkOrderSet.Fields("Reference").Value = CustomerCode
                        If OrderNo > "" Then StkOrderSet.Fields("OrderNo").Value = Left(OrderNo, StkOrderSet.Fields("OrderNo").Size)
                        StkOrderSet.Fields("PackSlip").Value = Left(PackSlipNo & "", StkOrderSet.Fields("PackSlip").Size)
                        ' DueDate is set only while it is still empty, so an edited record keeps
                        ' the date of its first save. LastModified is refreshed on every save.
                        If IsDBNull(StkOrderSet.Fields("DueDate").Value) Then StkOrderSet.Fields("DueDate").Value = VelvatixDate
                        StkOrderSet.Fields("ShipDate").Value = DueDate
                        If VELVATIXUser > "" Then StkOrderSet.Fields("UserID").Value = Left(VELVATIXUser, StkOrderSet.Fields("UserID").Size)
                        StkOrderSet.Fields("LastModified").Value = VelvatixDate
                        StkOrderSet.Fields("Part").Value = Left(cPart, StkOrderSet.Fields("Part").Size)
                        If Trim(VELVATIX.getO(stkO, stk, "Desc")) > "" Then StkOrderSet.Fields("Desc").Value = Left(Trim(VELVATIX.getO(stkO, stk, "Desc")), StkOrderSet.Fields("Desc").Size)
                        StkOrderSet.Fields("TaxCode").Value = Left(Trim(VELVATIX.getO(stkO, stk, "TaxCode")) & "", StkOrderSet.Fields("TaxCode").Size)
                        StkOrderSet.Fields("Ord").Value = fOrd
                        StkOrderSet.Fields("Supp").Value = fSupp
                        StkOrderSet.Fields("BkOrd").Value = fBOrd
                        StkOrderSet.Fields("RefPrice").Value = cRefPrice
                        If Trim(VELVATIX.getO(stkO, stk, "Disc")) > "" Then StkOrderSet.Fields("Disc").Value = Left(Trim(VELVATIX.getO(stkO, stk, "Disc")), StkOrderSet.Fields("Disc").Size)
                        StkOrderSet.Fields("Price").Value = cPrice
                        StkOrderSet.Fields("InvPrice").Value = cPrice
                        StkOrderSet.Fields("Nett").Value = fNett
                        StkOrderSet.Fields("PartsLabour").Value = "P"
                        If RefNote > "" Then StkOrderSet.Fields("RefNote").Value = Left(RefNote, StkOrderSet.Fields("RefNote").Size)
                        ' FOB is the nett amount plus the line's sales tax. For example, a nett of
                        ' 40 with 6 tax gives 46.
                        StkOrderSet.Fields("FOB").Value = fNett + Val(VELVATIX.getO(stkO, stk, "SalesTax"))
                        StkOrderSet.Fields("Status").Value = "O"
                        StkOrderSet.Fields("Cost").Value = Val(VELVATIX.getO(stkO, stk, "UnitCost"))
                        If Trim(VELVATIX.getO(stkO, stk, "PromoNote")) > "" Then
                            StkOrderSet.Fields("PromoLine").Value = True
                            StkOrderSet.Fields("PromoNote").Value = Left(Trim(VELVATIX.getO(stkO, stk, "PromoNote")), StkOrderSet.Fields("PromoNote").Size)
                        End If
                        StkOrderSet.Fields("RetailTax").Value = Val(VELVATIX.getO(stkO, stk, "RetailTax"))
                        StkOrderSet.Fields("Profit").Value = Val(VELVATIX.getO(stkO, stk, "Profit"))
                        If Trim(VELVATIX.getO(stkO, stk, "Location")) > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(VELVATIX.getO(stkO, stk, "Location")), StkOrderSet.Fields("Location").Size) & ""
                        If Trim(VELVATIX.getO(stkO, stk, "GrpCode")) > "" Then StkOrderSet.Fields("GrpCode").Value = Left(Trim(VELVATIX.getO(stkO, stk, "GrpCode")), StkOrderSet.Fields("GrpCode").Size) & ""
                        '24/11/05 changed RefNote to Pack Slip
                        If Trim(VELVATIX.getO(stkO, stk, "PackSlip")) > "" Then StkOrderSet.Fields("RefNote").Value = Left(Trim(VELVATIX.getO(stkO, stk, "PackSlip")), StkOrderSet.Fields("RefNote").Size)
                        StkOrderSet.Fields("DutyRate").Value = Trim(VELVATIX.getO(stkO, stk, "Weight"))
                        ' This is the stock-on-hand figure found for the line's part in the
                        ' branches above, or 0 where none was read.
                        StkOrderSet.Fields("InStkQty").Value = fInStkQty
                        If CsgnList > "" Then StkOrderSet.Fields("FromArea").Value = Left(CsgnList, StkOrderSet.Fields("FromArea").Size)
                        ' For a transfer the source area (CsgnFrom) goes in FromArea and CsgnList
                        ' goes in ToArea. Otherwise FromArea holds CsgnList when it is set.
                        If CsgnFrom > "" Then
                            StkOrderSet.Fields("FromArea").Value = Left(CsgnFrom, StkOrderSet.Fields("FromArea").Size)
                            StkOrderSet.Fields("ToArea").Value = Left(CsgnList, StkOrderSet.Fields("ToArea").Size)
                        End If


                        StkOrderSet.Fields("EnteredFrom").Value = "CO"
                        StkOrderSet.Fields("Lne").Value = cLne
                        ' When prices exclude tax, PreTaxPrice is the line price. When prices
                        ' include tax, the per-unit tax is taken off, unless the quantity is 0 or
                        ' the customer is GST-exempt. For example, a price of 11.5 with SalesTax 6
                        ' on 4 units gives 11.5 - 1.5 = 10, and GST is stored as 6.
                        If GSTIncPrice = False Then
                            StkOrderSet.Fields("PreTaxPrice").Value = cPrice
                        Else
                            StkOrderSet.Fields("PreTaxPrice").Value = cPrice
                            If fOrd <> 0 AndAlso Custset.Fields("GSTExempt").Value = False Then
                                StkOrderSet.Fields("PreTaxPrice").Value = cPrice - (Val(VELVATIX.getO(stkO, stk, "SalesTax")) / fOrd)
                                StkOrderSet.Fields("GST").Value = Val(VELVATIX.getO(stkO, stk, "SalesTax"))
                            End If
                        End If

                        ' When prices exclude tax, the per-unit tax is added instead. For example,
                        ' 10 plus 6/4 gives a TaxPrice of 11.5, and a zero quantity leaves
                        ' TaxPrice unset. When prices include tax, TaxPrice is the line price as
                        ' entered.
                        If GSTIncPrice = False Then
                            If fOrd <> 0 Then
                                StkOrderSet.Fields("TaxPrice").Value = cPrice + (Val(VELVATIX.getO(stkO, stk, "SalesTax")) / fOrd)
                            End If
                        Else
                            StkOrderSet.Fields("TaxPrice").Value = cPrice
                        End If
                        ' The tax percentage is looked up from the line's trimmed tax code through
                        ' TaxpcDAO and cut to the column size.
                        StkOrderSet.Fields("TaxPerc").Value = Left(TaxpcDAO(Trim(VELVATIX.getO(stkO, stk, "TaxCode"))), StkOrderSet.Fields("TaxPerc").Size)
                        ' Product fields override the line's values only when the product was
                        ' found in a branch above, and only where the product value is non-blank.
                        ' GrpCode from the product therefore replaces the line's GrpCode.
                        If lProdFound = True Then
                            If Trim(CStr(Prodset.Fields("PackSize").Value & "")) > "" Then StkOrderSet.Fields("AltPart").Value = Left(CStr(Prodset.Fields("PackSize").Value & ""), StkOrderSet.Fields("AltPart").Size)
                            If Trim(CStr(Prodset.Fields("GrpCode").Value & "")) > "" Then StkOrderSet.Fields("GrpCode").Value = Left(CStr(Prodset.Fields("GrpCode").Value & ""), StkOrderSet.Fields("GrpCode").Size)
                            If Trim(CStr(Prodset.Fields("SubGroup").Value & "")) > "" Then StkOrderSet.Fields("SubGroup").Value = Left(CStr(Prodset.Fields("SubGroup").Value & ""), StkOrderSet.Fields("SubGroup").Size)
                            ' PackSize joins up to 6 characters of UnitSale, a space and up to 3
                            ' characters of UnitQty. For example, "CARTON" and "24" give "CARTON
                            ' 24". It is written only when the trimmed result is non-blank,
                            ' meaning at least one of the two has text.
                            If Trim(Left(CStr(Prodset.Fields("UnitSale").Value & ""), 6) & " " & Left(CStr(Prodset.Fields("UnitQty").Value & ""), 3)) > "" Then
                                StkOrderSet.Fields("PackSize").Value = Left(Left(CStr(Prodset.Fields("UnitSale").Value & ""), 6) & " " & Left(CStr(Prodset.Fields("UnitQty").Value & ""), 3), StkOrderSet.Fields("PackSize").Size)
                            End If
                        End If
                        '16/08/2007 Task#18 extract Beta/Style_Id
                        'use status field to pass in beta (2 chars)
                        If Mid(Trim(VELVATIX.getO(stkO, stk, "Status")), 1, 2) > " " Then StkOrderSet.Fields("Status").Value = Mid(Trim(VELVATIX.getO(stkO, stk, "Status")), 1, 2)
                        ' The Status column is split by position: characters 1-2 replace Status,
                        ' 3-12 go to LaybyRef and 13-22 go to LaybyOrd. Positions count from the
                        ' first non-blank character, because the value is trimmed first. A slice
                        ' past the end of the text is empty and is not written.
                        If Mid(Trim(VELVATIX.getO(stkO, stk, "Status")), 3, 10) > " " Then StkOrderSet.Fields("LaybyRef").Value = Mid(Trim(VELVATIX.getO(stkO, stk, "Status")), 3, 10)
                        If Mid(Trim(VELVATIX.getO(stkO, stk, "Status")), 13, 10) > " " Then StkOrderSet.Fields("LaybyOrd").Value = Mid(Trim(VELVATIX.getO(stkO, stk, "Status")), 13, 10)
                        ' StockOrder is copied from the enclosing class onto every saved line.
                        StkOrderSet.Fields("StockOrder").Value = StockOrder
                        If VELVATIX.UpdateRec(StkOrderSet) = False Then
                            Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
                        End If


                    End If
                End If

            Next stk

            ' True is reached only after every line has been posted without any exception.
            Return True
        Catch ex As Exception
            ' The failure text is left in VELVATIX.errorMessage for the caller, and False is returned.
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try


    End Function
#End Region


End Class

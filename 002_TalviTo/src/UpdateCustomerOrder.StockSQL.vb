' Writes every line of a customer order or quote, read from stkO through VELVATIX.getO, to the
' database as SQL text sent through VELVATIX.putD, with reads done through VELVATIX.getD. For
' orders, it keeps the committed quantity and value totals on Product, and on ProdCsgn for a
' consignment area, in step with the lines. For a recalled line whose part, quantity or price
' changed, it reverses the line's old figures before adding the new ones. It also keeps one COInv
' row per customer, pack slip and part, and one Stktrans row per line. Whenever a row is missing,
' it first inserts a bare keyed row so that a single Update can fill it. Class state such as
' QOType, CsgnFrom, CsgnList, CsgnYN, Recall, PackSlipNo and CustomerCode must be set before
' StkUpdateSQL runs.
Imports System.Data.SqlClient

Partial Public Class UpdateCustomerOrder

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal by doubling each apostrophe, so
    ''' O'Brien becomes O''Brien; appending "" turns Nothing into an empty string so Replace always
    ''' receives text.
    ''' </summary>
    Private Function SqlStr(ByVal value As String) As String
        Return Replace(value & "", "'", "''")
    End Function

    ''' <summary>
    ''' Returns True once every line has been written, or False with the exception text placed in
    ''' VELVATIX.errorMessage; statements already sent for earlier lines are not undone here, and
    ''' lines after the failing one are not processed.
    ''' </summary>
    Private Function StkUpdateSQL() As Boolean
        Dim SQ, CSQ As String
        Try
            ' CsgnWhere picks the consignment area whose ProdCsgn rows are touched: the source
            ' area CsgnFrom when stock is moved from it, otherwise CsgnList. Inside the order
            ' block below CsgnFrom is empty, so there it is always CsgnList.
            Dim CsgnWhere As String
            If CsgnFrom = "" Then
                CsgnWhere = CsgnList
            Else
                CsgnWhere = CsgnFrom
            End If
            ' Line entries start at index 1, so element 0 of stkO is never treated as a line.
            For I As Integer = 1 To stkO.Length - 1
                Dim PartSQL As String = Trim(VELVATIX.getO(stkO, I, "Part"))
                ' Val yields 0 for blank or non-numeric fields, so missing quantities and prices
                ' act as zero in the arithmetic below.
                Dim OrdSQL As Single = Val(VELVATIX.getO(stkO, I, "Ord"))
                Dim SuppSQL As Single = Val(VELVATIX.getO(stkO, I, "Supp"))
                Dim BOrdSQL As Single = Val(VELVATIX.getO(stkO, I, "BOrd"))
                Dim PriceSQL As Double = Val(VELVATIX.getO(stkO, I, "Price"))
                Dim RefPriceSQL As Double = Val(VELVATIX.getO(stkO, I, "Price"))
                Dim NettSQL As Double = Val(VELVATIX.getO(stkO, I, "Nett"))
                Dim LneSQL As Int32 = Val(VELVATIX.getO(stkO, I, "Lne"))

                Dim POds As DataSet
                POds = New DataSet
                Dim PoYN = False
                ' After Trim a blank part is an empty string, which sorts below twenty spaces, so
                ' only lines with a part code get the Product lookup, count towards Items and move
                ' committed totals.
                If PartSQL > Space(20) Then
                    POds = VELVATIX.getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost," & _
                                    "CurrCost,PackSize,UnitSale,UnitQty,GrpCode,SubGroup from Product where Part ='" & SqlStr(PartSQL) & "'")
                    ' PoYN records whether the part exists in Product; later it decides whether
                    ' product details are copied onto the Stktrans row.
                    If POds.Tables(0).Rows.Count > 0 Then PoYN = True

                    Items += 1 'Increment Invoice Items for file update
                    ' Committed totals move only for orders that are not consignment transfers;
                    ' quotes and transfers go straight on to the COInv and Stktrans writes.
                    If QOType = "O" And CsgnFrom = "" Then

                        ' A line that already has a Stktrans UID on a recalled order not brought
                        ' in from a quote was counted when first saved, so its stored figures are
                        ' compared with the current ones instead of being added again.
                        If Recall > "" And RetrievedFromQuote = 0 And Val(VELVATIX.getO(stkO, I, "UID")) > 0 Then

                            Dim STds As DataSet
                            Dim DR As DataRow
                            STds = New DataSet
                            STds = VELVATIX.getD("Select UID, ID,Part, Ord, Supp, BkOrd, Price, Nett, Suspended, " & _
                            "EnteredFrom, TrnType from Stktrans where UID = " & Val(VELVATIX.getO(stkO, I, "UID")))
                            ' Throwing here lands in the Catch below, which ends the whole run
                            ' with False.
                            If STds.Tables(0).Rows.Count = 0 Then Throw New Exception("Order not found with UID " & Val(VELVATIX.getO(stkO, I, "UID")))
                            DR = STds.Tables(0).Rows(0)
                            ' Nothing is adjusted when part, ordered quantity and price are all
                            ' unchanged and the stored line was not a backorder. Otherwise the
                            ' stored line is reversed and the current one re-added: Ord 5 at 12.5
                            ' changed to Ord 4 subtracts 5 units and 62.5, then adds 4 units and
                            ' 50.
                            If PartSQL <> Trim(DR("Part") & "") Or _
                                OrdSQL <> Val(DR("Ord") & "") Or _
                                PriceSQL <> Val(DR("Price") & "") Or _
                                Trim(DR("Trntype") & "") = "BO" Then
                                'Reduce what was originally sold, then tally below with what is currently sold
                                Dim PartDQ As String
                                PartDQ = Trim(DR("Part") & "")

                                Dim PDds As DataSet
                                PDds = New DataSet
                                PDds = VELVATIX.getD("Select " & _
                                                "Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost," & _
                            "CurrCost from Product where Part ='" & SqlStr(PartDQ) & "'")
                                ' The reversal runs only when the originally stored part still
                                ' exists in Product; that part may differ from the current one
                                ' when the line's part was changed.
                                If PDds.Tables(0).Rows.Count > 0 Then
                                    If Trim(DR("Trntype") & "") = "CO" Then
                                        SQ = "Update Product Set"
                                        ' Suspended lines were counted in the JCOrd totals rather
                                        ' than CustOrd, so the reversal hits the same pair the
                                        ' original posting used.
                                        If DR("Suspended") = True Then
                                            SQ += " JCOrdQty = JCOrdQty - " & Val(DR("Ord") & "")
                                            SQ += ",JCOrdVal = JCOrdVal -" & (Val(DR("Ord") & "") * Val(DR("Price") & ""))
                                        Else
                                            SQ += " CustOrdQty = CustOrdQty - " & Val(DR("Ord") & "")
                                            SQ += ",CustOrdVal = CustOrdVal -" & (Val(DR("Ord") & "") * Val(DR("Price") & ""))
                                        End If
                                    End If
                                    ' A backorder line was counted in the BkOrd totals by its
                                    ' BkOrd quantity, so that quantity times the stored price is
                                    ' taken back instead.
                                    If Trim(DR("Trntype") & "") = "BO" Then
                                        SQ = "Update Product Set"
                                        SQ += " BkOrdQty = BkOrdQty - " & Val(DR("BkOrd") & "")
                                        SQ += ",BkOrdVal = BkOrdVal - " & (Val(DR("BkOrd") & "") * Val(DR("Price") & ""))
                                    End If
                                    Dim RevTrn As String = Trim(DR("Trntype") & "")
                                    ' SQ holds a complete statement only for CO or BO rows; other
                                    ' transaction types send nothing to Product.
                                    If RevTrn = "CO" Or RevTrn = "BO" Then
                                        SQ += " where Part ='" & SqlStr(PartDQ) & "'"
                                        VELVATIX.putD(SQ)
                                    End If
                                    ' The consignment area's totals are reversed the same way,
                                    ' matched by part and the area in CsgnWhere.
                                    If CsgnYN = True And (RevTrn = "CO" Or RevTrn = "BO") Then
                                        If Trim(DR("Trntype") & "") = "CO" Then
                                            CSQ = "Update ProdCsgn Set"
                                            If DR("Suspended") = True Then
                                                CSQ += " JCOrdQty = JCOrdQty - " & Val(DR("Ord") & "")
                                                CSQ += ",JCOrdVal = JCOrdVal -" & (Val(DR("Ord") & "") * Val(DR("Price") & ""))
                                            Else
                                                CSQ += " CustOrdQty = CustOrdQty - " & Val(DR("Ord") & "")
                                                CSQ += ",CustOrdVal = CustOrdVal - " & (Val(DR("Ord") & "") * Val(DR("Price") & ""))
                                            End If
                                        End If
                                        If Trim(DR("Trntype") & "") = "BO" Then
                                            CSQ = "Update ProdCsgn Set"
                                            CSQ += " BkOrdQty = BkOrdQty - " & Val(DR("BkOrd") & "")
                                            CSQ += ",BkOrdVal = BkOrdVal - " & (Val(DR("BkOrd") & "") * Val(DR("Price") & ""))
                                        End If
                                        CSQ += " where Part ='" & SqlStr(PartDQ) & "' and Area ='" & SqlStr(CsgnWhere) & "'"

                                        VELVATIX.putD(CSQ)
                                    End If
                                End If
                                ' The current line is then added to the product's committed
                                ' totals, into JCOrd or CustOrd according to the stored row's
                                ' Suspended flag, so a suspended line stays suspended after
                                ' editing.
                                If POds.Tables(0).Rows.Count > 0 Then
                                    SQ = "Update Product Set"
                                    If DR("Suspended") = True Then
                                        SQ += " JCOrdQty = JCOrdQty + " & OrdSQL
                                        SQ += ",JCOrdVal = JCOrdVal + " & PriceSQL * OrdSQL
                                    Else
                                        SQ += " CustOrdQty = CustOrdQty + " & OrdSQL
                                        SQ += ",CustOrdVal = CustOrdVal + " & PriceSQL * OrdSQL
                                    End If
                                    SQ += " where Part ='" & SqlStr(PartSQL) & "'"
                                    VELVATIX.putD(SQ)
                                    If CsgnYN = True Then
                                        Dim PDds2 As DataSet
                                        PDds2 = New DataSet
                                        PDds2 = VELVATIX.getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost," & _
                              "CurrCost from ProdCsgn where Part ='" & SqlStr(PartSQL) & "' and Area ='" & SqlStr(CsgnWhere) & "'")

                                        ' The Update below is relative (column = column + n), so
                                        ' an empty ProdCsgn row for this part and area is inserted
                                        ' first; without it the Update would match no row and the
                                        ' addition would be lost.
                                        If PDds2.Tables(0).Rows.Count = 0 Then
                                            VELVATIX.putD("Insert Into ProdCsgn (Part, Area) Values ('" & SqlStr(PartSQL) & "','" & SqlStr(CsgnWhere) & "')")
                                        End If
                                        CSQ = "Update ProdCsgn Set"
                                        If DR("Suspended") = True Then
                                            CSQ += " JCOrdQty = JCOrdQty + " & OrdSQL
                                            CSQ += ",JCOrdVal = JCOrdVal + " & OrdSQL * PriceSQL
                                        Else
                                            CSQ += " CustOrdQty = CustOrdQty + " & OrdSQL
                                            CSQ += ",CustOrdVal = CustOrdVal + " & OrdSQL * PriceSQL
                                        End If
                                        CSQ += " where Part ='" & SqlStr(PartSQL) & "' and Area ='" & SqlStr(CsgnWhere) & "'"
                                        VELVATIX.putD(CSQ)
                                    End If
                                End If
                            End If
                        Else
                            'New Line On Invoice
                            If POds.Tables(0).Rows.Count > 0 Then
                                ' In this branch the line is added to the CustOrd totals, never
                                ' JCOrd; for example Ord 3 at 20 adds 3 units and 60 to value.
                                SQ = "Update Product Set"
                                SQ += " CustOrdQty = CustOrdQty + " & OrdSQL
                                SQ += ",CustOrdVal = CustOrdVal + " & PriceSQL * OrdSQL
                                SQ += " where Part ='" & SqlStr(PartSQL) & "'"
                                VELVATIX.putD(SQ)
                            End If
                            ' This check does not depend on POds, so consignment totals are added
                            ' even when the part is not found in Product.
                            If CsgnYN = True Then
                                Dim PDds2 As DataSet
                                PDds2 = New DataSet
                                PDds2 = VELVATIX.getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost," & _
                                "CurrCost from ProdCsgn where Part ='" & SqlStr(PartSQL) & "' and Area ='" & SqlStr(CsgnWhere) & "'")

                                If PDds2.Tables(0).Rows.Count = 0 Then
                                    VELVATIX.putD("Insert Into ProdCsgn (Part, Area) Values ('" & SqlStr(PartSQL) & "','" & SqlStr(CsgnWhere) & "')")
                                End If
                                CSQ = "Update ProdCsgn Set"
                                CSQ += " CustOrdQty = CustOrdQty + " & OrdSQL
                                CSQ += ",CustOrdVal = CustOrdVal + " & PriceSQL * OrdSQL
                                CSQ += " where Part ='" & SqlStr(PartSQL) & "' and Area ='" & SqlStr(CsgnWhere) & "'"
                                VELVATIX.putD(CSQ)
                            End If

                        End If
                    End If
                End If
                ' COInv rows are written for every order line, including lines without a part
                ' code, keyed by customer code, pack slip and part; two lines with the same part
                ' on one pack slip share a row, and the later line's figures replace the earlier
                ' ones.
                If QOType = "O" Then
                    Dim COds As DataSet
                    COds = New DataSet
                    COds = VELVATIX.getD("Select * from COInv where CustCode ='" & SqlStr(CustomerCode) & "' and PackSlip ='" & SqlStr(PackSlipNo) & "' and Part ='" & SqlStr(PartSQL) & "'")
                    ' Insert-then-update: the bare key row guarantees that the following Update
                    ' has a row to write.
                    If COds.Tables(0).Rows.Count = 0 Then
                        VELVATIX.putD("Insert Into COInv (CustCode, PackSlip, Part) Values ('" & SqlStr(CustomerCode) & "','" & SqlStr(PackSlipNo) & "','" & SqlStr(PartSQL) & "')")
                    End If
                    SQ = "Update COInv Set"
                    SQ += " CustCode = '" & SqlStr(CustomerCode) & "'"
                    SQ += ",PackSlip = '" & SqlStr(PackSlipNo) & "'"
                    SQ += ",Part = '" & SqlStr(PartSQL) & "'"
                    ' The line's PackSlip field is stored as the customer's part reference.
                    SQ += ",CustomerPart = '" & SqlStr(Trim(VELVATIX.getO(stkO, I, "PackSlip"))) & "'"
                    SQ += ",OrderNumber = '" & SqlStr(OrderNo) & "'"
                    SQ += ",DateOrdered ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                    ' QtyOrdered takes the supplied quantity, and Lne takes the loop index rather
                    ' than the line's own Lne field.
                    SQ += ",QtyOrdered =" & SuppSQL
                    SQ += ",PriceOrdered =" & PriceSQL
                    SQ += ",Lne =" & I
                    SQ += ",Status ='CO'"
                    SQ += " where CustCode ='" & SqlStr(Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))) & "'"
                    SQ += " and PackSlip ='" & SqlStr(PackSlipNo) & "'"
                    SQ += " and Part ='" & SqlStr(PartSQL) & "'"
                    VELVATIX.putD(SQ)
                End If

                'STKTRANS PROCESSING.---------------------------------------------------------------------------------

                Dim STID As String
                ' STID becomes the Stktrans ID: CT plus the pack slip for a consignment transfer,
                ' CO for an ordinary order and QT for a quote; the same prefixes go into ID and
                ' TrnType below.
                If QOType = "O" Then
                    If CsgnFrom > "" Then
                        STID = "CT" & Trim(PackSlipNo)
                    Else

                        STID = "CO" & Trim(PackSlipNo)
                    End If
                Else
                    STID = "QT" & Trim(PackSlipNo)
                End If

                If Trim(VELVATIX.getO(stkO, I, "Desc")) = "Deleted" And Recall > "" And Val(VELVATIX.getO(stkO, I, "UID")) > 0 Then
                    'If system reads "Deleted" on a line, and the invoice has been recalled and is not new the delete line from stktrans and in the 
                    'process, don't update the line.
                    'However, if the invoice has been recalled and deleted totally, then the stktrans UID doesn't exist. If the Desc is deleted
                    'and UID < 1, then it must have been a new line inserted during edit which is not to be entered in stktrans in the first place
                    VELVATIX.putD("Delete from Stktrans where UID = " & Val(VELVATIX.getO(stkO, I, "UID")))

                Else
                    ' A recalled line with a UID must already have its row, checked here; any
                    ' other line gets a new row keyed by STID and the loop index for the Update
                    ' below to fill.
                    If Recall > "" And Val(VELVATIX.getO(stkO, I, "UID")) > 0 Then
                        Dim STds As DataSet
                        STds = New DataSet
                        STds = VELVATIX.getD("Select UID, ID, DueDate, Ord, Supp, BkOrd, Price, Nett, Suspended, EnteredFrom from Stktrans where UID = " & Val(VELVATIX.getO(stkO, I, "UID")))
                        If STds.Tables(0).Rows.Count = 0 Then Throw New Exception("Order not found with UID " & Val(VELVATIX.getO(stkO, I, "UID")))
                    Else
                        'New record entry
                        VELVATIX.putD("Insert Into Stktrans (ID,Lne) Values ('" & SqlStr(STID) & "'," & I & ")")
                    End If

                    ' One Update writes every column of the Stktrans row, whether it was just
                    ' inserted or already existed.
                    SQ = "Update Stktrans Set"
                    If QOType = "O" Then
                        If CsgnFrom > "" Then
                            SQ += " ID = 'CT" & SqlStr(Trim(PackSlipNo)) & "'"
                            SQ += ",TrnType = 'CT'"
                        Else
                            SQ += " ID = 'CO" & SqlStr(Trim(PackSlipNo)) & "'"
                            SQ += ",TrnType = 'CO'"
                        End If
                    Else
                        SQ += " ID = 'QT" & SqlStr(Trim(PackSlipNo)) & "'"
                        SQ += ",TrnType = 'QT'"
                    End If
                    SQ += ", SelectYN = 0"
                    SQ += ",Reference = '" & SqlStr(CustomerCode) & "'"
                    SQ += ",OrderNo = '" & SqlStr(OrderNo) & "'"
                    SQ += ",PackSlip = '" & SqlStr(PackSlipNo) & "'"
                    ' Dates are written as text with day, abbreviated month name and four-digit
                    ' year.
                    SQ += ",ShipDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                    SQ += ",UserID = '" & SqlStr(VELVATIXUser) & "'"
                    'Protect DueDate on Invoice Line below
                    If Val(VELVATIX.getO(stkO, I, "UID")) = 0 Then
                        SQ += ",DueDate = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                    End If
                    SQ += ",Part = '" & SqlStr(PartSQL) & "'"
                    SQ += ",LastModified = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                    SQ += ",[Desc] = '" & SqlStr(Trim(VELVATIX.getO(stkO, I, "Desc"))) & "'"
                    SQ += ",TaxCode = '" & SqlStr(Trim(VELVATIX.getO(stkO, I, "TaxCode"))) & "'"
                    SQ += ",Ord = " & OrdSQL
                    SQ += ",Supp = " & SuppSQL
                    SQ += ",BkOrd = " & BOrdSQL
                    SQ += ",RefPrice = " & RefPriceSQL
                    SQ += ",[Disc] = '" & SqlStr(Trim(VELVATIX.getO(stkO, I, "Disc"))) & "'"
                    SQ += ",Price = " & PriceSQL
                    SQ += ",InvPrice = " & PriceSQL
                    SQ += ",Nett = " & NettSQL
                    SQ += ",PartsLabour = 'P'"
                    SQ += ",EnteredFrom = 'CO'"
                    SQ += ",BatchNo = " & recBatchNo
                    SQ += ",RefNote = '" & SqlStr(RefNote) & "'"
                    ' FOB and, further down, GST both take the line's SalesTax amount.
                    SQ += ",FOB = " & Val(Trim(VELVATIX.getO(stkO, I, "SalesTax")))
                    SQ += ",Status = 'O'"
                    SQ += ",Cost = " & Val(VELVATIX.getO(stkO, I, "UnitCost"))
                    If Trim(VELVATIX.getO(stkO, I, "PromoNote")) > "" Then
                        SQ += ",PromoLine = 1"
                        SQ += ",PromoNote = '" & SqlStr(Trim(VELVATIX.getO(stkO, I, "PromoNote"))) & "'"

                    End If
                    SQ += ",RetailTax = " & Val(VELVATIX.getO(stkO, I, "RetailTax"))
                    SQ += ",Profit = " & Val(VELVATIX.getO(stkO, I, "Profit"))
                    SQ += ",DutyRate = '" & SqlStr(Trim(VELVATIX.getO(stkO, I, "Weight"))) & "'"
                    If PoYN Then
                        ' InStkQty copies the stock on hand read from Product at the top of this
                        ' loop pass.
                        SQ += ",InStkQty =" & Val(POds.Tables(0).Rows(0).Item("InStkQty") & "")
                    End If
                    ' For a transfer, FromArea is the source area and ToArea is CsgnList;
                    ' otherwise only FromArea is set, to CsgnList.
                    If CsgnFrom > "" Then
                        SQ += ",FromArea = '" & SqlStr(CsgnFrom) & "'"
                        SQ += ",ToArea = '" & SqlStr(CsgnList) & "'"
                    Else
                        SQ += ",FromArea = '" & SqlStr(CsgnList) & "'"
                    End If
                    SQ += ",Location = 'CO'"
                    SQ += ",Lne = " & LneSQL
                    ' With prices excluding tax, TaxPrice adds the per-unit tax: Price 10,
                    ' SalesTax 3, Ord 2 gives 10 + 3 / 2 = 11.5. With prices including tax,
                    ' PreTaxPrice subtracts it instead, and only for a customer whose first
                    ' CustomerDS row is not GST-exempt. "If OrdSQL" treats a zero quantity as
                    ' False, so the division is skipped.
                    If GSTIncPrice = False Then
                        SQ += ",PreTaxPrice = " & PriceSQL
                        If OrdSQL Then SQ += ",TaxPrice = " & PriceSQL + (Val(VELVATIX.getO(stkO, I, "SalesTax")) / OrdSQL)
                    Else
                        SQ += ",TaxPrice = " & PriceSQL
                        If OrdSQL Then If CustomerDS.Tables(0).Rows(0)("GSTExempt") = False Then SQ += ",PreTaxPrice = " & PriceSQL - (Val(VELVATIX.getO(stkO, I, "SalesTax")) / OrdSQL)
                    End If

                    SQ += ",GST = " & Val(VELVATIX.getO(stkO, I, "SalesTax"))
                    ' TaxPerc is looked up from the line's tax code through TaxPCSQL.
                    SQ += ",TaxPerc = " & TaxPCSQL(Trim(VELVATIX.getO(stkO, I, "TaxCode")))
                    If PoYN Then
                        SQ += ",AltPart = '" & SqlStr(POds.Tables(0).Rows(0).Item("PackSize") & "") & "'"
                        SQ += ",GrpCode = '" & SqlStr(POds.Tables(0).Rows(0).Item("GrpCode") & "") & "'"
                        SQ += ",SubGroup = '" & SqlStr(POds.Tables(0).Rows(0).Item("SubGroup") & "") & "'"
                        ' PackSize joins the first 6 characters of UnitSale and the first 3 of
                        ' UnitQty with a space; UnitSale "CARTON" and UnitQty "12" give "CARTON
                        ' 12".
                        SQ += ",PackSize = '" & SqlStr(Mid(POds.Tables(0).Rows(0).Item("UnitSale") & "", 1, 6)) & " " & SqlStr(Mid(POds.Tables(0).Rows(0).Item("UnitQty") & "", 1, 3)) & "'"
                    End If
                    ' The line's Status field packs three values by position: characters 1-2 a
                    ' status code, 3-12 LaybyRef and 13-22 LaybyOrd. Mid returns an empty string
                    ' when the text is shorter, and the > " " test keeps blank parts out of the
                    ' statement.
                    If Mid(Trim(VELVATIX.getO(stkO, I, "Status")), 1, 2) > " " Then SQ += ",Status='" & SqlStr(Mid(Trim(VELVATIX.getO(stkO, I, "Status")), 1, 2)) & "'"
                    If Mid(Trim(VELVATIX.getO(stkO, I, "Status")), 3, 10) > " " Then SQ += ",LaybyRef='" & SqlStr(Mid(Trim(VELVATIX.getO(stkO, I, "Status")), 3, 10)) & "'"
                    If Mid(Trim(VELVATIX.getO(stkO, I, "Status")), 13, 10) > " " Then SQ += ",LaybyOrd='" & SqlStr(Mid(Trim(VELVATIX.getO(stkO, I, "Status")), 13, 10)) & "'"
                    SQ += ",StockOrder = " & StockOrder
                    ' Existing lines are matched by UID, new ones by the STID and loop index used
                    ' in the insert above. SQL evaluates the Where against the row before the Set
                    ' is applied, so changing Lne to the line's own value in the same statement
                    ' still finds the inserted row.
                    If Val(VELVATIX.getO(stkO, I, "UID")) > 0 Then
                        SQ += " where UID =" & Val(VELVATIX.getO(stkO, I, "UID"))
                    Else
                        SQ += " where ID ='" & SqlStr(STID) & "' and Lne = " & I
                    End If
                    VELVATIX.putD(SQ)
                End If
            Next
            ' Reached only after every line in stkO has been processed.
            Return True
        Catch ex As Exception
            ' The message is left in VELVATIX.errorMessage for the caller, which only sees the
            ' False result.
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try


    End Function

End Class

' Builds one stock transaction row per POS sale line and keeps related serial-number and
' stock-location records up to date. TrnUpdate reads header values from row 1 of velvatixO and
' line values from stkO at the given row. It fills StkSet with the key, quantities, prices and tax
' according to QOIType, and can also add rows to the SerialNumbers table. addCsgn totals in-stock
' quantity across a part's consignment areas, and updateLcn adjusts the quantity held at one part,
' area and location. The code reads class-level recordsets such as Custset, Prodset and Infoset
' without moving them, so they must already be positioned on the right customer, product and info
' rows. Failures return False with the text in VELVATIX.errorMessage.
Imports System.Math

Partial Public Class UpdatePOS



    ''' <summary>
    ''' Writes one stock transaction row for the sale line at Row. Returns False and leaves the
    ''' message in VELVATIX.errorMessage on any failure. The prefix and fields used depend on QOIType: I,
    ''' O, Q or S.
    ''' </summary>
    Function TrnUpdate(ByVal Row As Integer, ByVal TransType As String, ByVal PartYN As Boolean) As Boolean
        Dim PartDesc, PartDisc, TaxCode As String
        Dim Product As Single
        Dim qty2 As Single
        Dim ProfitAmt, unitPrice, unitCost As Double
        Dim Positive As Integer
        Dim Nett, Salestax1 As Double
        Dim sngTaxPC As Single
        Dim ShipDate, SerialNo As String
        Dim MyDateTime As Date
        Dim I, iCounter, iLen As Integer
        Dim sngRetail As Double
        Dim SrlSet As DAO.Recordset
        Dim strASNo, chrASC As String
        Dim iSter As Integer
        Dim ProdKey As String

        Try
            ' Setup for record key
            Positive = 1
            ShipDate = VELVATIX.getO(velvatixO, 1, "ShipDate")

            ' A CREDIT header sets Positive to -1. That negates tax and profit for every type, and
            ' quantities only for types other than O and S. Nett is negated for every type except
            ' O.
            If VELVATIX.getO(velvatixO, 1, "txtINV") = "CREDIT" Then
                Positive = -1
            End If

            iCounter = Row
            ProdKey = VELVATIX.getO(stkO, iCounter, "Part")
            ' Set Real value variables
            TaxCode = VELVATIX.getO(stkO, iCounter, "TaxCode")
            PartDesc = VELVATIX.getO(stkO, iCounter, "Desc")
            PartDisc = VELVATIX.getO(stkO, iCounter, "Disc")

            ' Val turns blank or non-numeric text into 0, so a missing field gives zero rather
            ' than an error.
            Product = Val(VELVATIX.getO(stkO, iCounter, "Ord"))
            qty2 = Val(VELVATIX.getO(stkO, iCounter, "Supp"))
            unitCost = Val(VELVATIX.getO(stkO, iCounter, "UnitCost"))
            ProfitAmt = Val(VELVATIX.getO(stkO, iCounter, "Profit"))
            unitPrice = Val(VELVATIX.getO(stkO, iCounter, "Price"))
            sngRetail = Val(VELVATIX.getO(stkO, iCounter, "Retail"))

            sngRetail = Val(VELVATIX.getO(stkO, iCounter, "Retail"))
            Salestax1 = Val(VELVATIX.getO(stkO, iCounter, "SalesTax"))

            iCounter = Row

            '--- POS Version ----
            If VELVATIX.AddNewRec(StkSet) = False Then
                Throw New Exception("Error TrnUpdate " & VELVATIX.errorMessage)
            End If
            If QOIType = "I" Then
                StkSet!ID = "IE" & Trim(InvoiceNo)
                StkSet!InvNo = InvoiceNo

              '------
            ElseIf QOIType = "O" Then '--- "OTHER"
                StkSet!ShipDate = ShipDate
                StkSet!ID = "CO" & Trim(PackSlipNo)
                StkSet!PackSlip = PackSlipNo

                ' Set ship date if Order is a layby for layby line only
                If Recall <> "R" Then
                    If Val(Infoset!LayByWks & "") > 0.01 Then  'layby line
                        ' CDate throws on an unparseable ShipDate. Control then goes to the Catch
                        ' and the function returns False. Example: ShipDate 1 March with LayByWks
                        ' 4 stores 29 March.
                        MyDateTime = CDate(ShipDate)
                        If IsDate(MyDateTime) Then
                            MyDateTime = DateAdd("ww", Val(Infoset!LayByWks & ""), MyDateTime)
                            StkSet!ShipDate = MyDateTime
                        End If
                    End If
                End If

                ' Set status of layby field only if layby otherwise delivery status
                If Trim(Mid(VELVATIX.getO(stkO, iCounter, "Status"), 1, 2)) > "" Then
                    StkSet!Status = Mid(VELVATIX.getO(stkO, iCounter, "Status"), 1, 2)
                End If
                If Trim(Mid(VELVATIX.getO(stkO, iCounter, "Status"), 3, 10)) > "" Then
                    StkSet!LaybyRef = Mid(VELVATIX.getO(stkO, iCounter, "Status"), 3, 10)
                End If
                If Trim(Mid(VELVATIX.getO(stkO, iCounter, "Status"), 13, 10)) > "" Then
                    StkSet!LaybyOrd = Mid(VELVATIX.getO(stkO, iCounter, "Status"), 13, 10)
                End If
                '-----
            ElseIf QOIType = "Q" Then  '--- QUOTES -
                StkSet!ID = "QT" & Trim(QuoteNo)
                StkSet!PackSlip = PackSlipNo
                '------
            ElseIf QOIType = "S" Then  '--- SUSPEND -
                StkSet!ID = "CO" & Trim(PackSlipNo)
                StkSet!PackSlip = PackSlipNo
                StkSet!Suspended = True

                '------
            End If
            StkSet!TrnType = TransType
            StkSet!Lne = iCounter
            StkSet!Reference = VELVATIX.getO(velvatixO, 1, "CustCode")

            If Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")) > "" Then StkSet!OrderNo = VELVATIX.getO(velvatixO, 1, "OrderNo")

            ' DueDate always takes the unadjusted ShipDate, even when the layby branch moved
            ' StkSet!ShipDate forward.
            StkSet!DueDate = Trim(VELVATIX.getO(velvatixO, 1, "ShipDate"))
            '--- POS Version ----
            If TransType = "CO" Then

            End If
            '------

            StkSet!Part = ProdKey
            ' Left to the column's Size truncates text that is longer than the field, so the write
            ' does not fail.
            If PartDesc > "" Then StkSet!Desc = Trim(Left(PartDesc, StkSet!Desc.Size))
            If TaxCode > "" Then StkSet!TaxCode = Left(TaxCode, StkSet!TaxCode.Size)

            '----- POS ------
            If QOIType = "O" Then
                ' For O, ord holds the quantity still outstanding. Example: Ord 5 and Supp 2 store
                ' ord 3 with Supp and BkOrd 0.
                StkSet!ord = Product - qty2
                StkSet!Supp = 0
                StkSet!BkOrd = 0
            ElseIf QOIType = "S" Then
                StkSet!ord = Product
                StkSet!Supp = qty2
                StkSet!BkOrd = 0
            Else
                StkSet!ord = Product * Positive
                StkSet!Supp = qty2 * Positive
                StkSet!BkOrd = 0
            End If
            ' RefPrice keeps the higher of the retail price and the selling price.
            If sngRetail > unitPrice Then
                StkSet!RefPrice = sngRetail
            Else
                StkSet!RefPrice = unitPrice
            End If

            '------
            If PartDisc > "" Then StkSet!Disc = PartDisc
            StkSet!Price = unitPrice
            StkSet!InvPrice = unitPrice
            StkSet!TaxPrice = unitPrice

            '***** 17/12/2009 - POS ver and Back Office Ver *******

            If QOIType = "O" Then
                ' Nett is worked out unsigned here. Only the stored value for non-O types takes
                ' the sign, and the tax sums below use the unsigned value.
                Nett = (Product - qty2) * unitPrice
                StkSet!Nett = Nett
            Else
                Nett = qty2 * unitPrice
                StkSet!Nett = Nett * Positive
            End If
            '********************************
            StkSet!SalesTax = Salestax1 * Positive   'set sales tax
            StkSet!GST = Salestax1 * Positive     'set sales tax

            '-----------------------------------------
            If GSTIncPrice = False Then
                ' When prices exclude tax, the pre-tax unit price is (Nett - SalesTax) / supplied
                ' qty. A zero supplied qty falls back to removing PrimaryGSTRate from the unit
                ' price. Example: rate 15, price 115 gives 100.
                If qty2 <> 0 Then
                    sngTaxPC = Taxpc(TaxCode)
                    StkSet!PreTaxPrice = (Nett - Salestax1) / qty2
                Else
                    StkSet!PreTaxPrice = unitPrice / ((PrimaryGSTRate + 100) / 100)
                End If
            Else
                StkSet!PreTaxPrice = unitPrice

                If Custset!GSTExempt = False Then
                    If qty2 <> 0 Then
                        sngTaxPC = Taxpc(TaxCode)
                        ' The tax is extracted from a tax-inclusive Nett. Example: Nett 230 at 15%
                        ' gives 230 / 1.15 = 200, so tax is 30, and with qty2 of 2 PreTaxPrice is
                        ' 100. This overwrites the line's own SalesTax value.
                        Salestax1 = Nett - (Nett / ((100 + sngTaxPC) / 100))
                        StkSet!PreTaxPrice = (Nett - Salestax1) / qty2
                    Else
                        StkSet!PreTaxPrice = unitPrice / ((PrimaryGSTRate + 100) / 100)
                    End If
                    StkSet!GST = Salestax1 * Positive
                    StkSet!SalesTax = Salestax1 * Positive
                End If
            End If
            ' For an exempt customer GST is zeroed, but SalesTax keeps whatever was set above.
            If Custset!GSTExempt = True Then StkSet!GST = 0

            StkSet!Cost = unitCost
            StkSet!Profit = ProfitAmt * Positive



            '--- POS Version ----
            '' Now set the Salesman
            iLen = InStr(VELVATIX.getO(velvatixO, 1, "SPList"), " -")
            ' The salesman is the text of SPList up to and including the space before " -".
            ' Example: "AB - xyz" has the match at position 3, giving "AB ".
            If iLen > 0 Then
                StkSet!Salesman = Left(VELVATIX.getO(velvatixO, 1, "SPList"), iLen)
            End If
            '------

            If Trim(VELVATIX.getO(stkO, iCounter, "Location")) > "" Then StkSet!Location = Left(VELVATIX.getO(stkO, iCounter, "Location"), 10)

            ' The Reference field fills SerialNo first. A non-blank SerialNo field below replaces
            ' it.
            If Trim(VELVATIX.getO(stkO, iCounter, "Reference")) > "" Then StkSet!SerialNo = Left(VELVATIX.getO(stkO, iCounter, "Reference"), StkSet!SerialNo.Size)

            SerialNo = Trim(VELVATIX.getO(stkO, iCounter, "SerialNo"))
            If SerialNo > "" Then

                '**************ADDED 13/8/2010******************
                I = InStr(SerialNo, ",")
                iLen = SerialNo.Length

                ' With several comma-separated serials, SerialNo holds the first plus "+".
                ' Example: "A1,B2" stores "A1+", while SerialNumbers keeps the full list.
                If I > 0 Then
                    StkSet!SerialNo = Left(Mid(SerialNo, 1, I - 1) & "+", StkSet!SerialNo.Size)
                Else
                    StkSet!SerialNo = Left(SerialNo, StkSet!SerialNo.Size)
                End If
                StkSet!SerialNumbers = Left(SerialNo, StkSet!SerialNumbers.Size)

                If Businfoset!TrackSerialNumbers = True Then

                    SrlSet = Pbsdb.OpenRecordset("SerialNumbers")

                    strASNo = ""
                    I = 0
                    For iSter = 1 To iLen
                        chrASC = Mid(SerialNo, iSter, 1)
                        If chrASC = "," Or iSter = iLen Then
                            If iSter = iLen Then strASNo = strASNo + chrASC
                            I = I + 1
                            VELVATIX.AddNewRec(SrlSet)
                            SrlSet!SerialNumber = strASNo
                            SrlSet!Part = Trim(VELVATIX.getO(stkO, iCounter, "Part"))
                            SrlSet!CustCode = VELVATIX.getO(velvatixO, 1, "CustCode")
                            SrlSet!SaleDate = VELVATIX.getO(velvatixO, 1, "ShipDate")
                            SrlSet!Reference = VELVATIX.getO(velvatixO, 1, "OrderNo")
                            SrlSet!SaleInvoice = Trim(InvoiceNo)
                            VELVATIX.UpdateRec(SrlSet)
                            strASNo = ""
                        Else
                            strASNo = strASNo + chrASC
                        End If
                    Next iSter
                    SrlSet.Close()
                End If
            End If

            StkSet!Fob = Val(VELVATIX.getO(stkO, iCounter, "Fob"))

            '--- POS Version ----
            StkSet!Hour = Hour(Now)

            StkSet!Promoline = PromoLine
            StkSet!DutyRate = Val(VELVATIX.getO(stkO, iCounter, "Duty"))
            If VELVATIXUser > "" Then StkSet!UserID = Left(VELVATIXUser, StkSet!Userid.Size)

            If Trim(VELVATIX.getO(stkO, iCounter, "PackSlip")) > "" Then StkSet!RefNote = Left(Trim(VELVATIX.getO(stkO, iCounter, "PackSlip")), StkSet!RefNote.Size)

            '------
            If PartYN = True Then '-------------
                If Trim(Prodset!GrpCode & "") > "" Then StkSet!GrpCode = Left(Trim(Prodset!GrpCode & ""), StkSet!GrpCode.Size)

                If Trim(Prodset!SubGroup & "") > "" Then StkSet!SubGroup = Left(Trim(Prodset!SubGroup & ""), StkSet!SubGroup.Size)

                ' WHQty is taken from the class field CsgnQty as it stands when this runs.
                StkSet!Instkqty = Val(Prodset!Instkqty & "")
                StkSet!WHQty = CsgnQty
                ' This replaces the TaxCode written earlier from the sale line with the first
                ' character of the product's tax code. TaxPerc comes from that same product code.
                StkSet!TaxCode = Left(Prodset!TaxCode & "", 1)
                StkSet!TaxPerc = Taxpc(Prodset!TaxCode & "")

                '--- POS Version ----
                If UCase(Trim(Pbsinfoset!IndustryStyle & "")) = "TILE" Then

                    If Trim(Prodset!UnitSale & "") > "" Then StkSet!PackSize = Left(Prodset!UnitSale & "", StkSet!PackSize.Size)

                    If Trim(Prodset!Codefield & "") > "" Then StkSet!AltPart = Left(Prodset!Codefield & "", StkSet!AltPart.Size)
                    If Trim(VELVATIX.getO(stkO, iCounter, "PalletQty")) > "" Then StkSet!PalletQty = Left(Trim(VELVATIX.getO(stkO, iCounter, "PalletQty")), StkSet!PalletQty.Size)
                    If Trim(VELVATIX.getO(stkO, iCounter, "BoxQty")) > "" Then StkSet!BoxQty = Left(Trim(VELVATIX.getO(stkO, iCounter, "BoxQty")), StkSet!BoxQty.Size)
                    If Trim(VELVATIX.getO(stkO, iCounter, "PieceQty")) > "" Then StkSet!PieceQty = Left(Trim(VELVATIX.getO(stkO, iCounter, "PieceQty")), StkSet!PieceQty.Size)

                End If
                '------

            End If '--------
            StkSet!BatchNo = recBatchNo
            If CsgnIE > "" Then StkSet!FromArea = CsgnIE
            If Trim(VELVATIX.getO(velvatixO, 1, "CurrentDept")) > "" Then StkSet!DeptCode = Trim(VELVATIX.getO(velvatixO, 1, "CurrentDept"))
            StkSet!EnteredFrom = "POS"
            StkSet!PartsLabour = "P"
            ' StockOrder is True only when the header value evaluates to exactly 1. Blank or any
            ' other value gives False.
            If Val(VELVATIX.getO(velvatixO, 1, "StockOrder")) = 1 Then
                StkSet!StockOrder = True
            Else
                StkSet!StockOrder = False
            End If

            '-------- End of POS Version ----------------

            Items = Items + 1

            ' The row is saved only here. Any exception before this point returns False, and the
            ' row is not saved.
            If VELVATIX.UpdateRec(StkSet) = False Then
                Throw New Exception("Error StkUpdate " & VELVATIX.errorMessage)
            End If

            TrnUpdate = True

        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            TrnUpdate = False
        End Try
    End Function

    Function addCsgn(ByVal CGPart As String) As Single
        Dim csgnSet As DAO.Recordset
        Dim Qty, pcQty As Single
        ' This sums InStkQty over ProdCsgn rows for the part, skipping areas that match the Like
        ' pattern '*%*'. Single quotes in the part are doubled so they stay inside the SQL string
        ' literal.
        csgnSet = Pbsdb.CreateSnapshot("Select * from ProdCsgn where Part='" & Replace(CGPart & "", "'", "''") & "' and Area Not Like " & "'*%*' ")
        Qty = 0
        pcQty = 0
        ' No matching rows returns 0. A null InStkQty becomes "" and then 0 through Val.
        If csgnSet.RecordCount > 0 Then
            csgnSet.MoveFirst()
            Do While (csgnSet.EOF = False)
                pcQty = pcQty + Val(csgnSet!InStkQty & "")
                csgnSet.MoveNext()
            Loop
        End If
        addCsgn = pcQty
    End Function


    Function updateLcn(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        Dim varLcn As DAO.Recordset
        Try
            ' A blank location counts as success and writes nothing.
            If Trim(lcn) = "" Then
                updateLcn = True : Exit Function
            End If

            varLcn = Pbsdb.OpenRecordset("ProdLcn")
            varLcn.Index = "Part"
            ' The "Part" index is searched on part, area and location together. A miss creates a
            ' new row with those three keys set, and a hit edits the existing row.
            varLcn.Seek("=", Part, Area, lcn)
            If varLcn.NoMatch = False Then
                If VELVATIX.EditRec(varLcn) = False Then Throw New Exception("Error UpdateLcn " & VELVATIX.errorMessage)
            Else
                If VELVATIX.AddNewRec(varLcn) = False Then Throw New Exception("Error UpdateLcn " & VELVATIX.errorMessage)
                varLcn!Part = Part
                varLcn!CsgnArea = Area
                varLcn!Location = lcn

            End If
            ' qty is added to the stored quantity, so a negative qty reduces stock. Example: 10 in
            ' stock and qty -3 leaves 7, and a new row starts from 0.
            varLcn!InStkQty = Val(varLcn!InStkQty & "") + qty
            varLcn!lastupdated = Now
            If VELVATIX.UpdateRec(varLcn) = False Then Throw New Exception("Error UpdateLcn " & VELVATIX.errorMessage)
            updateLcn = True

        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            updateLcn = False
        End Try
    End Function
End Class

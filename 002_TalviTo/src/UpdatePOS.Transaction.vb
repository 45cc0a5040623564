' Builds and saves one sales header row from the current point-of-sale transaction. It reads
' header values from row 1 of velvatixO, line items from stkO, and class-level totals such as
' Total, SubTotal, SalesTax, Freight, InvPaid, COGS and InvProfit. The info recordsets Custset,
' InfoSet, Pbsinfoset and Businfoset also feed it, so the caller needs all of these populated
' first. The row is opened with VELVATIX.AddNewRec, filled field by field, then committed with
' VELVATIX.UpdateRec. Freight, InvPaid and Paymethod are class fields written back during the
' build, so later code sees the adjusted values.
Partial Public Class UpdatePOS


    ''' <summary>
    ''' Adds one header record for the current transaction. Returns True once it is saved. Any
    ''' failure returns False with the reason left in VELVATIX.errorMessage instead of raising.
    ''' </summary>
    Private Function Pbsupdate() As Boolean
        Dim DepositPayment, DepositPaid, PaidBalance As Double
        Dim i As Integer
        Dim TotalCost, ordertot As Double
        Dim ItemLabour, POSLabour, PrepayInc, priorPayments, TotalPayments As Double
        Dim linecode As Integer
        Dim nd1, Nd2, Nd3, nd4, nd5, nd6, nd7, nd8 As Double
        Dim LineTaxCode As String
        Dim LineTotal As Double
        Dim dte As Date
        Try
            nd1 = 0.0
            Nd2 = 0.0
            Nd3 = 0.0
            nd4 = 0.0
            nd5 = 0.0
            nd6 = 0.0
            nd7 = 0.0
            nd8 = 0.0

            ' linecode is a sign multiplier. Most money fields below are multiplied by it, so a
            ' CREDIT stores a subtotal of 100 as -100.
            linecode = 1
            If Trim(VELVATIX.getO(velvatixO, 1, "txtINV")) = "CREDIT" Then
                linecode = -1
            End If

            ' The seek leaves Custset positioned on this customer. Later reads of address, terms,
            ' GSTExempt, ABN and CommRate all depend on that position, so this lookup has to come
            ' before them.
            Custset.Seek("=", Trim(VELVATIX.getO(velvatixO, 1, "CustCode")))
            If Custset.NoMatch = True Then
                Throw New Exception("Customer Not Found.")
            End If

            PrepayInc = Val(VELVATIX.getO(velvatixO, 1, "PrepayApplied"))
            priorPayments = Val(VELVATIX.getO(velvatixO, 1, "PriorPayments"))
            TotalPayments = Val(VELVATIX.getO(velvatixO, 1, "PrePayments"))
            DepositPaid = Val(VELVATIX.getO(velvatixO, 1, "DepositPayment"))
            DepositPayment = Val(VELVATIX.getO(velvatixO, 1, "Deposit"))


            ' POSLabour takes the PackLabour entry and ItemLabour takes the POSLabour entry. Both
            ' are later subtracted from profit, TaxA and the parts figure.
            POSLabour = Val(VELVATIX.getO(velvatixO, 1, "PackLabour"))
            ItemLabour = Val(VELVATIX.getO(velvatixO, 1, "POSLabour"))
            ordertot = Val(VELVATIX.getO(velvatixO, 1, "OrderTotal"))

            ' Item rows start at index 1, matching the header row at index 1, so element 0 of stkO
            ' is never read.
            For i = 1 To stkO.Length - 1
                LineTaxCode = Trim(VELVATIX.getO(stkO, i, "TaxCode"))
                ' Nett is converted implicitly from text, unlike the Val calls elsewhere. A blank
                ' or non-numeric value raises here and ends in the Catch with False.
                LineTotal = Trim(VELVATIX.getO(stkO, i, "Nett"))

                ' An empty, out-of-range or multi-character code is counted under G.
                If LineTaxCode < "A" Or LineTaxCode > "H" Or Len(LineTaxCode) > 1 Then LineTaxCode = "G"
                If LineTaxCode = "A" Then nd1 = nd1 + LineTotal
                If LineTaxCode = "B" Then Nd2 = Nd2 + LineTotal
                If LineTaxCode = "C" Then Nd3 = Nd3 + LineTotal
                If LineTaxCode = "D" Then nd4 = nd4 + LineTotal
                If LineTaxCode = "E" Then nd5 = nd5 + LineTotal
                If LineTaxCode = "F" Then nd6 = nd6 + LineTotal
                If LineTaxCode = "G" Then nd7 = nd7 + LineTotal
                If LineTaxCode = "H" Then nd8 = nd8 + LineTotal
            Next
            ' An EXEMPT tax number moves the whole transaction Total into the F bucket and clears
            ' every other bucket. This discards the per-line split from the loop above.
            If Trim(VELVATIX.getO(velvatixO, 1, "TaxNumber")) = "EXEMPT" Then
                nd6 = Val(Total)
                nd1 = 0.0
                Nd2 = 0.0
                Nd3 = 0.0
                nd4 = 0.0
                nd5 = 0.0
                nd7 = 0.0
                nd8 = 0.0
            End If

            ' AddNewRec opens the new row that every following field assignment writes into.
            ' Nothing is stored until UpdateRec at the end.
            If VELVATIX.AddNewRec(VelvatixSet) = False Then
                Throw New Exception("Error VELVATIXUpdate " + VELVATIX.errorMessage)
            End If
            ' Text values are cut with Left to the column's declared Size, so an over-long entry
            ' is shortened rather than passed whole to the recordset.
            VelvatixSet.Fields("CustCode").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "CustCode")), VelvatixSet.Fields("CustCode").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "BillTo")) > "" Then VelvatixSet.Fields("BillTo").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "BillTo")), VelvatixSet.Fields("BillTo").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Name")) > "" Then
                VelvatixSet.Fields("Name").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Name")), VelvatixSet.Fields("Name").Size)
            End If

            If Trim(Custset.Fields("Address1").Value & "") > "" Then VelvatixSet.Fields("Address1").Value = Left(Trim(Custset.Fields("Address1").Value & ""), VelvatixSet.Fields("Address1").Size)
            If Trim(Custset.Fields("Address2").Value & "") > "" Then VelvatixSet.Fields("Address2").Value = Left(Trim(Custset.Fields("Address2").Value & ""), VelvatixSet.Fields("Address2").Size)
            ' Address3 combines the customer's third address line and postcode separated by two
            ' spaces. It is cut to the column width, then trimmed.
            If Trim(Custset.Fields("Address1").Value & "") > "" Then VelvatixSet.Fields("Address3").Value = Trim(Left(Custset.Fields("Address3").Value & "" & "  " & Trim(Custset.Fields("PCode").Value & ""), VelvatixSet.Fields("Address3").Size))
            If Trim(VELVATIX.getO(velvatixO, 1, "DelNme")) > "" Then VelvatixSet.Fields("DelNme").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "DelNme")), VelvatixSet.Fields("DelNme").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "DelAd1")) > "" Then VelvatixSet.Fields("DelAd1").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "DelAd1")), VelvatixSet.Fields("DelAd1").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "DelAd2")) > "" Then VelvatixSet.Fields("DelAd2").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "DelAd2")), VelvatixSet.Fields("DelAd2").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "DelAd3")) > "" Then VelvatixSet.Fields("DelAd3").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "DelAd3")), VelvatixSet.Fields("DelAd3").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Reference")) > "" Then VelvatixSet.Fields("Reference").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Reference")), VelvatixSet.Fields("Reference").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")) > "" Then VelvatixSet.Fields("OrderNo").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")), VelvatixSet.Fields("OrderNo").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Ship")) > "" Then VelvatixSet.Fields("Ship").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Ship")), VelvatixSet.Fields("Ship").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "ShipDate")) > "" Then VelvatixSet.Fields("ShipDate").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "ShipDate")), VelvatixSet.Fields("ShipDate").Size)
            If Trim(Custset.Fields("Terms").Value & "") > "" Then VelvatixSet.Fields("Note1").Value = Left(Custset.Fields("Terms").Value & "", VelvatixSet.Fields("Note1").Size)
            If Trim(Custset.Fields("Terms").Value & "") > "" Then VelvatixSet.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", VelvatixSet.Fields("Terms").Size)

            ' Only the first character of PmtType is used. Val gives 0 for a blank or non-digit,
            ' and 0 matches no case below, so RefNote stays unset.
            Paymethod = Val(Left(Trim(VELVATIX.getO(velvatixO, 1, "PmtType")), 1))
            If Paymethod = 9 Then VelvatixSet.Fields("RefNote").Value = "Account"
            If Paymethod = 8 Then VelvatixSet.Fields("RefNote").Value = "Cheque"
            If Paymethod = 1 Then VelvatixSet.Fields("RefNote").Value = "Cash"
            If Paymethod = 7 Then VelvatixSet.Fields("RefNote").Value = "Direct"
            If Paymethod > 1 And Paymethod < 7 Then VelvatixSet.Fields("RefNote").Value = "Card"

            ' COD is tested after the payment method, so a customer whose Terms or RptCode
            ' contains COD or C.O.D. gets RefNote "COD" whatever method was chosen.
            If InStr(Custset.Fields("Terms").Value & "", "COD") > 0 Or InStr(Custset.Fields("Terms").Value & "", "C.O.D.") > 0 Or (InStr(Custset.Fields("RptCode").Value & "", "COD") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "C.O.D.") > 0) Then
                VelvatixSet.Fields("RefNote").Value = "COD"
            End If

            If QOIType = "I" Then
                VelvatixSet.Fields("ID").Value = "IE" & Trim(InvoiceNo)
                VelvatixSet.Fields("Invno").Value = InvoiceNo
                VelvatixSet.Fields("TrnType").Value = "IE"
            ElseIf QOIType = "O" Then
                VelvatixSet.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                VelvatixSet.Fields("PackSlip").Value = PackSlipNo
                VelvatixSet.Fields("TrnType").Value = "CO"
                If Trim(VELVATIX.getO(velvatixO, 1, "ShipDate")) > "" Then VelvatixSet.Fields("ShipDate").Value = Trim(VELVATIX.getO(velvatixO, 1, "ShipDate"))
                ' When the shop sets a positive lay-by period, the ship date is pushed forward by
                ' that many weeks. For example, LayByWks 4 moves it 28 days later. DueDate below
                ' still takes the unshifted ship date.
                If Val(InfoSet.Fields("LayByWks").Value & "") > 0.01 And IsDate(Trim(VELVATIX.getO(velvatixO, 1, "ShipDate"))) Then
                    dte = Trim(VELVATIX.getO(velvatixO, 1, "ShipDate"))
                    If IsDate(dte) Then
                        dte = DateAdd("ww", Val(InfoSet.Fields("LayByWks").Value & ""), dte)
                        VelvatixSet.Fields("ShipDate").Value = dte
                    End If

                End If

            ElseIf QOIType = "Q" Then
                VelvatixSet.Fields("ID").Value = "QT" & Trim(QuoteNo)
                VelvatixSet.Fields("PackSlip").Value = QuoteNo
                VelvatixSet.Fields("TrnType").Value = "QT"
            ElseIf QOIType = "S" Then
                VelvatixSet.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                VelvatixSet.Fields("PackSlip").Value = PackSlipNo
                VelvatixSet.Fields("TrnType").Value = "CO"
                VelvatixSet.Fields("Suspended").Value = True
            End If
            ' Orders take Total straight from OrderTotal and are not signed by linecode. The other
            ' types derive Total from the class totals and sign it.
            If QOIType = "O" Then
                VelvatixSet.Fields("Total").Value = Val(VELVATIX.getO(velvatixO, 1, "OrderTotal"))
                VelvatixSet.Fields("SalesTax").Value = Val(SalesTax)
                VelvatixSet.Fields("GST").Value = Val(SalesTax)
                Freight = Val(Freight)
                ' When freight is entered GST-inclusive for a non-exempt customer, the tax is
                ' taken out. At a PrimaryGSTRate of 15, freight 23 becomes 23 / 1.15 = 20.
                If Businfoset.Fields("POSFreightincGST").Value = True And Pbsinfoset.Fields("GstIncPrice").Value = True And Custset.Fields("GSTExempt").Value = False And Val(Freight) > 0 Then
                    Freight = Val(Freight) / ((100 + PrimaryGSTRate) / 100)
                End If
                VelvatixSet.Fields("Freight").Value = Val(Freight)
                ' Paid is earlier payments plus the deposit, less any prepayment being applied.
                ' For example, prior 50, deposit 30 and prepay 20 give 60.
                If PrepayInc > 0 Then
                    VelvatixSet.Fields("Paid").Value = priorPayments + DepositPaid - PrepayInc
                Else
                    VelvatixSet.Fields("Paid").Value = priorPayments + DepositPaid
                End If
                ' A negative deposit against a positive order total replaces Paid with the amount
                ' by which the deposit exceeds that total, never below zero. A deposit of -150 on
                ' 100 gives 50, and -80 on 100 gives 0.
                If Val(SubTotal) + Val(SalesTax) > 0 And Val(DepositPayment) < 0 Then
                    PaidBalance = (-Val(DepositPayment)) - (Val(SubTotal) + Val(SalesTax))
                    If PaidBalance < 0 Then PaidBalance = 0
                    VelvatixSet.Fields("Paid").Value = PaidBalance
                End If
                ' Unpaid is read back from the Paid field just set, so it reflects whichever Paid
                ' rule applied above.
                VelvatixSet.Fields("Unpaid").Value = Val(ordertot) - Val(VelvatixSet.Fields("Paid").Value & "")
            Else
                VelvatixSet.Fields("Subtotal").Value = Val(SubTotal) * linecode
                VelvatixSet.Fields("Rounding").Value = Val(VELVATIX.getO(velvatixO, 1, "Rounding")) * linecode
                VelvatixSet.Fields("SalesTax").Value = Val(SalesTax) * linecode
                VelvatixSet.Fields("GST").Value = Val(SalesTax) * linecode
                Freight = Val(Freight) * linecode
                ' Unlike the order branch, this test has no positive-freight condition. Zero
                ' freight still divides to zero, and credit freight stays negative.
                If Businfoset.Fields("POSFreightincGST").Value = True And Pbsinfoset.Fields("GstIncPrice").Value = True And Custset.Fields("GSTExempt").Value = False Then
                    Freight = Val(Freight) / ((100 + PrimaryGSTRate) / 100)
                End If
                VelvatixSet.Fields("Freight").Value = Val(Freight)
                ' An applied prepayment becomes both the stored Total and InvPaid, unsigned.
                ' Otherwise Total is the sale less the deposit, signed. For example, Total 200
                ' with deposit 50 on a credit stores -150.
                If PrepayInc > 0 Then
                    VelvatixSet.Fields("Total").Value = PrepayInc
                    InvPaid = PrepayInc
                Else
                    VelvatixSet.Fields("Total").Value = (Val(Total) - Val(DepositPayment)) * linecode
                End If
                VelvatixSet.Fields("PmtMethod").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "PmtType")), 1)
                ' Drawer, bank, branch and bank reference are stored only for payment type 8.
                ' BankReference then overwrites the Reference set earlier.
                If Left(Trim(VELVATIX.getO(velvatixO, 1, "PmtType")), 1) = "8" Then 'a cheque
                    If Trim(VELVATIX.getO(velvatixO, 1, "Drawer")) > "" Then VelvatixSet.Fields("Drawer").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Drawer")), VelvatixSet.Fields("Drawer").Size)
                    If Trim(VELVATIX.getO(velvatixO, 1, "Bank")) > "" Then VelvatixSet.Fields("Bank").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Bank")), VelvatixSet.Fields("Bank").Size)
                    If Trim(VELVATIX.getO(velvatixO, 1, "Branch")) > "" Then VelvatixSet.Fields("Branch").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Branch")), VelvatixSet.Fields("Branch").Size)
                    If Trim(VELVATIX.getO(velvatixO, 1, "BankReference")) > "" Then VelvatixSet.Fields("Reference").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "BankReference")), VelvatixSet.Fields("Reference").Size)
                End If
                VelvatixSet.Fields("Received").Value = InvPaid * linecode
                VelvatixSet.Fields("Paid").Value = InvPaid * linecode
                ' Unpaid subtracts the signed InvPaid from the stored Total. For example, Total
                ' 150 and InvPaid 100 leave 50.
                VelvatixSet.Fields("Unpaid").Value = (Val(VelvatixSet.Fields("Total").Value & "") - (InvPaid * linecode))
            End If
            Dim Spnpos As Integer
            ' The salesperson is the SPList text up to and including the space before " -". "JS -
            ' John" gives "JS ". An AuthCode later in this method replaces it.
            Spnpos = InStr(Trim(VELVATIX.getO(velvatixO, 1, "SPList")), " -")
            If Spnpos > 0 Then VelvatixSet.Fields("SalesMan").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "SPList")), Spnpos)
            VelvatixSet.Fields("Date").Value = VelvatixDate
            VelvatixSet.Fields("DueDate").Value = Trim(VELVATIX.getO(velvatixO, 1, "ShipDate"))
            ' Only ItemLabour has GST removed here, while POSLabour is subtracted as entered. The
            ' whole result is then signed by linecode.
            VelvatixSet.Fields("Profit").Value = (InvProfit - POSLabour - ItemLabour / ((100 + PrimaryGSTRate) / 100) - TotalPayments) * linecode
            VelvatixSet.Fields("COGS").Value = COGS * linecode
            VelvatixSet.Fields("NSCOGS").Value = NSCOGS * linecode
            ' TaxA is computed from Total less both labour amounts and TotalPayments. The other
            ' seven buckets come from the per-line sums.
            VelvatixSet.Fields("TaxA").Value = (Val(Total) - POSLabour - ItemLabour - TotalPayments) * linecode
            VelvatixSet.Fields("TaxB").Value = Nd2 * linecode
            VelvatixSet.Fields("TaxC").Value = Nd3 * linecode
            VelvatixSet.Fields("TaxD").Value = nd4 * linecode
            VelvatixSet.Fields("TaxE").Value = nd5 * linecode
            VelvatixSet.Fields("TaxF").Value = nd6 * linecode
            VelvatixSet.Fields("TaxG").Value = nd7 * linecode
            VelvatixSet.Fields("TaxH").Value = nd8 * linecode

            If PrepayInc > 0 Then
                VelvatixSet.Fields("PriorPayments").Value = PrepayInc
            Else
                VelvatixSet.Fields("PriorPayments").Value = priorPayments * linecode
            End If
            VelvatixSet.Fields("Tendered").Value = (Val(Tendered)) * linecode
            VelvatixSet.Fields("Change").Value = (Val(Change)) * linecode
            TotalCost = (Val(VelvatixSet.Fields("Total").Value & "") - Val(VelvatixSet.Fields("Paid").Value & "")) * linecode
            VelvatixSet.Fields("Batchno").Value = recBatchNo
            ' Labour is stored net of GST. With POSLabour 30, ItemLabour 85 and a rate of 15, it
            ' is 115 / 1.15 = 100.
            VelvatixSet.Fields("Labour").Value = (POSLabour + ItemLabour) / ((100 + PrimaryGSTRate) / 100) * linecode
            ' Parts reads back the Labour field just stored. SubTotal 300, Labour 100 and no
            ' payments give 200.
            VelvatixSet.Fields("Parts").Value = (Val(SubTotal) - Val(VelvatixSet.Fields("Labour").Value & "") - TotalPayments) * linecode
            ' Only the POSPD industry style stores TotalPayments as Prepayments. Every other style
            ' uses the applied prepayment or the signed prior payments.
            If UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) <> "POSPD" Then
                If PrepayInc > 0 Then
                    VelvatixSet.Fields("Prepayments").Value = PrepayInc
                Else
                    VelvatixSet.Fields("Prepayments").Value = priorPayments * linecode
                End If
            Else
                VelvatixSet.Fields("Prepayments").Value = TotalPayments
            End If
            ' The assignment further down replaces this value with InfoSet's ShiftNo plus one, and
            ' that later value is the one saved.
            VelvatixSet.Fields("ShiftNo").Value = Val(VELVATIX.getO(velvatixO, 1, "Shift"))
            VelvatixSet.Fields("Period").Value = InfoSet.Fields("PeriodNo").Value & ""
            VelvatixSet.Fields("Year").Value = InfoSet.Fields("YearNo").Value & ""

            VelvatixSet.Fields("Items").Value = Items
            If Trim(VELVATIX.getO(velvatixO, 1, "GLCode")) > "" Then VelvatixSet.Fields("GLCode").Value = Trim(VELVATIX.getO(velvatixO, 1, "GLCode"))
            If Trim(VELVATIX.getO(velvatixO, 1, "DeptCode")) > "" Then VelvatixSet.Fields("DeptCode").Value = Trim(VELVATIX.getO(velvatixO, 1, "CurrentDept"))

            VelvatixSet.Fields("VelvatixTime").Value = Now
            If CsgnIE > "" Then
                VelvatixSet.Fields("Area").Value = CsgnIE
            End If
            If VELVATIXUser > "" Then
                VelvatixSet.Fields("UserID").Value = Left(VELVATIXUser & "", VelvatixSet.Fields("UserId").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "COUserID")) > "" Then
                VelvatixSet.Fields("OrderUserID").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "COUserID")), VelvatixSet.Fields("OrderUserID").Size)
            End If
            ' GLStatus is only stamped when sales are set to post to the general ledger. Otherwise
            ' the field keeps the recordset's default.
            If Pbsinfoset.Fields("GLSalesYN").Value = True Then
                VelvatixSet.Fields("GLStatus").Value = "VELVATIX"
            End If
            VelvatixSet.Fields("EnteredFrom").Value = "POS"

            If Trim(Custset.Fields("ABN").Value & "") > "" Then
                VelvatixSet.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", VelvatixSet.Fields("ABN").Size))
            End If
            VelvatixSet.Fields("ShiftNo").Value = Val(InfoSet.Fields("ShiftNo").Value & "") + 1
            ' Credits are also marked with status C, in addition to their negated amounts.
            If linecode = -1 Then
                VelvatixSet.Fields("Status").Value = "C"
            End If
            VelvatixSet.Fields("CommRate").Value = Val(Custset.Fields("Commrate").Value & "")
            If Trim(VELVATIX.getO(velvatixO, 1, "AuthCode")) > "" Then VelvatixSet.Fields("SalesMan").Value = Trim(VELVATIX.getO(velvatixO, 1, "AuthCode"))
            ' UpdateRec commits the row. Its failure is turned into an exception, so both the
            ' AddNewRec and UpdateRec errors reach the Catch prefixed with "Error VELVATIXUpdate".
            If VELVATIX.UpdateRec(VelvatixSet) = False Then
                Throw New Exception("Error VELVATIXUpdate " + VELVATIX.errorMessage)
            End If

            Pbsupdate = True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Pbsupdate = False
        End Try
    End Function

End Class

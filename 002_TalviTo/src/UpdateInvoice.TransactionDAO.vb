' Writes one transaction row into VelvatixSet for the current invoice, credit, transfer or
' consignment, building it from the header values in velvatixO, the line values in stkO, the
' customer row in Custset, the settings in Pbsinfoset and Infoset, and many class members. Line
' net amounts are first summed per tax code, then the row is filled field by field, and later
' writes deliberately override earlier ones. For a credit with an ApplyInvoiceNo, it then moves
' the credit amount onto the invoice it is applied to and writes matching InvPmt rows. When Recall
' is "R", VelvatixSet must already be positioned on the row to edit before the call. The result is
' True on success, or False with the reason left in VELVATIX.errorMessage.
Partial Public Class UpdateInvoice
    ''' <summary>
    ''' Every step runs inside one Try. Any exception, including those thrown when a VELVATIX record
    ''' call fails, ends the method at the Catch, so the steps after the failing one are skipped.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean
        Try
            Dim i As Integer, sngAP As Double
            Dim TotalA As Double = 0, TotalB As Double = 0, TotalC As Double = 0, TotalD As Double = 0, TotalE As Double = 0, TotalF As Double = 0, TotalG As Double = 0, TotalH As Double = 0
            Dim tx As String, tf As Integer = 1
            ' tf is the sign for every money field written below. Credits ("C") are stored
            ' negative, so a Total of "50" is saved as -50. All other types are stored as entered.
            If InvType = "C" Then tf = -1
            ' The loop starts at 1, so entry 0 of stkO is never read. An stkO of length 1
            ' contributes no lines, and all eight buckets stay 0.
            For i = 1 To stkO.Length - 1
                tx = Trim(VELVATIX.getO(stkO, i, "TaxCode"))
                ' CType throws on a blank or non-numeric Nett, which aborts the whole update
                ' through the Catch rather than counting the line as zero.
                sngAP = CType(Trim(VELVATIX.getO(stkO, i, "Nett")), Double)
                ' Blank codes, codes sorting outside A..H and longer codes are counted under G.
                If (tx < "A") Or (tx > "H") Or Len(tx) > 1 Then tx = "G"
                ' Each line lands in exactly one bucket. For example, lines A 10, B 5 and blank 3
                ' give TotalA 10, TotalB 5 and TotalG 3.
                If (tx = "A") Then TotalA = TotalA + sngAP
                If (tx = "B") Then TotalB = TotalB + sngAP
                If (tx = "C") Then TotalC = TotalC + sngAP
                If (tx = "D") Then TotalD = TotalD + sngAP
                If (tx = "E") Then TotalE = TotalE + sngAP
                If (tx = "F") Then TotalF = TotalF + sngAP
                If (tx = "G") Then TotalG = TotalG + sngAP
                If (tx = "H") Then TotalH = TotalH + sngAP
            Next
            ' An exempt customer discards the per-line split: the whole of Total is reported under
            ' F, and every other bucket is zeroed.
            If Trim(VELVATIX.getO(velvatixO, 1, "TaxNumber")) = "EXEMPT" Then
                TotalF = Val(Total)
                TotalA = 0
                TotalB = 0
                TotalC = 0
                TotalD = 0
                TotalE = 0
                TotalG = 0
                TotalH = 0
            End If

            ' rsTran is only used by the credit-application block at the end.
            Dim rsTran As DAO.Recordset
            ' "R" edits the current row of VelvatixSet. Anything else adds a new row.
            If (Recall = "R") Then
                If VELVATIX.EditRec(VelvatixSet) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
            Else
                If VELVATIX.AddNewRec(VelvatixSet) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
            End If

            ' CustCode is always written, cut to the column size. The fields that follow are only
            ' overwritten when the new value is non-blank, so an edited row keeps its old value
            ' where the new one is blank.
            VelvatixSet.Fields("CustCode").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "CustCode")), VelvatixSet.Fields("CustCode").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "BillTo")) > "" Then
                VelvatixSet.Fields("BillTo").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "BillTo")), VelvatixSet.Fields("BillTo").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "Name")) > "" Then
                VelvatixSet.Fields("Name").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Name")), VelvatixSet.Fields("Name").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "Address1")) > "" Then
                VelvatixSet.Fields("Address1").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address1")), VelvatixSet.Fields("Address1").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "Address2")) > "" Then
                VelvatixSet.Fields("Address2").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address2")), VelvatixSet.Fields("Address2").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "Address3")) > "" Then
                VelvatixSet.Fields("Address3").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Address3")), VelvatixSet.Fields("Address3").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "DelNme")) > "" Then
                VelvatixSet.Fields("DelNme").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "DelNme")), VelvatixSet.Fields("DelNme").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "DelAd1")) > "" Then
                VelvatixSet.Fields("DelAd1").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "DelAd1")), VelvatixSet.Fields("DelAd1").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "DelAd2")) > "" Then
                VelvatixSet.Fields("DelAd2").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "DelAd2")), VelvatixSet.Fields("DelAd2").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "DelAd3")) > "" Then
                VelvatixSet.Fields("DelAd3").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "DelAd3")), VelvatixSet.Fields("DelAd3").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")) > "" Then
                VelvatixSet.Fields("OrderNo").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")), VelvatixSet.Fields("OrderNo").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "PackSlip")) > "" Then
                VelvatixSet.Fields("PackSlip").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "PackSlip")), VelvatixSet.Fields("PackSlip").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "TaxNumber")) > "" Then
                VelvatixSet.Fields("TaxNumber").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "TaxNumber")), VelvatixSet.Fields("TaxNumber").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "SalesMan")) > "" Then
                VelvatixSet.Fields("SalesMan").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "SalesMan")), VelvatixSet.Fields("SalesMan").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "DueDate")) > "" Then
                ' DueDate is the one header text here that is assigned without cutting it to the
                ' column size; the string is left to the date column to convert.
                VelvatixSet.Fields("DueDate").Value = Trim(VELVATIX.getO(velvatixO, 1, "DueDate"))
            End If

            If Trim(VELVATIX.getO(velvatixO, 1, "Courier")) > "" Then
                VelvatixSet.Fields("Courier").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Courier")), VelvatixSet.Fields("Courier").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "ConNote")) > "" Then
                VelvatixSet.Fields("ConNote").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "ConNote")), VelvatixSet.Fields("ConNote").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "Cartons")) > "" Then
                VelvatixSet.Fields("Cartons").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Cartons")), VelvatixSet.Fields("Cartons").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "PackedBy")) > "" Then
                VelvatixSet.Fields("PackedBy").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "PackedBy")), VelvatixSet.Fields("PackedBy").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "Weight")) > "" Then
                VelvatixSet.Fields("Weight").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Weight")), VelvatixSet.Fields("Weight").Size)
            End If

            If Trim(VELVATIX.getO(velvatixO, 1, "Reference")) > "" Then
                VelvatixSet.Fields("Reference").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Reference")), VelvatixSet.Fields("Reference").Size)
            End If
            ' When salesperson enforcement is on, a non-blank SalesMan replaces the Reference
            ' written just above. A cheque's BankReference can still replace it again further
            ' down.
            If (Pbsinfoset.Fields("EnforceInvoiceSalesperson").Value = True) Then
                If Trim(VELVATIX.getO(velvatixO, 1, "SalesMan")) > "" Then
                    VelvatixSet.Fields("Reference").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "SalesMan")), VelvatixSet.Fields("Reference").Size)
                End If
            End If

            ' Invoices and credits share the "IE" prefix, which is why the credit-application
            ' queries below look up both rows with ID='IE'. Any other InvType leaves Id and
            ' TrnType as they were.
            If (InvType = "I") Or (InvType = "C") Then VelvatixSet.Fields("Id").Value = "IE" & Trim(CStr(InvoiceNo))
            If (InvType = "T") Then VelvatixSet.Fields("Id").Value = "TI" & Trim(CStr(InvoiceNo))
            If (InvType = "X") Then VelvatixSet.Fields("Id").Value = "CG" & Trim(CStr(InvoiceNo))
            ' Ship is written from the customer phone again after the payment fields, with the
            ' same value.
            If Trim(CStr(Custset.Fields("Phone").Value & "")) > "" Then
                VelvatixSet.Fields("Ship").Value = Left(CStr(Custset.Fields("Phone").Value & ""), VelvatixSet.Fields("Ship").Size)
            End If
            ' Message is written again near the payment section, trimmed after cutting; that later
            ' write wins. A Note made only of spaces is skipped here, but it blanks Message there.
            If Trim(Note) > "" Then
                VelvatixSet.Fields("Message").Value = Left(Note & "", VelvatixSet.Fields("Message").Size)
            End If
            If Trim(CStr(Custset.Fields("Terms").Value & "")) > "" Then
                VelvatixSet.Fields("Note1").Value = Left(CStr(Custset.Fields("Terms").Value & ""), VelvatixSet.Fields("Note1").Size)
            End If
            VelvatixSet.Fields("Invno").Value = InvoiceNo
            If (InvType = "I") Or (InvType = "C") Then VelvatixSet.Fields("TrnType").Value = "IE"

            If (InvType = "T") Then
                VelvatixSet.Fields("TrnType").Value = "TI"
                ' Internal is only ever set to True here. An edited row that was already internal
                ' stays internal even when the customer has no GLCode.
                If (InvType = "T" And (Trim(CStr(Custset.Fields("GLCode").Value & ""))) > "") Then
                    VelvatixSet.Fields("Internal").Value = True
                End If
            End If
            If (InvType = "X") Then VelvatixSet.Fields("TrnType").Value = "CG"
            ' This zeroes the SalesTax member itself, and it has to come before the
            ' Subtotal/SalesTax/GST writes below so that exempt rows store no tax.
            If Trim(VELVATIX.getO(velvatixO, 1, "TaxNumber")) = "EXEMPT" Then SalesTax = 0
            ' With GSTInvPrice = -1, the amounts include tax, so each tax part is taken off. For
            ' example, SubTotal "110", PartSalesTax 10 and InvLabour 20 give Subtotal 100 and
            ' Parts 80, both negated for a credit.
            If GSTInvPrice = -1 Then
                VelvatixSet.Fields("Subtotal").Value = (Val(SubTotal) - PartSalesTax) * tf
                VelvatixSet.Fields("SalesTax").Value = Val(SalesTax) * tf
                VelvatixSet.Fields("GST").Value = Val(SalesTax) * tf
                VelvatixSet.Fields("Freight").Value = (Val(Freight) - FreightSalesTax) * tf
                VelvatixSet.Fields("Labour").Value = (Val(Labour) + InvLabour - LabourSalesTax) * tf
                VelvatixSet.Fields("Parts").Value = (Val(SubTotal) - InvLabour - PartSalesTax) * tf
            Else
                VelvatixSet.Fields("Subtotal").Value = Val(SubTotal) * tf
                VelvatixSet.Fields("SalesTax").Value = Val(SalesTax) * tf
                VelvatixSet.Fields("GST").Value = Val(SalesTax) * tf
                VelvatixSet.Fields("Freight").Value = Val(Freight) * tf
                VelvatixSet.Fields("Labour").Value = (Val(Labour) + InvLabour) * tf
                VelvatixSet.Fields("Parts").Value = (Val(SubTotal) - InvLabour) * tf
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "GLCode")) > "" Then
                VelvatixSet.Fields("GLCode").Value = Trim(VELVATIX.getO(velvatixO, 1, "GLCode"))
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "CurrentDept")) > "" Then
                VelvatixSet.Fields("DeptCode").Value = Trim(VELVATIX.getO(velvatixO, 1, "CurrentDept"))
            End If
            ' Unpaid is the signed total less the signed amount paid. A credit of Total 50 with
            ' InvPaid 0 stores Total -50, Paid 0 and Unpaid -50.
            VelvatixSet.Fields("Total").Value = Val(Total) * tf
            VelvatixSet.Fields("Paid").Value = InvPaid * tf
            VelvatixSet.Fields("Received").Value = InvPaid * tf
            VelvatixSet.Fields("Unpaid").Value = Val(Total) * tf - InvPaid * tf
            VelvatixSet.Fields("Date").Value = VelvatixDate
            VelvatixSet.Fields("Profit").Value = InvProfit * tf
            VelvatixSet.Fields("COGS").Value = COGS * tf
            VelvatixSet.Fields("NSCOGS").Value = NSCOGS * tf
            VelvatixSet.Fields("RetailTax").Value = RetailTax * tf
            ' When EntryDate is not a valid date, the transaction date is used instead, so
            ' EntryDate is never left unset by this method.
            If IsDate(EntryDate) Then
                VelvatixSet.Fields("EntryDate").Value = EntryDate
            Else
                VelvatixSet.Fields("EntryDate").Value = VelvatixDate
            End If
            If COReference > "" Then VelvatixSet.Fields("COReference").Value = COReference
            ' The per-code totals take the same sign as the row. For an exempt credit, TaxF equals
            ' the negated Total.
            VelvatixSet.Fields("TaxA").Value = TotalA * tf
            VelvatixSet.Fields("TaxB").Value = TotalB * tf
            VelvatixSet.Fields("TaxC").Value = TotalC * tf
            VelvatixSet.Fields("TaxD").Value = TotalD * tf
            VelvatixSet.Fields("TaxE").Value = TotalE * tf
            VelvatixSet.Fields("TaxF").Value = TotalF * tf
            VelvatixSet.Fields("TaxG").Value = TotalG * tf
            VelvatixSet.Fields("TaxH").Value = TotalH * tf
            ' Status keeps the raw InvType letter, unlike TrnType, which uses the two-letter
            ' codes.
            VelvatixSet.Fields("Status").Value = InvType

            If Note > "" Then VelvatixSet.Fields("Message").Value = Trim(Left(Note & "", VelvatixSet.Fields("Message").Size))
            ' Any method outside 1..9 is treated as account (9). This changes the Paymethod
            ' member, so later uses see 9 as well.
            If Paymethod < 1 Or Paymethod > 9 Then Paymethod = 9
            If Paymethod = 8 Then
                If Trim(VELVATIX.getO(velvatixO, 1, "Drawer")) > "" Then VelvatixSet.Fields("Drawer").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Drawer")), VelvatixSet.Fields("Drawer").Size)
                If Trim(VELVATIX.getO(velvatixO, 1, "Bank")) > "" Then VelvatixSet.Fields("Bank").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Bank")), VelvatixSet.Fields("Bank").Size)
                If Trim(VELVATIX.getO(velvatixO, 1, "Branch")) > "" Then VelvatixSet.Fields("Branch").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "Branch")), VelvatixSet.Fields("Branch").Size)
                If Trim(VELVATIX.getO(velvatixO, 1, "BankReference")) > "" Then VelvatixSet.Fields("Reference").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "BankReference")), VelvatixSet.Fields("Reference").Size)
            End If
            ' Any method other than account marks the row as paid on VelvatixDate. AllowCashDisc = 0
            ' later overrides Disputed to "N", so keep that line after these.
            If Paymethod <> 9 Then VelvatixSet.Fields("Disputed").Value = "I"
            If Paymethod <> 9 Then VelvatixSet.Fields("Lastpaid").Value = VelvatixDate
            If Trim(CStr(Custset.Fields("Phone").Value & "")) > "" Then
                VelvatixSet.Fields("Ship").Value = Left(CStr(Custset.Fields("Phone").Value & ""), VelvatixSet.Fields("Ship").Size)
            End If
            If Trim(CStr(Custset.Fields("Fax").Value & "")) > "" Then
                VelvatixSet.Fields("Arrival").Value = Left(CStr(Custset.Fields("Fax").Value & ""), VelvatixSet.Fields("Arrival").Size)
            End If
            If Trim(CStr(Custset.Fields("ID").Value & "")) > "" Then
                VelvatixSet.Fields("JobStatus").Value = Left(CStr(Custset.Fields("ID").Value & ""), VelvatixSet.Fields("JobStatus").Size)
            End If
            ' RefNote maps 1 to Cash, 2–6 to Card, 7 to Direct, 8 to Cheque and 9 to Account. COD
            ' or C.O.D. anywhere in the customer Terms or RptCode then overrides all of them.
            If Paymethod = 9 Then VelvatixSet.Fields("RefNote").Value = "Account"
            If Paymethod = 8 Then VelvatixSet.Fields("RefNote").Value = "Cheque"
            If Paymethod = 1 Then VelvatixSet.Fields("RefNote").Value = "Cash"
            If Paymethod = 7 Then VelvatixSet.Fields("RefNote").Value = "Direct"
            If Paymethod > 1 And Paymethod < 7 Then VelvatixSet.Fields("RefNote").Value = "Card"
            If (InStr(CStr(Custset.Fields("Terms").Value & ""), "COD") > 0) Or (InStr(CStr(Custset.Fields("Terms").Value & ""), "C.O.D.") > 0) Or (InStr(CStr(Custset.Fields("RptCode").Value & ""), "COD") > 0) Or (InStr(CStr(Custset.Fields("RptCode").Value & ""), "C.O.D.") > 0) Then VelvatixSet.Fields("RefNote").Value = "COD"
            If AllowCashDisc = 0 Then VelvatixSet.Fields("Disputed").Value = "N"
            VelvatixSet.Fields("PmtMethod").Value = Paymethod
            ' Tendered and Change follow the row sign. The cash-discount and commission figures
            ' below are stored unsigned, and Val turns a non-numeric value into 0.
            VelvatixSet.Fields("Tendered").Value = Val(Tendered) * tf
            VelvatixSet.Fields("Change").Value = Val(Change) * tf
            VelvatixSet.Fields("CashDiscRate").Value = Val(VELVATIX.getO(velvatixO, 1, "CashDiscRate"))
            VelvatixSet.Fields("CashDiscAmount").Value = Val(VELVATIX.getO(velvatixO, 1, "CashDiscAmount"))
            VelvatixSet.Fields("CommRate").Value = Val(VELVATIX.getO(velvatixO, 1, "CommRate"))
            VelvatixSet.Fields("CommAmount").Value = Val(VELVATIX.getO(velvatixO, 1, "CommAmount"))
            VelvatixSet.Fields("PayDays").Value = PayDays
            If IsDate(PayDate) Then VelvatixSet.Fields("Paydate").Value = PayDate
            ' Period and Year are copied as text from Infoset, not from the transaction date.
            VelvatixSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            VelvatixSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            If Trim(VELVATIX.getO(velvatixO, 1, "InvoicedBy")) > "" Then
                VelvatixSet.Fields("InvoicedBy").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "InvoicedBy")), VelvatixSet.Fields("InvoicedBy").Size)
            End If
            ' PackedBy was already written above from the same value; this second write leaves it
            ' unchanged.
            If Trim(VELVATIX.getO(velvatixO, 1, "PackedBy")) > "" Then
                VelvatixSet.Fields("PackedBy").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "PackedBy")), VelvatixSet.Fields("PackedBy").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "CheckedBy")) > "" Then
                VelvatixSet.Fields("CheckedBy").Value = Left(Trim(VELVATIX.getO(velvatixO, 1, "CheckedBy")), VelvatixSet.Fields("CheckedBy").Size)
            End If
            VelvatixSet.Fields("Items").Value = Items
            ' VelvatixTime is the clock time of this save, which differs from the transaction date
            ' VelvatixDate.
            VelvatixSet.Fields("VelvatixTime").Value = Now

            ' Example: a discount of 11.00 at PrimaryGSTRate 10 shows GST of 11 / 1.1 × 0.1 =
            ' 1.00. Both texts use the CashDiscRate and CashDiscAmount members, not the velvatixO
            ' values stored above.
            If CashDiscRate > 0 And Val(PayDays) > 0 Then
                Dim xTxt As String
                ' Note4 first holds only the opening phrase. It is read back to build the full
                ' sentence and then overwritten with that sentence cut to the column size.
                VelvatixSet.Fields("Note4").Value = "A " & Trim(CStr(CashDiscRate)) & "% discount of " & Format(VELVATIX.Rounding(CashDiscAmount, RoundTo), "$####0.#0") & " "
                xTxt = VelvatixSet.Fields("Note4").Value & "applies if paid in " & Trim(CStr(PayDays)) & " days."
                xTxt = xTxt & "Includes GST of " & Format(VELVATIX.Rounding(CashDiscAmount, RoundTo) / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100, "$###0.#0") & "."
                VelvatixSet.Fields("Note4").Value = Left(xTxt, VelvatixSet.Fields("Note4").Size)
                ' Note3 is the short form, for example "5% disc-" followed by the rounded amount,
                ' then "-7 days.".
                VelvatixSet.Fields("Note3").Value = Trim(CStr(CashDiscRate)) & "% disc-" & Format(VELVATIX.Rounding(CashDiscAmount, RoundTo), "$####0.#0") & "-" & Trim(CStr(PayDays)) & " days."
            End If

            ' Area starts as the consignment list. For "X" rows, Area becomes the source and
            ' ToArea the destination, and the industry and CutYn checks further down can replace
            ' Area again; the last matching one wins.
            VelvatixSet.Fields("Area").Value = Trim(CsgnList)
            If InvType = "X" Then
                VelvatixSet.Fields("Area").Value = CsgnFrom
                VelvatixSet.Fields("ToArea").Value = Trim(CsgnList)
                If isTransitAreaDAO(CsgnFrom, CsgnList) = True Then
                    Dim rsCsgnArea As DAO.Recordset

                    ' This is a table-type seek on the "Area" index. When no CsgnArea row matches,
                    ' or UseTransitArea is off, ToArea stays as CsgnList even though
                    ' isTransitAreaDAO returned True.
                    rsCsgnArea = Pbsdb.OpenTable("CsgnArea")
                    rsCsgnArea.Index = "Area"
                    rsCsgnArea.Seek("=", CsgnList)
                    If Not rsCsgnArea.NoMatch Then
                        If (rsCsgnArea.Fields("UseTransitArea").Value = True) Then VelvatixSet.Fields("ToArea").Value = "TRNST"
                    End If
                    rsCsgnArea.Close()
                End If
            End If
            If UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) = "PX" Then VelvatixSet.Fields("Area").Value = CsgnWH
            If (Infoset.Fields("CutYn").Value = True And Trim(CStr(Custset.Fields("RptCode").Value & "")) > "") Then VelvatixSet.Fields("Area").Value = Custset.Fields("RptCode").Value & ""
            If Trim(CStr(Custset.Fields("Terms").Value & "")) > "" Then VelvatixSet.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", VelvatixSet.Fields("Terms").Size)
            If VELVATIXUser > "" Then
                VelvatixSet.Fields("UserID").Value = Left(CStr(VELVATIXUser & ""), VelvatixSet.Fields("UserId").Size)
            End If
            If Trim(VELVATIX.getO(velvatixO, 1, "COUserID")) > "" Then
                VelvatixSet.Fields("OrderUserID").Value = Left(CStr(Trim(VELVATIX.getO(velvatixO, 1, "COUserID")) & ""), VelvatixSet.Fields("OrderUserID").Size)
            End If
            If (Pbsinfoset.Fields("GLSalesYN").Value = True) Then VelvatixSet.Fields("GLStatus").Value = "VELVATIX"
            VelvatixSet.Fields("EnteredFrom").Value = "IE"
            VelvatixSet.Fields("BatchNo").Value = recBatchNo
            If Trim(CStr(Custset.Fields("ABN").Value & "")) > "" Then VelvatixSet.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", VelvatixSet.Fields("ABN").Size))
            ' A non-blank AuthCode replaces the SalesMan written from the header.
            If Trim(VELVATIX.getO(velvatixO, 1, "AuthCode")) > "" Then VelvatixSet.Fields("SalesMan").Value = Trim(VELVATIX.getO(velvatixO, 1, "AuthCode"))
            ' The transaction row is handed to UpdateRec here, before any credit application, so a
            ' failure in the block below returns False after this row has already been written.
            If VELVATIX.UpdateRec(VelvatixSet) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)

            ' Example with Total "50": the applied invoice goes from Paid 0 and Unpaid 100 to Paid
            ' 50 and Unpaid 50. The credit row saved above goes from Paid 0 and Unpaid -50 to Paid
            ' -50 and Unpaid 0. Two InvPmt rows of +50 and -50 record the move, both referenced
            ' "CR" plus the credit number.
            If (InvType = "C") And (ApplyInvoiceNo > "") Then
                Dim InvObj As String
                Dim rsPay As DAO.Recordset
                rsPay = Pbsdb.OpenTable("InvPmt")
                ' Single quotes are doubled so that a number or customer code containing an
                ' apostrophe stays inside the SQL literal. The customer filter stops a credit from
                ' being applied to another customer's invoice.
                InvObj = "Select * from Pbstrans where ID='IE" & Replace(Trim(ApplyInvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(VELVATIX.getO(velvatixO, 1, "CustCode")), "'", "''") & "'"
                rsTran = Pbsdb.OpenRecordset(InvObj)
                ' When no matching invoice is found for this customer, the invoice side is
                ' skipped, but the credit's own row is still adjusted below.
                If rsTran.RecordCount > 0 Then
                    If VELVATIX.EditRec(rsTran) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                    rsTran.Fields("Paid").Value = Val(rsTran.Fields("Paid").Value & "") + Val(Total)
                    rsTran.Fields("Unpaid").Value = Val(rsTran.Fields("Unpaid").Value & "") - Val(Total)
                    VELVATIX.AddNewRec(rsPay)
                    rsPay.Fields("TrnDate").Value = Trim(VELVATIX.getO(velvatixO, 1, "DueDate"))
                    ' The payment row takes the applied invoice's due date while rsTran is still
                    ' open in edit, which is why it is filled before rsTran is updated.
                    rsPay.Fields("ApplyDate").Value = rsTran.Fields("DueDate").Value & ""
                    rsPay.Fields("CustSupp").Value = Trim(VELVATIX.getO(velvatixO, 1, "BillTo"))
                    rsPay.Fields("Reference").Value = "CR" & Trim(CStr(InvoiceNo))
                    rsPay.Fields("Amount").Value = Val(Total)
                    rsPay.Fields("ChequeNo").Value = "APPLY"
                    rsPay.Fields("Invno").Value = Trim(CStr(rsTran.Fields("Invno").Value & ""))
                    rsPay.Fields("Batch").Value = recBatchNo
                    VELVATIX.UpdateRec(rsPay)
                    If VELVATIX.UpdateRec(rsTran) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                End If
                rsTran.Close()
                ' This finds the credit row just saved, since credits are stored with the "IE"
                ' prefix and this InvoiceNo.
                InvObj = "Select * from Pbstrans where ID='IE" & Replace(Trim(CStr(InvoiceNo)), "'", "''") & "' and CustCode ='" & Replace(Trim(VELVATIX.getO(velvatixO, 1, "CustCode")), "'", "''") & "'"
                rsTran = Pbsdb.OpenRecordset(InvObj)
                If rsTran.RecordCount > 0 Then
                    If VELVATIX.EditRec(rsTran) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                    rsTran.Fields("Paid").Value = Val(rsTran.Fields("Paid").Value & "") - Val(Total)
                    rsTran.Fields("Unpaid").Value = Val(rsTran.Fields("Unpaid").Value & "") + Val(Total)
                    ' rsPay is reused for a second new row, carrying the negated amount and the
                    ' credit row's own Invno.
                    If VELVATIX.AddNewRec(rsPay) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                    rsPay.Fields("TrnDate").Value = Trim(VELVATIX.getO(velvatixO, 1, "DueDate"))
                    rsPay.Fields("ApplyDate").Value = rsTran.Fields("DueDate").Value & ""
                    rsPay.Fields("CustSupp").Value = Trim(VELVATIX.getO(velvatixO, 1, "BillTo"))
                    rsPay.Fields("Reference").Value = "CR" & Trim(CStr(InvoiceNo))
                    rsPay.Fields("Amount").Value = -Val(Total)
                    rsPay.Fields("ChequeNo").Value = "APPLY"
                    rsPay.Fields("Invno").Value = Trim(CStr(rsTran.Fields("Invno").Value & ""))
                    rsPay.Fields("Batch").Value = recBatchNo
                    If VELVATIX.UpdateRec(rsPay) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                    If VELVATIX.UpdateRec(rsTran) = False Then Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                End If
                rsTran.Close()
                ' rsPay is only closed here, after both payment rows, because the same recordset
                ' serves both.
                rsPay.Close()
            End If

            ' True is reached only when every write above has completed without an exception.
            PbsupdateDAO = True
        Catch ex As Exception
            ' Exceptions raised by the record calls already carry "Error VelvatixUpdate" plus the
            ' earlier message, so that text ends up nested inside errorMessage.
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class

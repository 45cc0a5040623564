' Saves the current customer order or quote as one header record in PboSet, creating it or editing
' an existing one. It first totals the Nett of each line in stkO by tax letter A to H. It then
' takes field values from the first row of velvatixO, from class-level order values and from the
' customer record found in Custset. GST is split across parts, labour and freight, and the record
' is committed with UpdateRec. The record must be opened with EditRec or AddNewRec before any
' field is written, and UpdateRec comes last. Any failure returns False and leaves the reason in
' errorMessage.
Partial Public Class UpdateCustomerOrder



    ''' <summary>
    ''' Returns True only after UpdateRec succeeds. It returns False without throwing when a
    ''' recalled ID or the customer code is not found by Seek.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean

        Dim i As Integer
        Dim taxA, taxB, taxC, taxD, taxE, taxF, taxG, taxH As Double
        Dim nett As Double
        Dim taxcode As String
        Try


            taxA = 0
            taxB = 0
            taxC = 0
            taxD = 0
            taxE = 0
            taxF = 0
            taxG = 0
            taxH = 0
            ' Starts at index 1, so element 0 of stkO is never totalled. For example, lines B 10
            ' and B 2.5 give taxB 12.5.
            For i = 1 To stkO.Length - 1
                taxcode = Trim(getO(stkO, i, "TaxCode"))
                ' nett is a Double, so the trimmed text is converted on assignment. A non-numeric
                ' Nett throws, and the Catch turns that into a False return.
                nett = Trim(getO(stkO, i, "Nett"))
                ' Blank codes, codes sorting outside A to H by string comparison and longer codes
                ' are totalled under G.
                If taxcode < "A" Or taxcode > "H" Or Len(taxcode) > 1 Then taxcode = "G"
                If taxcode = "A" Then taxA = taxA + nett
                If taxcode = "B" Then taxB = taxB + nett
                If taxcode = "C" Then taxC = taxC + nett
                If taxcode = "D" Then taxD = taxD + nett
                If taxcode = "E" Then taxE = taxE + nett
                If taxcode = "F" Then taxF = taxF + nett
                If taxcode = "G" Then taxG = taxG + nett
                If taxcode = "H" Then taxH = taxH + nett
            Next i

            ' Recall only edits an existing record when velvatixO also carries a non-blank ID.
            ' Otherwise a new record is added, even if Recall is set.
            If Recall > "" And Trim(getO(velvatixO, 1, "ID")) > "" Then
                ' recall checking
                PboSet.Seek("=", Trim(getO(velvatixO, 1, "ID")))

                ' updating pbso.dbf  
                If PboSet.NoMatch Then Return False
                If EditRec(PboSet) = False Then Throw New Exception("Error VelvatixUpdate " & errorMessage)
            Else
                If AddNewRec(PboSet) = False Then Throw New Exception("Error VelvatixUpdate " & errorMessage)
            End If

            ' Custset must stay positioned on this customer, because Phone, Fax, ID, Terms, ABN
            ' and GSTExempt are read from it further down.
            Custset.Seek("=", CustomerCode)
            If Custset.NoMatch Then Return False
            ' Left cuts every text value to the field's declared Size, so long input is truncated
            ' rather than rejected.
            PboSet.Fields("CustCode").Value = Left(CustomerCode, PboSet.Fields("CustCode").Size)

            ' When a BillTo value is supplied, the field receives the customer code, not that
            ' value.
            If Trim(getO(velvatixO, 1, "BillTo")) > "" Then PboSet.Fields("BillTo").Value = Left(CustomerCode, PboSet.Fields("BillTo").Size)
            ' Blank incoming values skip the assignment, so a recalled record keeps what it
            ' already held.
            If Trim(getO(velvatixO, 1, "Name")) > "" Then PboSet.Fields("Name").Value = Left(Trim(getO(velvatixO, 1, "Name")), PboSet.Fields("Name").Size)
            If Trim(getO(velvatixO, 1, "Address1")) > "" Then PboSet.Fields("Address1").Value = Left(Trim(getO(velvatixO, 1, "Address1")), PboSet.Fields("Address1").Size)
            If Trim(getO(velvatixO, 1, "Address2")) > "" Then PboSet.Fields("Address2").Value = Left(Trim(getO(velvatixO, 1, "Address2")), PboSet.Fields("Address2").Size)
            If Trim(getO(velvatixO, 1, "Address3")) > "" Then PboSet.Fields("Address3").Value = Left(Trim(getO(velvatixO, 1, "Address3")), PboSet.Fields("Address3").Size)

            If Trim(getO(velvatixO, 1, "DelNme")) > "" Then PboSet.Fields("DelNme").Value = Left(Trim(getO(velvatixO, 1, "DelNme")), PboSet.Fields("DelNme").Size)
            If Trim(getO(velvatixO, 1, "DelAd1")) > "" Then PboSet.Fields("DelAd1").Value = Left(Trim(getO(velvatixO, 1, "DelAd1")), PboSet.Fields("DelAd1").Size)
            If Trim(getO(velvatixO, 1, "DelAd2")) > "" Then PboSet.Fields("DelAd2").Value = Left(Trim(getO(velvatixO, 1, "DelAd2")), PboSet.Fields("DelAd2").Size)
            If Trim(getO(velvatixO, 1, "DelAd3")) > "" Then PboSet.Fields("DelAd3").Value = Left(Trim(getO(velvatixO, 1, "DelAd3")), PboSet.Fields("DelAd3").Size)

            If Trim(getO(velvatixO, 1, "OrderNo")) > "" Then PboSet.Fields("OrderNo").Value = Left(Trim(getO(velvatixO, 1, "OrderNo")), PboSet.Fields("OrderNo").Size)
            If Trim(getO(velvatixO, 1, "RefNote")) > "" Then PboSet.Fields("RefNote").Value = Left(Trim(getO(velvatixO, 1, "RefNote")), PboSet.Fields("RefNote").Size)
            If Trim(OrderStatus) > "" Then PboSet.Fields("OrderStatus").Value = Left(OrderStatus, PboSet.Fields("OrderStatus").Size)
            If Trim(getO(velvatixO, 1, "SalesMan")) > "" Then PboSet.Fields("SalesMan").Value = Left(Trim(getO(velvatixO, 1, "SalesMan")), PboSet.Fields("SalesMan").Size)

            PboSet.Fields("DueDate").Value = DueDate

            If Trim(getO(velvatixO, 1, "UserID")) > "" Then PboSet.Fields("UserID").Value = Left(VELVATIXUser, PboSet.Fields("UserID").Size)
            PboSet.Fields("LastModified").Value = VelvatixDate
            If Trim(getO(velvatixO, 1, "Message")) > "" Then PboSet.Fields("Message").Value = Left(Note & "", PboSet.Fields("Message").Size)
            If Trim(Custset.Fields("Phone").Value & "") > "" Then PboSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PboSet.Fields("Ship").Size)

            If Trim(PackSlipNo & "") > "" Then PboSet.Fields("PackSlip").Value = PackSlipNo

            ' Cut is True only when the value is exactly 1. Blank or any other number gives False.
            If Val(getO(velvatixO, 1, "Cut")) = 1 Then PboSet.Fields("Cut").Value = True Else PboSet.Fields("Cut").Value = False


            ' The record ID is a type prefix plus the trimmed PackSlipNo. For example, an order
            ' with PackSlipNo " 1234" gets "CO1234", or "CT1234" when CsgnFrom is set.
            If QOType = "O" Then
                PboSet.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                PboSet.Fields("TrnType").Value = "CO"
                If CsgnFrom > "" Then PboSet.Fields("ID").Value = "CT" & Trim(PackSlipNo) : PboSet.Fields("TrnType").Value = "CT"
            Else ' is a quote so record it
                PboSet.Fields("ID").Value = "QT" & Trim(PackSlipNo)
                PboSet.Fields("TrnType").Value = "QT"
            End If
            If RefNote > "" Then PboSet.Fields("Reference").Value = Left(RefNote, PboSet.Fields("Reference").Size)
            ' PartSalesTax keeps the incoming SalesTax. Tax on labour and freight is added to it
            ' at the primary GST rate.
            PartSalesTax = SalesTax ' salestax divided between parts and labour/freight
            If GSTIncPrice = False Then
                ' Prices exclude tax here. At rate 15, labour 100 gives 15 tax.
                LabourSalesTax = Val(Labour) * (PrimaryGSTRate / 100)
                FreightSalesTax = Val(Freight) * (PrimaryGSTRate / 100)
            Else
                ' Prices include tax here, so the tax portion is taken out of the gross. At rate
                ' 15, labour 115 gives 115 / 1.15 × 0.15 = 15.
                LabourSalesTax = Val(Labour) / ((100 + PrimaryGSTRate) / 100) * (PrimaryGSTRate / 100)
                FreightSalesTax = Val(Freight) / ((100 + PrimaryGSTRate) / 100) * (PrimaryGSTRate / 100)
            End If

            SalesTax = PartSalesTax + LabourSalesTax + FreightSalesTax

            ' An exempt customer has SalesTax zeroed only after the split, so the net amounts
            ' below still subtract the computed portions.
            If Custset.Fields("GSTExempt").Value = True Then SalesTax = 0
            If GSTIncPrice = True Then
                ' In GST-inclusive mode every amount is stored net of its own tax share. For
                ' example, freight 23 at rate 15 is stored as 20.
                PboSet.Fields("Subtotal").Value = Val(SubTotal) - PartSalesTax
                PboSet.Fields("SalesTax").Value = Val(SalesTax)
                PboSet.Fields("GST").Value = Val(SalesTax)

                PboSet.Fields("Freight").Value = Val(Freight) - FreightSalesTax
                PboSet.Fields("Labour").Value = Val(Labour) + Invlabour - LabourSalesTax
                ' Parts is what remains of SubTotal after order labour and RetailTax are removed,
                ' and its tax share as well in inclusive mode.
                PboSet.Fields("Parts").Value = Val(SubTotal) - Invlabour - RetailTax - PartSalesTax
            Else
                PboSet.Fields("Subtotal").Value = Val(SubTotal)
                PboSet.Fields("SalesTax").Value = Val(SalesTax)
                PboSet.Fields("GST").Value = Val(SalesTax)

                PboSet.Fields("Freight").Value = Val(Freight)
                PboSet.Fields("Labour").Value = Val(Labour) + Invlabour
                PboSet.Fields("Parts").Value = Val(SubTotal) - Invlabour - RetailTax
            End If
            PboSet.Fields("Total").Value = Total
            PboSet.Fields("Unpaid").Value = Total
            PboSet.Fields("Date").Value = VelvatixDate
            PboSet.Fields("UserID").Value = Left(VELVATIXUser, PboSet.Fields("UserID").Size)
            PboSet.Fields("DueDate").Value = DueDate
            PboSet.Fields("LastModified").Value = VelvatixDate
            ' EntryDate and EntryTime are stamped only while EntryDate is null, so saving a
            ' recalled record keeps its original entry stamp.
            If IsDBNull(PboSet.Fields("EntryDate").Value) Then PboSet.Fields("EntryDate").Value = VelvatixDate : PboSet.Fields("EntryTime").Value = Now
            PboSet.Fields("Profit").Value = InvProfit
            PboSet.Fields("RetailTax").Value = RetailTax
            ' taxes
            PboSet.Fields("TaxA").Value = taxA
            PboSet.Fields("TaxB").Value = taxB
            PboSet.Fields("TaxC").Value = taxC
            PboSet.Fields("TaxD").Value = taxD
            PboSet.Fields("TaxE").Value = taxE
            PboSet.Fields("TaxF").Value = taxF
            PboSet.Fields("TaxG").Value = taxG
            PboSet.Fields("TaxH").Value = taxH

            PboSet.Fields("Items").Value = Items
            If Trim(Custset.Fields("Phone").Value & "") > "" Then PboSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PboSet.Fields("Ship").Size)
            If Trim(Custset.Fields("Fax").Value & "") > "" Then PboSet.Fields("Arrival").Value = Left(Custset.Fields("Fax").Value & "", PboSet.Fields("Arrival").Size)
            If Trim(Custset.Fields("ID").Value & "") > "" Then PboSet.Fields("JobStatus").Value = Left(Custset.Fields("ID").Value & "", PboSet.Fields("JobStatus").Size)
            PboSet.Fields("VelvatixTime").Value = Now ' in case time has been edited since original entry
            If CsgnList > "" Then PboSet.Fields("Area").Value = CsgnList ' can be the hold reason

            ' For a consignment this overrides the Area set just above: CsgnFrom goes to Area and
            ' CsgnList moves to ToArea.
            If CsgnFrom > "" Then PboSet.Fields("Area").Value = CsgnFrom : PboSet.Fields("ToArea").Value = CsgnList
            PboSet.Fields("Packed").Value = False
            ' Overwrites the Message written earlier from the same Note, but right-trimmed.
            If Note > "" Then PboSet.Fields("Message").Value = RTrim(Left(Note & "", PboSet.Fields("Message").Size)) ' give it room to append notes below even if ther are empty
            If Trim(getO(velvatixO, 1, "HoldReason")) > "" Then PboSet.Fields("Reason").Value = RTrim(Left(Trim(getO(velvatixO, 1, "HoldReason")), PboSet.Fields("Reason").Size))
            ' Hold follows the same exact-1 rule as Cut.
            If Val(getO(velvatixO, 1, "Hold")) = 1 Then PboSet.Fields("Hold").Value = True Else PboSet.Fields("Hold").Value = False
            If Trim(Custset.Fields("Terms").Value & "") > "" Then PboSet.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", PboSet.Fields("Terms").Size)
            ' assume that the print as been made and update the print count as it checks if there are parts
            If Val(getO(velvatixO, 1, "POSCopies")) > 0 And Pbsinfoset.Fields("DisableCOPricing").Value = False Then PboSet.Fields("PrintedCopies").Value = Val(PboSet.Fields("PrintedCopies").Value & "") + 1
            If Trim(Custset.Fields("ABN").Value & "") > "" Then PboSet.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", PboSet.Fields("ABN").Size))
            ' A non-blank AuthCode replaces any SalesMan copied from velvatixO.
            If AuthCode > "" Then PboSet.Fields("SalesMan").Value = AuthCode

            ' EnteredFrom is filled only when empty, so the origin set by whatever created the
            ' record is kept.
            If Trim(PboSet.Fields("EnteredFrom").Value & "") = "" Then PboSet.Fields("EnteredFrom").Value = "CO"
            ' UpdateRec commits every field set above. A failure is thrown so it reaches the same
            ' Catch as the other errors.
            If UpdateRec(PboSet) = False Then Throw New Exception("Error VelvatixUpdate " & errorMessage)
            Return True
        Catch ex As Exception
            ' Every exception, including failed conversions and the errors thrown above, ends as
            ' False with its message stored in errorMessage for the caller.
            errorMessage = ex.Message
            Return False
        End Try

    End Function
End Class

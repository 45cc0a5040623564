' Writes one invoice transaction to Pbstrans, and when a credit is applied to another invoice it
' also moves the paid amounts and adds InvPmt rows. PbsupdateSQL first checks that the customer
' exists. It then adds up the line nett amounts in stkO by tax code, builds an ID from InvType and
' InvoiceNo, and inserts a row with only that ID unless Recall is "R". Next it builds one long
' UPDATE from the header row of velvatixO, the customer record, the class's totals and the
' settings in PbsinfoDS and InfoDS. Any exception is caught, its message is stored in
' VELVATIX.errorMessage, and the function returns False. SqlText doubles the quotes in each text
' value placed in that SQL.
Partial Public Class UpdateInvoice

    'The main reason for having an update SQL function is to fix and correct values 
    'that depend on other values before inserting the record into the database

    Private Function PbsupdateSQL() As Boolean
        Dim I, counter As Integer
        Dim Note4 As String

        Try

            Dim CustDS As New DataSet()
            ' Only the first customer row is read later, so a missing customer is an error. The
            ' Throw goes to the Catch below, and the function returns False before anything is
            ' written.
            CustDS = VELVATIX.getD("select CustCode,BillTo,Phone,Fax,GLCode,ID,RptCode,Terms,ABN from Customer where CustCode='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))) & "'")
            If CustDS.Tables(0).Rows.Count = 0 Then
                Throw New Exception("Customer " & Trim(VELVATIX.getO(velvatixO, 1, "CustCode")) & " not Found...")
            End If

            ' Running totals of line nett amounts, one for each tax code from A to H. They are
            ' written to TaxA to TaxH.
            Dim tot_a, tot_b, tot_c, tot_d, tot_e, tot_f, tot_g, tot_h As Double
            tot_a = 0 : tot_b = 0 : tot_c = 0 : tot_d = 0 : tot_e = 0 : tot_f = 0 : tot_g = 0 : tot_h = 0
            counter = 1

            ' A credit ("C") stores all signed money columns as negative. For example, a credit
            ' with Total 50 writes Total -50.
            If InvType = "C" Then counter = -1

            ' Rows start at index 1, as with velvatixO.
            For I = 1 To stkO.Length - 1
                ' Each stkO row gives a tax code and a nett amount. A Nett value that cannot
                ' convert to Double throws here and ends the whole update.
                Dim code As String = Trim(VELVATIX.getO(stkO, I, "TaxCode"))

                Dim linenett As Double = CType(Trim(VELVATIX.getO(stkO, I, "Nett")), Double)

                ' Any code outside A to H, or longer than one character, is counted under G. For
                ' example, "Z" (greater than "H") and "AB" (length 2) both go to tot_g.
                If code < "A" Or code > "H" Or Len(code) > 1 Then code = "G" 'Gst any other tax codes

                If code = "A" Then tot_a += linenett
                If code = "B" Then tot_b += linenett
                If code = "C" Then tot_c += linenett
                If code = "D" Then tot_d += linenett
                If code = "E" Then tot_e += linenett
                If code = "F" Then tot_f += linenett
                If code = "G" Then tot_g += linenett
                If code = "H" Then tot_h += linenett
            Next

            ' For an EXEMPT tax number, the whole invoice Total goes to TaxF and every other tax
            ' bucket is zeroed. This replaces the per-line totals.
            If Trim(VELVATIX.getO(velvatixO, 1, "TaxNumber")) = "EXEMPT" Then
                tot_f = Val(Total)
                tot_a = 0
                tot_b = 0
                tot_c = 0
                tot_d = 0
                tot_e = 0
                tot_g = 0
                tot_h = 0
            End If

            Dim InvSpec As String = ""
            ' The Pbstrans ID is a prefix plus the trimmed invoice number. Invoices and credits
            ' share the "IE" prefix, so " 1234 " becomes "IE1234" for either type. Any other
            ' InvType leaves the ID empty.
            If InvType = "I" Or InvType = "C" Then InvSpec = "IE" & Trim(InvoiceNo)
            If InvType = "T" Then InvSpec = "TI" & Trim(InvoiceNo)
            If InvType = "X" Then InvSpec = "CG" & Trim(InvoiceNo)

            ' When Recall is "R", the row already exists. Otherwise a row holding only the ID is
            ' inserted first, because the UPDATE below matches on that ID and would change nothing
            ' without it.
            If Recall = "R" Then       'spec is already defined
            Else                       'add new record
                VELVATIX.putD("Insert into Pbstrans (ID) Values ('" & SqlText(InvSpec) & "')")
            End If
            'Update invoice changes
            s = "Update Pbstrans Set"
            s = s & " CustCode ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))) & "'"
            s = s & ",BillTo ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "BillTo"))) & "'"
            s = s & ",Name ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Name"))) & "'"
            s = s & ",Address1 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Address1"))) & "'"
            s = s & ",Address2 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Address2"))) & "'"
            s = s & ",Address3 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Address3"))) & "'"
            s = s & ",DelNme ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "DelNme1"))) & "'"
            s = s & ",DelAd1 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "DelAd1"))) & "'"
            s = s & ",DelAd2 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "DelAd2"))) & "'"
            s = s & ",DelAd3 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "DelAd3"))) & "'"
            s = s & ",PackSlip ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "PackSlip"))) & "'"
            s = s & ",TaxNumber ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "TaxNumber"))) & "'"
            s = s & ",SalesMan ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "SalesMan"))) & "'"
            s = s & ",DueDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",Courier ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Courier"))) & "'"
            s = s & ",ConNote ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "ConNote"))) & "'"
            s = s & ",Cartons ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Cartons"))) & "'"
            s = s & ",OrderNo ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo"))) & "'"
            s = s & ",Weight ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Weight"))) & "'"
            s = s & ",Reference ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Reference"))) & "'"
            ' With EnforceInvoiceSalesperson set, a Reference assignment holding the salesman code
            ' is added after the normal Reference.
            If PbsinfoDS.Tables(0).Rows(0).Item("EnforceInvoiceSalesperson") = True Then s = s & ",Reference ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "SalesMan"))) & "'"
            ' Ship, Note1, Arrival and JobStatus are filled from the customer's Phone, Terms, Fax
            ' and ID. Appending "" turns a null field into text before Trim.
            s = s & ",Ship ='" & SqlText(Trim(CustDS.Tables(0).Rows(0).Item("Phone") & "")) & "'"
            s = s & ",Message ='" & SqlText(Note) & "'"
            s = s & ",Note1 ='" & SqlText(Trim(CustDS.Tables(0).Rows(0).Item("Terms") & "")) & "'"
            s = s & ",InvNo ='" & SqlText(Trim(InvoiceNo)) & "'"
            If InvType = "I" Or InvType = "C" Then s = s & ",TrnType ='IE'"
            If InvType = "T" Then s = s & ",TrnType ='TI'"
            ' A "T" transaction for a customer with a non-blank GLCode is also flagged Internal =
            ' 1.
            If InvType = "T" And Trim(CustDS.Tables(0).Rows(0).Item("GLCode") & "") > "" Then s = s & ",Internal = 1"
            If InvType = "X" Then s = s & ",TrnType ='CG'"
            ' SalesTax is zeroed for EXEMPT before it is written to both SalesTax and GST.
            If Trim(VELVATIX.getO(velvatixO, 1, "TaxNumber")) = "EXEMPT" Then SalesTax = 0
            ' When GSTInvPrice is -1, the part, freight and labour sales tax amounts are
            ' subtracted from their columns. For example, SubTotal 110 with PartSalesTax 10 and
            ' InvLabour 0 writes SubTotal 100 and Parts 100.
            If GSTInvPrice = -1 Then
                s = s & ",SubTotal=" & (Val(SubTotal) - PartSalesTax) * counter
                s = s & ",SalesTax=" & Val(SalesTax) * counter
                s = s & ",GST=" & Val(SalesTax) * counter      'New change
                s = s & ",Freight=" & (Val(Freight) - FreightSalesTax) * counter
                s = s & ",Labour=" & (Val(Labour) + InvLabour - LabourSalesTax) * counter
                s = s & ",Parts=" & (Val(SubTotal) - InvLabour - PartSalesTax) * counter
            Else
                s = s & ",SubTotal=" & Val(SubTotal) * counter
                s = s & ",SalesTax=" & Val(SalesTax) * counter
                s = s & ",GST=" & Val(SalesTax) * counter      'New change
                s = s & ",Freight=" & Val(Freight) * counter
                s = s & ",Labour=" & (Val(Labour) + InvLabour) * counter
                s = s & ",Parts=" & (Val(SubTotal) - InvLabour) * counter
            End If
            s = s & ",GLCode='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "GLCode"))) & "'"
            s = s & ",DeptCode='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "CurrentDept"))) & "'"
            s = s & ",Total=" & Val(Total) * counter
            s = s & ",Paid=" & InvPaid * counter
            s = s & ",Received =" & InvPaid * counter
            ' Unpaid is the signed Total minus the signed amount paid. For a credit with Total 50
            ' and nothing paid, that is -50.
            s = s & ",Unpaid=" & (Val(Total) * counter - InvPaid * counter)
            s = s & ",Date='" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",Profit=" & InvProfit * counter
            s = s & ",COGS=" & COGS * counter
            s = s & ",NSCOGS=" & NSCOGS * counter
            s = s & ",RetailTax=" & RetailTax * counter
            ' If EntryDateDT is not a valid date, the transaction date is used as the entry date
            ' instead.
            If IsDate(EntryDateDT) = True Then
                s = s & ",EntryDate='" & EntryDateDT.ToString("dd/MMM/yyyy") & "'"
            Else
                s = s & ",EntryDate='" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
            End If
            s = s & ",COReference ='" & SqlText(COReference) & "'"
            s = s & ",TaxA = " & tot_a * counter
            s = s & ",TaxB = " & tot_b * counter
            s = s & ",TaxC = " & tot_c * counter
            s = s & ",TaxD = " & tot_d * counter
            s = s & ",TaxE = " & tot_e * counter
            s = s & ",TaxF = " & tot_f * counter
            s = s & ",TaxG = " & tot_g * counter
            s = s & ",TaxH = " & tot_h * counter
            s = s & ",Status = '" & InvType & "'"
            ' Paymethod is forced into the range 1 to 9, and any out-of-range value becomes 9.
            ' This changes the field itself, and the value sets the columns below.
            If Paymethod < 1 Or Paymethod > 9 Then Paymethod = 9
            ' Cheque payments (8) also record the drawer, bank and branch, plus a Reference
            ' assignment holding the bank reference.
            If Paymethod = 8 Then
                s = s & ",Drawer = '" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Drawer"))) & "'"
                s = s & ",Bank = '" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Bank"))) & "'"
                s = s & ",Branch = '" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Branch"))) & "'"
                s = s & ",Reference ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "BankReference"))) & "'"
            End If
            ' Every method except 9 adds Disputed 'I' and sets LastPaid to the transaction date.
            If Paymethod <> 9 Then
                s = s & ",Disputed ='I'"
                s = s & ",LastPaid='" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
            End If
            s = s & ",Arrival ='" & SqlText(Trim(CustDS.Tables(0).Rows(0).Item("Fax") & "")) & "'"
            s = s & ",JobStatus ='" & SqlText(Trim(CustDS.Tables(0).Rows(0).Item("ID") & "")) & "'"
            ' RefNote follows Paymethod: 9 is Account, 8 Cheque, 1 Cash, 7 Direct, and 2 to 6
            ' Card.
            If Paymethod = 9 Then s = s & ",RefNote ='Account'"
            If Paymethod = 8 Then s = s & ",RefNote ='Cheque'"
            If Paymethod = 1 Then s = s & ",RefNote ='Cash'"
            If Paymethod = 7 Then s = s & ",RefNote ='Direct'"
            If Paymethod > 1 And Paymethod < 7 Then s = s & ",RefNote ='Card'"
            ' When the customer's Terms or Fax contain "COD" or "C.O.D.", a RefNote 'COD'
            ' assignment is also appended.
            If InStr(Trim(CustDS.Tables(0).Rows(0).Item("Terms") & ""), "COD") > 0 Or InStr(Trim(CustDS.Tables(0).Rows(0).Item("Terms") & ""), "C.O.D.") > 0 Or InStr(Trim(CustDS.Tables(0).Rows(0).Item("Fax") & ""), "COD") > 0 Or InStr(Trim(CustDS.Tables(0).Rows(0).Item("Fax") & ""), "C.O.D.") > 0 Then
                s = s & ",RefNote ='COD'"
            End If
            ' With AllowCashDisc equal to 0, a Disputed 'N' assignment is appended after any 'I'
            ' above.
            If AllowCashDisc = 0 Then s = s & ",Disputed ='N'"
            s = s & ",PmtMethod =" & Paymethod
            s = s & ",Tendered =" & Val(Tendered) * counter
            s = s & ",Change =" & Val(Change) * counter
            s = s & ",CashDiscRate =" & Val(VELVATIX.getO(velvatixO, 1, "CashDiscRate"))
            s = s & ",CashDiscAmount =" & Val(VELVATIX.getO(velvatixO, 1, "CashDiscAmount"))
            s = s & ",CommRate =" & Val(VELVATIX.getO(velvatixO, 1, "CommRate"))
            s = s & ",CommAmount =" & Val(VELVATIX.getO(velvatixO, 1, "CommAmount"))
            s = s & ",PayDays =" & PayDays
            ' PayDate is written only for dates after 1 January 2000. Otherwise the column is not
            ' in the statement.
            If IsDate(PayDateDT) = True Then
                If PayDateDT > #1/1/2000# Then s = s & ",PayDate='" & PayDateDT.ToString("dd/MMM/yyyy") & "'"
            End If
            ' The accounting period and year come from the first InfoDS row. Val turns a missing
            ' value into 0.
            s = s & ",[Period]=" & Val(InfoDS.Tables(0).Rows(0).Item("PeriodNo") & "")
            s = s & ",[Year]=" & Val(InfoDS.Tables(0).Rows(0).Item("YearNo") & "")
            s = s & ",InvoicedBy = '" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "InvoicedBy"))) & "'"
            s = s & ",PackedBy = '" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "PackedBy"))) & "'"
            s = s & ",CheckedBy = '" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "CheckedBy"))) & "'"
            s = s & ",Items =" & Items
            s = s & ",VelvatixTime ='" & Now.ToString("dd/MMM/yyyy HH:mm") & "'"
            ' Cash discount notes are added only when both a rate and a number of pay days are
            ' set. The GST inside the discount is the rounded amount / (1 + rate/100) × rate/100.
            ' For example, a discount of 11 at a rate of 10 gives 11 / 1.1 × 0.1 = $1.00.
            If CashDiscRate > 0 And Val(PayDays) > 0 Then
                Note4 = "A " & Trim(CashDiscRate) & "% discount of " & Format(VELVATIX.Rounding(CashDiscAmount, RoundTo), "$####0.#0") & " "
                Note4 = Note4 & "applies if paid in " & Trim(PayDays) & " days."
                Note4 = Note4 & "Includes GST of " & Format(VELVATIX.Rounding(CashDiscAmount, RoundTo) / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100, "$###0.#0") & "."
                s = s & ",Note4='" & SqlText(Note4) & "'"
                s = s & ",Note3='" & Trim(CashDiscRate) & "% disc-" & Format(VELVATIX.Rounding(CashDiscAmount, RoundTo), "$####0.#0") & "-" & Trim(PayDays) & " days." & "'"
            End If
            ' Area starts as the consignment list. Later conditions append further Area
            ' assignments: the source for "X", the warehouse for industry style PX, and the
            ' customer's RptCode when CutYn is set.
            s = s & ",Area='" & SqlText(Trim(CsgnList)) & "'"
            If InvType = "X" Then
                'Ship from
                s = s & ",Area='" & SqlText(CsgnFrom) & "'"
                'Ship to
                s = s & ",ToArea='" & SqlText(Trim(CsgnList)) & "'"
                ' For "X" transfers that isTransitAreaSQL reports as transit, ToArea is also
                ' assigned 'TRNST'.
                If isTransitAreaSQL(CsgnFrom, CsgnList) = True Then
                    s = s & ",TOArea='TRNST'"
                End If
            End If
            If UCase(PbsinfoDS.Tables(0).Rows(0).Item("IndustryStyle") & "") = "PX" Then
                s = s & ",Area='" & SqlText(CsgnWH) & "'"
            End If
            If InfoDS.Tables(0).Rows(0).Item("CutYn") = True And Trim(CustDS.Tables(0).Rows(0).Item("RptCode") & "") > "" Then s = s & ",Area='" & SqlText(Trim(CustDS.Tables(0).Rows(0).Item("RptCode") & "")) & "'"
            s = s & ",Terms='" & SqlText(Trim(CustDS.Tables(0).Rows(0).Item("Terms") & "")) & "'"
            s = s & ",UserID='" & SqlText(VELVATIXUser) & "'"
            s = s & ",OrderUserID='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "COUserID"))) & "'"
            If PbsinfoDS.Tables(0).Rows(0).Item("GLSalesYN") = True Then s = s & ",GLStatus='VELVATIX'"
            s = s & ",EnteredFrom='IE'"
            s = s & ",BatchNo=" & recBatchNo
            s = s & ",ABN='" & SqlText(Trim(CustDS.Tables(0).Rows(0).Item("ABN") & "")) & "'"
            ' A non-blank AuthCode adds a second SalesMan assignment with that code.
            If Trim(VELVATIX.getO(velvatixO, 1, "AuthCode")) > "" Then s = s & ",SalesMan='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "AuthCode"))) & "'"
            s = s & " where ID ='" & SqlText(InvSpec) & "'"
            VELVATIX.putD(s)
            ' Applies a credit to an existing invoice. The target invoice row "IE"+ApplyInvoiceNo
            ' for the same customer gains Paid and loses UnPaid by Total, and a positive InvPmt
            ' row with ChequeNo 'APPLY' records it.
            If InvType = "C" And ApplyInvoiceNo > "" Then
                'Record the Cash portion of the pmt in the InvPmt table
                Dim IeDS As New DataSet
                IeDS = VELVATIX.getD("Select ID, DueDate, InvNo from Pbstrans where ID='IE" & SqlText(Trim(ApplyInvoiceNo)) & "' and CustCode ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))) & "'")
                If IeDS.Tables(0).Rows.Count > 0 Then
                    c = "Update Pbstrans Set"
                    c = c & " Paid = Paid + " & Val(Total)
                    c = c & ",UnPaid = UnPaid - " & Val(Total)
                    c = c & ",TrnDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                    c = c & " where ID='IE" & SqlText(Trim(ApplyInvoiceNo)) & "' and CustCode ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))) & "'"
                    VELVATIX.putD(c)
                    c = "Insert Into InvPmt"
                    c = c & " (TrnDate,ApplyDate,CustSupp,Reference,Amount,ChequeNo,InvNo,Batch) Values ("
                    c = c & "'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                    ' The target's DueDate is cast to Date. A null value throws, and the Catch
                    ' then returns False.
                    Dim xx As Date = IeDS.Tables(0).Rows(0).Item("DueDate")
                    c = c & ",'" & xx.ToString("dd/MMM/yyyy") & "'"
                    c = c & ",'" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "BillTo"))) & "'"
                    c = c & ",'CR" & SqlText(Trim(InvoiceNo)) & "'"
                    c = c & "," & Val(Total)
                    c = c & ",'APPLY'"
                    c = c & ",'" & SqlText(Trim(IeDS.Tables(0).Rows(0).Item("InvNo") & "")) & "'"
                    c = c & "," & recBatchNo
                    c = c & ")"
                    VELVATIX.putD(c)
                End If
                'Record the Cash Credit in the InvPmt table BY setting the Paid and UnPaid accordingly
                Dim IeDS2 As New DataSet
                IeDS2 = VELVATIX.getD("Select ID, DueDate, InvNo from Pbstrans where ID='IE" & SqlText(Trim(InvoiceNo)) & "' and CustCode ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))) & "'")
                ' This block only runs when the target was found above. The credit's own "IE" row
                ' gets the opposite entry and a negative InvPmt row. For example, with Total 50, a
                ' credit row with Paid 0 and UnPaid -50 becomes Paid -50 and UnPaid 0, while the
                ' target's UnPaid drops by 50.
                If IeDS.Tables(0).Rows.Count > 0 And IeDS2.Tables(0).Rows.Count > 0 Then
                    c = "Update Pbstrans Set"
                    c = c & " Paid = Paid - " & Val(Total)
                    c = c & ",UnPaid = UnPaid + " & Val(Total)
                    c = c & ",TrnDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                    c = c & " where ID='IE" & SqlText(Trim(InvoiceNo)) & "' and CustCode ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))) & "'"
                    VELVATIX.putD(c)
                    c = "Insert Into InvPmt"
                    c = c & " (TrnDate,ApplyDate,CustSupp,Reference,Amount,ChequeNo,InvNo,Batch) Values ("
                    c = c & "'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                    Dim xx As Date = IeDS2.Tables(0).Rows(0).Item("DueDate")
                    c = c & ",'" & xx.ToString("dd/MMM/yyyy") & "'"
                    c = c & ",'" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "BillTo"))) & "'"
                    c = c & ",'CR" & SqlText(Trim(InvoiceNo)) & "'"
                    c = c & "," & -Val(Total)
                    c = c & ",'APPLY'"
                    c = c & ",'" & SqlText(Trim(IeDS2.Tables(0).Rows(0).Item("InvNo") & "")) & "'"
                    c = c & "," & recBatchNo
                    c = c & ")"
                    VELVATIX.putD(c)
                End If
            End If

            Return True

        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal. For example,
    ''' "it's" becomes "it''s".
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Class

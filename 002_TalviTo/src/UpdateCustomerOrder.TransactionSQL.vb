' Saves an order, consignment or quote into PBStrans from stock lines and header values held
' elsewhere in this partial class. PbsupdateSQL first totals the nett amount of each stock line
' under its tax code and chooses the transaction ID. It then either confirms that a recalled row
' exists or inserts a new row holding only that ID. Last, it writes every other column in one
' UPDATE that finds the row by ID, so the insert must come before it. SqlText escapes each text
' value placed in quotes, and Option Strict Off allows the implicit string-to-number conversions
' used throughout.
Option Strict Off
Option Explicit On

Partial Public Class UpdateCustomerOrder

    ''' <summary>
    ''' Sums line amounts per tax code, works out GST on labour and freight, and writes the whole
    ''' transaction row. Returns False and sets VELVATIX.errorMessage on any error.
    ''' </summary>
    Private Function PbsupdateSQL() As Boolean
        Try
            Dim i As Integer

            Dim QTax As Double
            Dim TaxA As Double = 0
            Dim TaxB As Double = 0
            Dim TaxC As Double = 0
            Dim TaxD As Double = 0
            Dim TaxE As Double = 0
            Dim TaxF As Double = 0
            Dim TaxG As Double = 0
            Dim TaxH As Double = 0
            Dim Inv As String
            Dim AccCode As String
            Dim VELVATIXDs As DataSet


            ' Lines are read from index 1 to the last index, so entry 0 of stkO is never added to
            ' any tax total.
            For i = 1 To stkO.Length - 1
                AccCode = Trim(VELVATIX.getO(stkO, i, "TaxCode"))
                ' The trimmed text is converted to Double implicitly, so a blank or non-numeric
                ' Nett throws, and the function returns False before anything is written.
                QTax = Trim(VELVATIX.getO(stkO, i, "Nett"))
                ' Blank codes, codes outside A to H and longer codes are counted under G.
                If AccCode < "A" Or AccCode > "H" Or Len(AccCode) > 1 Then AccCode = "G"

                ' For example, a line with code C and nett 12.50 adds 12.50 to TaxC, while a line
                ' with code X or AB adds its nett to TaxG.
                If AccCode = "A" Then
                    TaxA = TaxA + QTax
                End If
                If AccCode = "B" Then
                    TaxB = TaxB + QTax
                End If
                If AccCode = "C" Then
                    TaxC = TaxC + QTax
                End If
                If AccCode = "D" Then
                    TaxD = TaxD + QTax
                End If
                If AccCode = "E" Then
                    TaxE = TaxE + QTax
                End If
                If AccCode = "F" Then
                    TaxF = TaxF + QTax
                End If
                If AccCode = "G" Then
                    TaxG = TaxG + QTax
                End If
                If AccCode = "H" Then
                    TaxH = TaxH + QTax
                End If
            Next




            ' The prefix is QT for a quote, CT for an order with a consignment source, and CO for
            ' any other order, so packing slip 1045 on a plain order gives CO1045.
            If QOType = "O" Then


                If CsgnFrom > "" Then
                    Inv = "CT" & Trim(CStr(PackSlipNo))
                Else
                    Inv = "CO" & Trim(CStr(PackSlipNo))
                End If
            Else
                Inv = "QT" & Trim(CStr(PackSlipNo))
            End If

            ' On a recall, the stored row must already exist, and a missing ID throws before any
            ' write is made.
            If Recall > "" And Trim(VELVATIX.getO(velvatixO, 1, "ID")) > "" Then
                VELVATIXDs = New DataSet()
                VELVATIXDs = VELVATIX.getD("Select UID, ID, DueDate from PBStrans where ID = '" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "ID"))) & "'")
                If VELVATIXDs.Tables(0).Rows.Count = 0 Then
                    Throw New Exception("Order not found with ID " & Trim(VELVATIX.getO(velvatixO, 1, "ID")))
                End If
            Else

                ' The new row carries only its ID here, and the UPDATE below fills in the rest by
                ' matching that same ID.
                VELVATIX.putD("Insert Into PBStrans (ID) Values ('" & Inv & "')")
            End If
            ' The text s is built up field by field, with every later part starting with a comma.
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
            s = s & ",OrderNo ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo"))) & "'"
            s = s & ",RefNote ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "RefNote"))) & "'"
            s = s & ",OrderStatus ='" & SqlText(OrderStatus) & "'"
            ' Dates are written as text made of the day, the abbreviated month name and the year.
            s = s & ",DueDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",UserID ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "UserID"))) & "'"
            s = s & ",LastModified ='" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",Message ='" & SqlText(Note) & "'"
            s = s & ",PackSlip ='" & CStr(PackSlipNo) & "'"
            ' Only a value that converts to exactly 1 stores Cut = 1, and anything else, blank
            ' included, stores 0.
            If Val(VELVATIX.getO(velvatixO, 1, "Cut")) = 1 Then
                s = s & ",Cut = 1"
            Else
                s = s & ",Cut = 0"
            End If
            ' The ID is rewritten with the same prefix rule as Inv, so a recalled row takes the ID
            ' of the current order type.
            If QOType = "O" Then
                If CsgnFrom > "" Then
                    s = s & ",ID = '" & "CT" & Trim(CStr(PackSlipNo)) & "'"
                    s = s & ",TrnType = 'CT'"
                Else
                    s = s & ",ID = '" & "CO" & Trim(CStr(PackSlipNo)) & "'"
                    s = s & ",TrnType = 'CO'"
                End If
            Else
                s = s & ",ID = '" & "QT" & Trim(CStr(PackSlipNo)) & "'"
                s = s & ",TrnType = 'QT'"
            End If

            s = s & ",Reference = '" & SqlText(COReference) & "'"
            ' The parts tax is saved before SalesTax is overwritten with the total that includes
            ' labour and freight.
            PartSalesTax = SalesTax

            ' At a rate of 10, labour of 110 gives 11 tax when prices exclude GST, and 110 / 1.1 *
            ' 0.1 = 10 when prices include it.
            If Not GSTIncPrice Then
                LabourSalesTax = Val(Labour) * (PrimaryGSTRate / 100)
                FreightSalesTax = Val(Freight) * (PrimaryGSTRate / 100)
            Else
                LabourSalesTax = Val(Labour) / ((100 + PrimaryGSTRate) / 100) * (PrimaryGSTRate / 100)
                FreightSalesTax = Val(Freight) / ((100 + PrimaryGSTRate) / 100) * (PrimaryGSTRate / 100)
            End If
            SalesTax = PartSalesTax + LabourSalesTax + FreightSalesTax

            ' An exempt customer stores zero tax, yet the part, labour and freight tax figures are
            ' still subtracted in the GST-inclusive branch below.
            If CustomerDS.Tables(0).Rows(0).Item("GSTExempt") = True Then
                SalesTax = 0
            End If

            ' When prices include GST, each stored amount has its tax taken out, so freight of 22
            ' at 10% is stored as 20.
            If GSTIncPrice Then
                s = s & ",Subtotal = " & Val(SubTotal) - PartSalesTax
                s = s & ",SalesTax = " & Val(SalesTax)
                s = s & ",GST = " & Val(SalesTax)
                s = s & ",Freight = " & Val(Freight) - FreightSalesTax
                s = s & ",Labour = " & Val(Labour) + Invlabour - LabourSalesTax
                ' Parts is the subtotal less invoice labour and retail tax, and less the parts tax
                ' as well when prices include GST.
                s = s & ",Parts = " & Val(SubTotal) - Invlabour - RetailTax - PartSalesTax
            Else
                s = s & ",Subtotal = " & Val(SubTotal)
                s = s & ",SalesTax = " & Val(SalesTax)
                s = s & ",GST = " & Val(SalesTax)
                s = s & ",Freight = " & Val(Freight)
                s = s & ",Labour = " & Val(Labour) + Invlabour
                s = s & ",Parts = " & Val(SubTotal) - Invlabour - RetailTax
            End If
            s = s & ",Total = " & Total
            ' UnPaid starts out equal to the full total.
            s = s & ",UnPaid = " & Total
            s = s & ",Date = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
            ' EntryDate and EntryTime are written only when the UID field reads 0.
            If Trim(VELVATIX.getO(velvatixO, 1, "UID")) = 0 Then
                s = s & ",EntryDate = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                s = s & ",EntryTime = '" & VELVATIXDateDT.ToString("dd/MMM/yyyy HH:mm:ss") & "'"
            End If
            s = s & ",Profit = " & InvProfit
            s = s & ",RetailTax = " & RetailTax
            s = s & ",TaxA = " & TaxA
            s = s & ",TaxB = " & TaxB
            s = s & ",TaxC = " & TaxC
            s = s & ",TaxD = " & TaxD
            s = s & ",TaxE = " & TaxE
            s = s & ",TaxF = " & TaxF
            s = s & ",TaxG = " & TaxG
            s = s & ",TaxH = " & TaxH
            s = s & ",Items =" & CStr(Items)
            ' Ship, Arrival and JobStatus take the customer's Phone, Fax and ID from row 0 of
            ' CustomerDS, so that row must exist.
            s = s & ",Ship ='" & SqlText(CustomerDS.Tables(0).Rows(0).Item("Phone")) & "'"
            s = s & ",Arrival ='" & SqlText(CustomerDS.Tables(0).Rows(0).Item("Fax")) & "'"
            s = s & ",ABN ='" & SqlText(CustomerDS.Tables(0).Rows(0).Item("ABN")) & "'"
            s = s & ",Terms ='" & SqlText(CustomerDS.Tables(0).Rows(0).Item("Terms")) & "'"
            s = s & ",JobStatus ='" & SqlText(CustomerDS.Tables(0).Rows(0).Item("ID")) & "'"
            s = s & ",VelvatixTime ='" & Now.ToString("dd/MMM/yyyy HH:mm") & "'"
            ' For a consignment, CsgnFrom goes to Area and CsgnList goes to ToArea. Otherwise
            ' CsgnList goes to Area and ToArea is not changed.
            If CsgnFrom > "" Then
                s = s & ",Area ='" & SqlText(CsgnFrom) & "'"
                s = s & ",ToArea ='" & SqlText(CsgnList) & "'"
            Else
                s = s & ",Area ='" & SqlText(CsgnList) & "'"
            End If
            s = s & ",Packed = 0"
            s = s & ",Reason ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "HoldReason"))) & "'"
            If Val(VELVATIX.getO(velvatixO, 1, "Hold")) = 1 Then
                s = s & ",Hold = 1"
            Else
                s = s & ",Hold = 0"
            End If
            ' The copy count is raised by one inside the database itself rather than being set
            ' from a value held here.
            If Val(VELVATIX.getO(velvatixO, 1, "POSCopies")) > 0 Then
                s = s & ",PrintedCopies = PrintedCopies + 1"
            End If
            ' An authorisation code, when present, takes the place of the salesman from the
            ' header.
            If AuthCode > "" Then
                s = s & ",SalesMan = '" & SqlText(AuthCode) & "'"
            Else
                s = s & ",SalesMan ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "SalesMan"))) & "'"
            End If
            s = s & ",EnteredFrom ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "EnteredFrom"))) & "'"

            ' A recalled row is found by its stored ID, which may differ from Inv. Any other row
            ' is found by Inv.
            If Recall > "" And Trim(VELVATIX.getO(velvatixO, 1, "ID")) > "" Then
                s = s & " where ID = '" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "ID"))) & "'"
            Else
                s = s & " where ID = '" & Inv & "'"
            End If

            ' Any failure in this statement is caught below like every earlier error.
            VELVATIX.putD(s)
            PbsupdateSQL = True
        Catch ex As Exception
            ' Callers read the reason from VELVATIX.errorMessage when the result is False.
            VELVATIX.errorMessage = ex.Message
            PbsupdateSQL = False

        End Try

    End Function

    ' Doubles single quotes so a value can stand inside a quoted SQL literal.
    Private Function SqlText(ByVal value As Object) As String
        ' Nothing and DBNull both become an empty string, so null customer fields are written as
        ' ''.
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        ' For example, it's becomes it''s.
        Return Replace(CStr(value), "'", "''")
    End Function

End Class

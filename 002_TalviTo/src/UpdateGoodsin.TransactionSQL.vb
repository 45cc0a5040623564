' Writes one goods-in transaction from the order header held in row 1 of velvatixO into Pbstrans,
' then adds a matching InvPmt entry unless DelDocket is set. For a recall ("R") with a positive
' UID it updates that existing row; otherwise it inserts a stub row whose ID is "GI" plus the
' batch number, then fills every column with one UPDATE. For an edit ("E") with no back orders,
' the sales order's "SO" row is deleted first. It relies on class state set before the call
' (Recall, BackOrders, recBatchNo, SupplierDS, InfoDS, KitMfg, DelDocket, the consignment fields
' and the two dates). SqlText escapes quotes in the text values spliced into each SQL string.
Partial Public Class UpdateGoodsin

#Region "UpdateVelvatixDataBase"

    Private Function PbsupdateSQL() As Boolean

        Try

            If Recall = "E" And BackOrders = 0 Then
                ' The string comparison with "" is true only when the trimmed order number is
                ' non-empty, so a blank OrderNo skips the delete.
                If Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")) > "" Then
                    s = "Delete Pbstrans where ID ='SO" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo"))) & "'"
                    VELVATIX.putD(s)
                End If
            End If

            ' A recall must find its existing row by UID, and the exception stops the method
            ' before any update. Any other case inserts a stub carrying only the ID, so the UPDATE
            ' below has a row to match.
            If Recall = "R" And Val(VELVATIX.getO(velvatixO, 1, "UID")) > 0 Then
                Dim dsL8 As New DataSet
                dsL8 = VELVATIX.getD("Select UID, ID, DueDate from Pbstrans where UID = " & Val(VELVATIX.getO(velvatixO, 1, "UID")))
                If dsL8.Tables(0).Rows.Count = 0 Then
                    Throw New Exception("Del Dkt not found with UID " & Val(VELVATIX.getO(velvatixO, 1, "UID")))
                End If
            Else
                VELVATIX.putD("Insert Into Pbstrans (ID) Values ('GI" & recBatchNo & "')")
            End If

            s = "Update Pbstrans Set"
            ' Str puts a leading space before a non-negative number, and Trim removes it, so batch
            ' 57 gives ID 'GI57'.
            s &= " ID = 'GI" & Trim(Str(recBatchNo)) & "'"
            s &= ",TrnType = 'GI'"

            s &= ",SuppCode ='" & SqlText(Trim(SupplierCode)) & "'"
            s &= ",BillTo ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "BillTo"))) & "'"
            s &= ",Name ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Name"))) & "'"
            s &= ",Address1 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Address1"))) & "'"
            s &= ",Address2 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Address2"))) & "'"
            s &= ",Address3 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Address3"))) & "'"

            s &= ",DelNme ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "DelNme1"))) & "'"
            s &= ",DelAd1 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "DelAd1"))) & "'"
            s &= ",DelAd2 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "DelAd2"))) & "'"
            s &= ",DelAd3 ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "DelAd3"))) & "'"

            s &= ",InvNo ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "InvNo"))) & "'"
            s &= ",OrderNo ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo"))) & "'"
            s &= ",Reference ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Reference"))) & "'"
            s &= ",Ship ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "Ship"))) & "'"

            'ship date is the due date
            s &= ",ShipDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            ' Ship date and due date both take DueDateDT, written as day, abbreviated month name
            ' and four-digit year.
            s &= ",DueDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            s &= ",Date ='" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
            s &= ",EnterBy ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "EnterBy"))) & "'"
            s &= ",UserID ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "UserID"))) & "'"
            s &= ",LastModified ='" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
            s &= ",GLCode ='" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "GLCode"))) & "'"

            ' Kit manufacture or a delivery docket records the transaction with all money columns
            ' set to zero.
            If KitMfg = 1 Or DelDocket = 1 Then
                s &= ",SubTotal =0"
                s &= ",NSCogs =0"
                s &= ",Freight =0"
                s &= ",SalesTax =0"
                s &= ",GST =0"
                s &= ",Total =0"
            Else
                ' Val reads only the leading numeric part of the text, so "12.5x" gives 12.5 and
                ' non-numeric text gives 0.
                s &= ",SubTotal =" & Val(VELVATIX.getO(velvatixO, 1, "SubTotal"))
                s &= ",NSCogs =" & Val(VELVATIX.getO(velvatixO, 1, "NSCogs"))
                s &= ",Freight =" & Val(VELVATIX.getO(velvatixO, 1, "Freight"))
                s &= ",SalesTax =" & Val(VELVATIX.getO(velvatixO, 1, "SalesTax"))
                s &= ",GST =" & Val(VELVATIX.getO(velvatixO, 1, "SalesTax"))
                s &= ",Total =" & Val(VELVATIX.getO(velvatixO, 1, "Total"))
            End If

            'Only one posting method is used...... 

            'nogl Supplier: Msys transaction must not be posted to GL
            'glsys and goodsin:posting to stock/gl is done by nightly main
            'and all transactions with invoices become payments

            If SupplierDS.Tables(0).Rows(0).Item("NoGL") = False And DontUpdateSupplier = False Then
                ' When the supplier posts to GL and supplier updates are allowed, the total is
                ' left unpaid. Otherwise the row is marked paid in full, internal and not for GL.
                s &= ",UnPaid =" & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                s &= ",Paid = 0"
                s &= ",Internal = 0"
                s &= ",NOGL =0"
            Else
                s &= ",UnPaid =0"
                s &= ",Paid =" & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                s &= ",Internal = 1"
                s &= ",NOGL =1"
            End If

            '----------------------------------------------------------------------
            'FileStatus = "Y" means transaction has been saved as a complete entry 
            s &= ",FileStatus ='Y'"
            s &= ",BatchNo = " & recBatchNo

            ' A NoGL supplier, a kit-manufacturing supplier or an invoice number of exactly "DEL
            ' DKT" keeps the row from posting and suspends it.
            If SupplierDS.Tables(0).Rows(0).Item("NoGL") = True Or SupplierDS.Tables(0).Rows(0).Item("KitMfg") = True Or VELVATIX.getO(velvatixO, 1, "InvNo") = "DEL DKT" Then
                s &= ",DontPost = 1"
                s &= ",Suspended = 1"
            Else
                s &= ",DontPost = 0"
                s &= ",Suspended = 0"
            End If

            ' GLStatus is written only when the company GL flag is on, the supplier posts to GL
            ' and the invoice is not a delivery docket. In any other case the column keeps its
            ' existing value.
            If InfoDS.Tables(0).Rows(0).Item("GLYN") = True And SupplierDS.Tables(0).Rows(0).Item("NoGL") = False And VELVATIX.getO(velvatixO, 1, "InvNo") <> "DEL DKT" Then
                s &= ",GLStatus = 'VELVATIX'"
            End If

            '---------------------------------------------------------------------------
            s &= ",EnteredFrom = 'GI'"

            'Area may be transferred to another warehouse 
            If CsgnYN = True Then
                ' Consigned stock takes the consignment list as its area; otherwise it takes the
                ' consignment warehouse.
                s &= ",Area = '" & SqlText(CsgnList) & "'"
            Else
                s &= ",Area = '" & SqlText(CsgnWH) & "'"
            End If
            s &= ",GLUpdateStock = 1"

            ' The WHERE clause follows the same test as the branch above, so a recall updates its
            ' UID row and every other case updates the stub just inserted.
            If Recall = "R" And Val(VELVATIX.getO(velvatixO, 1, "UID")) > 0 Then
                s &= " where UID =" & Val(VELVATIX.getO(velvatixO, 1, "UID"))
            Else
                s &= " where ID ='GI" & Trim(Str(recBatchNo)) & "'"
            End If

            VELVATIX.putD(s)

            'add entry  for invpmt
            If DelDocket = 0 Then
                s = "Insert into InvPmt (TrnDate, ApplyDate, CustSupp,Reference,Amount,GST,Batch,GLCode) Values ("
                s &= "'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                s &= ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                s &= ",'" & SqlText(VELVATIX.getO(velvatixO, 1, "BillTo")) & "'"
                ' The reference joins "GI", the supplier code, a hyphen and the invoice number, so
                ' supplier ABC with invoice 123 gives 'GIABC-123'.
                s &= ",'GI" & SqlText(SupplierCode) & "-" & SqlText(Trim(VELVATIX.getO(velvatixO, 1, "InvNo"))) & "'"
                s &= "," & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                s &= "," & Val(VELVATIX.getO(velvatixO, 1, "SalesTax"))
                s &= "," & recBatchNo
                s &= ",'" & SqlText(VELVATIX.getO(velvatixO, 1, "GLCode")) & "'"
                s &= ")"

                VELVATIX.putD(s)
            End If
            ' True is reached only after every statement has run without throwing.
            Return True

        Catch ex As Exception
            ' Any failure returns False and leaves the message in VELVATIX.errorMessage. This method
            ' does not undo statements that already ran.
            VELVATIX.errorMessage = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, and each single quote is doubled, so O'Neil becomes O''Neil
    ''' and stays inside its quoted SQL literal.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

#End Region


End Class

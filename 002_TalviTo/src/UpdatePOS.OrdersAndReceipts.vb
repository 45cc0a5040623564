' Posts point-of-sale quotes, customer orders and receipts into the DAO tables. UpdateOrder posts
' an order through InfoUpdate or ProdReverse, then StkUpdate and Pbsupdate. It then drops the
' order header when no stock lines with an outstanding quantity remain. ProdReverse undoes the
' product and consignment on-order totals of a recalled quote or order line by line and deletes
' those lines. UpdateReceipt writes one cash-receipt row for a deposit, and DeleteQuote removes a
' quote's header and lines. Each function returns False on failure and leaves the message in
' errorMessage.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class UpdatePOS

    ''' <summary>
    ''' Removes a quote from Pbodb by its ID, which is "QT" plus the quote number, so QuoteNo 42
    ''' gives 'QT42'. The Pbstrans header and the Stktrans lines are both deleted, and no product
    ''' totals are touched.
    ''' </summary>
    Private Function DeleteQuote() As Boolean
        Try
            ' Suspend the quote
            ' From no.9 in POS flowcharts
            Pbodb.Execute("Delete * from Pbstrans where ID =" & "'" & "QT" & Trim(CStr(QuoteNo)) & "'", )
            Pbodb.Execute("Delete * from Stktrans where ID =" & "'" & "QT" & Trim(CStr(QuoteNo)) & "'", )
            DeleteQuote = True
        Catch ex As Exception
            ' Any failure in either delete lands here. The caller sees only False and the message
            ' in errorMessage.
            errorMessage = ex.Message
            DeleteQuote = False
        End Try
    End Function

    ''' <summary>
    ''' Posts a customer order keyed "CO" plus PackSlipNo. Each step must succeed in order, or an
    ''' exception stops the rest and the function returns False with the step's message prefixed.
    ''' </summary>
    Private Function UpdateOrder() As Boolean

        Dim SalesTr As DAO.Recordset
        Dim STrsql As String
        Dim Suspended As Integer
        Try
            If Recall = "" And Val(getO(velvatixO, 1, "Deposit")) = 0 Then
            Else
                ' a sale is being recalled
                ' <> 0 means this is a quote or a PO
            End If
            QOIType = "O"
            ' A recalled sale that did not come from a quote already has an order in the tables.
            ' Its old header is removed and its old lines are reversed out of the product totals
            ' before the new lines are posted. Otherwise the Info file is updated instead.
            If Recall > "" And Trim(getO(velvatixO, 1, "QRetrieve")) <> "QT" Then
                PboSet.Seek("=", "CO" & Trim(CStr(PackSlipNo)))
                If PboSet.NoMatch = False Then
                    ' Suspended is read before the header row is deleted, because ProdReverse
                    ' needs it to choose between customer-order and JC-order totals.
                    Suspended = PboSet.Fields("Suspended").Value
                    Pbodb.Execute("Delete * from Pbstrans where ID =" & "'" & "CO" & Trim(CStr(PackSlipNo)) & "'", )
                    If ProdReverse(Suspended) = False Then       'Update the Prod File
                        Throw New Exception("Error-ProdReverse " & errorMessage)
                    End If
                End If
            Else
                InfoUpdate()      'Update the Info file
            End If
            ' Stock lines are written before the sales transaction. Either failure throws with the
            ' shared error text.
            If StkUpdate() = False Then                     'Update the Stock file
                Throw New Exception("Error-StkUpdate " & VELVATIX.errorMessage)
            End If

            If Pbsupdate() = False Then                     'Update  SalesTrans
                Throw New Exception("Error-VELVATIXUpdate " & VELVATIX.errorMessage)
            End If
            ' Only lines with Ord > 0 count as outstanding. If every line of this order has Ord of
            ' zero or less, the CO header is deleted so no empty order stays behind.
            STrsql = "Select * from stktrans where ID =" & "'" & "CO" & Trim(CStr(PackSlipNo)) & "'" & " and Ord>0 "
            SalesTr = Pbodb.CreateDynaset(STrsql)
            If SalesTr.RecordCount = 0 Then
                Pbodb.Execute("Delete * from Pbstrans where ID =" & "'" & "CO" & Trim(CStr(PackSlipNo)) & "'", )
            End If
            SalesTr.Close()
            UpdateOrder = True
        Catch ex As Exception
            errorMessage = ex.Message
            UpdateOrder = False
        End Try
    End Function

    ''' <summary>
    ''' Adds one "CR" receipt row to Pbstrans in Pbsdb, built from the deposit amount and header
    ''' values in velvatixO. The table handle is closed in Finally whether the insert works or not.
    ''' </summary>
    Private Function UpdateReceipt() As Boolean                 'Used for deposits or payments on account

        Dim VELVATIXTrans As DAO.Recordset = Nothing
        Try
            VELVATIXTrans = Pbsdb.OpenTable("Pbstrans")
            VELVATIXTrans.Index = "ID"
            VELVATIX.AddNewRec(VELVATIXTrans)
            Infoset.MoveFirst()
            ' The first Info record is put through edit and update before the receipt fields are
            ' filled. If the edit fails, the receipt is abandoned before anything is saved.
            If VELVATIX.EditRec(Infoset) = False Then
                Throw New Exception("Error Update Receipt " & VELVATIX.errorMessage)
            End If
            VELVATIX.UpdateRec(Infoset)
            VELVATIXTrans.Fields("CustCode").Value = Trim(getO(velvatixO, 1, "CustCode"))
            VELVATIXTrans.Fields("Billto").Value = Trim(getO(velvatixO, 1, "BillTo"))
            VELVATIXTrans.Fields("Name").Value = VB.Left(Trim(getO(velvatixO, 1, "Name")), VELVATIXTrans.Fields("Name").Size)
            VELVATIXTrans.Fields("Received").Value = Val(getO(velvatixO, 1, "Deposit"))
            VELVATIXTrans.Fields("Date").Value = VelvatixDate
            VELVATIXTrans.Fields("DueDate").Value = Trim(getO(velvatixO, 1, "ShipDate"))
            ' Str puts a leading space before a positive number, which Trim removes. So recBatchNo
            ' 15 gives "CR15".
            VELVATIXTrans.Fields("ID").Value = "CR" & Trim(Str(recBatchNo))
            VELVATIXTrans.Fields("TrnType").Value = "CR"
            VELVATIXTrans.Fields("Date").Value = VelvatixDate
            ' The whole deposit is placed in the current ageing bucket, and the 30, 60 and 90 day
            ' buckets are zeroed.
            VELVATIXTrans.Fields("Apply0").Value = Val(getO(velvatixO, 1, "Deposit"))
            VELVATIXTrans.Fields("Apply30").Value = 0
            VELVATIXTrans.Fields("Apply60").Value = 0
            VELVATIXTrans.Fields("Apply90").Value = 0
            VELVATIXTrans.Fields("BatchNo").Value = recBatchNo
            VELVATIXTrans.Fields("PmtMethod").Value = VB.Left(Trim(getO(velvatixO, 1, "PmtType")), 1)
            ' Only payment types starting with "8" carry bank details. Each value is cut to its
            ' column's Size, so long input is truncated rather than rejected.
            If VB.Left(Trim(getO(velvatixO, 1, "PmtType")), 1) = "8" Then
                VELVATIXTrans.Fields("Drawer").Value = VB.Left(Trim(getO(velvatixO, 1, "Drawer")), VELVATIXTrans.Fields("Drawer").Size)
                VELVATIXTrans.Fields("Bank").Value = VB.Left(Trim(getO(velvatixO, 1, "Bank")), VELVATIXTrans.Fields("Bank").Size)
                VELVATIXTrans.Fields("Branch").Value = VB.Left(Trim(getO(velvatixO, 1, "Branch")), VELVATIXTrans.Fields("Branch").Size)
                VELVATIXTrans.Fields("Reference").Value = VB.Left(Trim(getO(velvatixO, 1, "Bankreference")), VELVATIXTrans.Fields("Reference").Size)
            End If
            VELVATIXTrans.Fields("PackSlip").Value = PackSlipNo
            ' Reference falls back to the pack-slip number for any other payment type, or when a
            ' type-8 payment has no bank reference.
            If VB.Left(Trim(getO(velvatixO, 1, "PmtType")), 1) <> "8" OrElse Trim(getO(velvatixO, 1, "Bankreference")) = "" Then VELVATIXTrans.Fields("Reference").Value = PackSlipNo
            VELVATIXTrans.Fields("EnteredFrom").Value = "POS"
            ' GLStatus is set only when GL sales integration is on and receipt integration is not
            ' switched off. Otherwise the field is left as AddNewRec created it.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
                VELVATIXTrans.Fields("GLStatus").Value = "VELVATIX"
            End If
            ' Appending "" turns a Null period or year into an empty string before assignment.
            VELVATIXTrans.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            VELVATIXTrans.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            VELVATIXTrans.Fields("UserID").Value = VB.Left(VELVATIXUser, VELVATIXTrans.Fields("UserID").Size)
            VELVATIXTrans.Fields("Area").Value = CsgnIE
            If VELVATIX.UpdateRec(VELVATIXTrans) = False Then
                Throw New Exception("Error UpdateReceipt " & VELVATIX.errorMessage)
            End If
            UpdateReceipt = True
        Catch ex As Exception
            errorMessage = ex.Message
            UpdateReceipt = False
        Finally
            If Not VELVATIXTrans Is Nothing Then VELVATIXTrans.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reverses the on-order effect of each stktrans line of the quote or order named by QRetrieve,
    ''' then deletes that line. Lines are walked in UID order, and Custset and Infoset must already
    ''' be on the right records.
    ''' </summary>
    Private Function ProdReverse(ByVal Suspended As Integer) As Boolean        'Used for retrieving suspended sales

        Dim SalesTr As DAO.Recordset = Nothing
        Dim STrsql As String
        Try
            STrsql = ""
            ' QRetrieve picks the ID: "QT" uses QuoteNo and "CO" uses PackSlipNo. Any other value
            ' leaves STrsql empty.
            If Trim(getO(velvatixO, 1, "QRetrieve")) = "QT" Then
                STrsql = "SELECT * FROM stktrans  WHERE ID = " & "'" & "QT" & Trim(CStr(QuoteNo)) & "'" & " Order By UID"
            End If
            If Trim(getO(velvatixO, 1, "QRetrieve")) = "CO" Then
                STrsql = "SELECT * FROM stktrans WHERE ID = " & "'" & "CO" & Trim(CStr(PackSlipNo)) & "'" & " Order By UID"
            End If
            SalesTr = Pbodb.OpenRecordset(STrsql)
            If SalesTr.RecordCount > 0 Then
                Do Until SalesTr.EOF
                    'get part details from prod
                    Prodset.Seek("=", Trim(SalesTr.Fields("Part").Value & ""))
                    If Prodset.NoMatch = False Then
                        If (VELVATIX.EditRec(Prodset)) = False Then
                            Throw New Exception("Error ProdReverse " & VELVATIX.errorMessage)
                        End If
                        ' Unsuspended sales for an active customer, or any sale under the BO
                        ' system, come off the customer-order totals. All others come off the
                        ' JC-order totals.
                        If Suspended = 0 And (Custset.Fields("Active").Value = True Or Infoset.Fields("BOSystem").Value = True) Then
                            ' For example, with CustOrdQty 10, LocalQty 5, CustOrdVal 20, Ord 3
                            ' and Price 2, the result is CustOrdQty 7, LocalQty 8 and CustOrdVal
                            ' 14. Val of the field joined with "" treats a Null as 0.
                            Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(SalesTr.Fields("Ord").Value & "")
                            Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("LocalQty").Value & "") + Val(SalesTr.Fields("Ord").Value & "")
                            Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - Val(SalesTr.Fields("Ord").Value & "") * Val(SalesTr.Fields("Price").Value & "")
                        Else    'jc ord
                            Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(SalesTr.Fields("Ord").Value & "")
                            Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("LocalQty").Value & "") + Val(SalesTr.Fields("Ord").Value & "")
                            Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - Val(SalesTr.Fields("Ord").Value & "") * Val(SalesTr.Fields("Price").Value & "")
                        End If
                        ' LocalVal is revalued from scratch at average cost: LocalQty 8 at AveCost
                        ' 1.5 gives 12.
                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        If CsgnYN Then
                            ' Consignment stock is keyed by part and area CsgnIE. A missing row is
                            ' created so the reversal still has somewhere to land.
                            CsgnSet.Seek("=", Trim(SalesTr.Fields("Part").Value & ""), CsgnIE)
                            If CsgnSet.NoMatch = False Then
                                If VELVATIX.EditRec(CsgnSet) = False Then
                                    Throw New Exception("Error ProdReverse " & VELVATIX.errorMessage)
                                End If
                            Else
                                If VELVATIX.AddNewRec(CsgnSet) = False Then
                                    Throw New Exception("Error ProdReverse " & VELVATIX.errorMessage)
                                End If
                                CsgnSet.Fields("Part").Value = Trim(SalesTr.Fields("Part").Value & "")
                                CsgnSet.Fields("Area").Value = CsgnIE
                            End If
                            If Suspended = 0 And (Custset.Fields("Active").Value = True Or Infoset.Fields("BOSystem").Value = True) Then
                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(SalesTr.Fields("Ord").Value & "")
                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - Val(SalesTr.Fields("Ord").Value & "") * Val(SalesTr.Fields("Price").Value & "")
                            Else
                                CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - Val(SalesTr.Fields("Ord").Value & "")
                                CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - Val(SalesTr.Fields("Ord").Value & "") * Val(SalesTr.Fields("Price").Value & "")
                            End If
                            ' Unlike the product record, consignment LocalQty is not incremented
                            ' but recomputed as InStkQty minus both order quantities. For example,
                            ' 20 - 7 - 0 = 13.
                            CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                            CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            If VELVATIX.UpdateRec(CsgnSet) = False Then
                                Throw New Exception("Error ProdReverse " & VELVATIX.errorMessage)
                            End If
                        End If
                        ' The product record is saved only after its consignment row, so a
                        ' consignment failure throws before Prodset is updated.
                        If VELVATIX.UpdateRec(Prodset) = False Then
                            Throw New Exception("Error ProdReverse " & VELVATIX.errorMessage)
                        End If
                    End If
                    'delete from stktrans
                    If VELVATIX.DeleteRec(SalesTr) = False Then
                        Throw New Exception("Error ProdReverse " & VELVATIX.errorMessage)
                    End If
                    ' The line is deleted even when its part was not found in Prodset. Moving next
                    ' after the delete advances past the removed row.
                    SalesTr.MoveNext()
                Loop
            End If
            ProdReverse = True
        Catch ex As Exception
            errorMessage = ex.Message
            ProdReverse = False
        Finally
            ' The recordset is closed on success and on error alike.
            If Not SalesTr Is Nothing Then SalesTr.Close()
        End Try
    End Function

End Class

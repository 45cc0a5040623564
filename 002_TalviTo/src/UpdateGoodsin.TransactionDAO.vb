' Records one goods-in transaction by reading the first row of velvatixO together with the
' supplier record and class-level flags such as Recall, BackOrders, KitMfg, DelDocket,
' DontUpdateSupplier and the consignment settings. The supplier is looked up first. An open order
' record may then be deleted, and a header in VelvatixSet is either edited or added, filled and
' saved. Unless the transaction is a delivery docket, a matching InvPmtSet entry is added
' afterwards. Every failure is raised as an exception and turned into errorMessage plus a False
' return.
Partial Public Class UpdateGoodsin

#Region "velvatix Database Update"
    ''' <summary>
    ''' Returns False with VELVATIX.errorMessage set on any failure. An unknown supplier aborts before
    ''' anything is deleted or written.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean
        Try
            ' Suppset must be positioned here because its current record is read again later for
            ' NoGL, Phone, Fax, Account and KitMfg.
            Suppset.Seek("=", SupplierCode)
            If Suppset.NoMatch Then
                Throw New Exception("Error VelvatixUpdate Supplier: " & SupplierCode & " not Found")
            End If

            ' For Recall "E" with no back orders, the order record whose ID is "SO" plus the
            ' trimmed OrderNo is deleted, so OrderNo " 1234 " seeks "SO1234". A blank OrderNo or a
            ' missing record skips the delete without raising an error.
            If Recall = "E" And BackOrders = 0 Then
                If Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")) > "" Then
                    PboSet.Index = "ID"
                    PboSet.Seek("=", "SO" & Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")))
                    If PboSet.NoMatch = False Then
                        If VELVATIX.DeleteRec(PboSet) = False Then
                            Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                        End If
                    End If
                End If
            End If

            ' Only Recall "R" with a positive UID edits an existing header, and a UID that is not
            ' found raises an error. Val turns non-numeric text into 0, so that case and every
            ' other Recall value add a new record.
            If Recall = "R" And Val(VELVATIX.getO(velvatixO, 1, "UID")) > 0 Then
                VelvatixSet.Index = "UID"
                VelvatixSet.Seek("=", Trim(VELVATIX.getO(velvatixO, 1, "UID")))
                If Not VelvatixSet.NoMatch Then
                    If VELVATIX.EditRec(VelvatixSet) = False Then
                        Throw New Exception("!Error VelvatixUpdate " & VELVATIX.errorMessage)
                    End If
                Else
                    Throw New Exception("Error VelvatixUpdate - Del Dkt with UID " & Trim(VELVATIX.getO(velvatixO, 1, "UID")) & " not found...")
                End If
            Else
                If VELVATIX.AddNewRec(VelvatixSet) = False Then
                    Throw New Exception("!Error VelvatixUpdate " & VELVATIX.errorMessage)
                End If
            End If

            ' Text fields are assigned only when the input is non-blank, so an edited record keeps
            ' its stored value for any blank input. Mid cuts the text to the field Size, so a
            ' 40-character name in a 30-character field keeps its first 30.
            VelvatixSet.Fields("SuppCode").Value = SupplierCode
            If Trim(VELVATIX.getO(velvatixO, 1, "BillTo")) > "" Then VelvatixSet.Fields("BillTo").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "BillTo")), 1, VelvatixSet.Fields("BillTo").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Name")) > "" Then VelvatixSet.Fields("Name").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Name")), 1, VelvatixSet.Fields("Name").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address1")) > "" Then VelvatixSet.Fields("Address1").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Address1")), 1, VelvatixSet.Fields("Address1").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address2")) > "" Then VelvatixSet.Fields("Address2").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Address2")), 1, VelvatixSet.Fields("Address2").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "Address3")) > "" Then VelvatixSet.Fields("Address3").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "Address3")), 1, VelvatixSet.Fields("Address3").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")) > "" Then VelvatixSet.Fields("OrderNo").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")), 1, VelvatixSet.Fields("OrderNo").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "InvNo")) > "" Then VelvatixSet.Fields("InvNo").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "InvNo")), 1, VelvatixSet.Fields("InvNo").Size)
            ' DueDate is the only text input assigned without cutting it to the field size.
            If Trim(VELVATIX.getO(velvatixO, 1, "DueDate")) > "" Then VelvatixSet.Fields("DueDate").Value = Trim(VELVATIX.getO(velvatixO, 1, "DueDate"))
            If Trim(VELVATIX.getO(velvatixO, 1, "EnterBy")) > "" Then VelvatixSet.Fields("EnterBy").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "EnterBy")), 1, VelvatixSet.Fields("EnterBy").Size)
            If Trim(VELVATIX.getO(velvatixO, 1, "GLCode")) > "" Then VelvatixSet.Fields("GLCode").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "GLCode")), 1, VelvatixSet.Fields("GLCode").Size)
            ' Str puts a leading space before a positive number and Trim removes it, so batch 57
            ' gives ID "GI57".
            VelvatixSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
            VelvatixSet.Fields("Trntype").Value = "GI"

            ' Val returns 0 for blank input and stops at the first non-numeric character, so
            ' "12.50x" is stored as 12.5.
            VelvatixSet.Fields("SubTotal").Value = Val(VELVATIX.getO(velvatixO, 1, "SubTotal"))
            VelvatixSet.Fields("NSCOGS").Value = Val(VELVATIX.getO(velvatixO, 1, "NSCogs"))
            VelvatixSet.Fields("Freight").Value = Val(VELVATIX.getO(velvatixO, 1, "Freight"))
            VelvatixSet.Fields("SalesTax").Value = Val(VELVATIX.getO(velvatixO, 1, "SalesTax"))
            VelvatixSet.Fields("GST").Value = 0
            VelvatixSet.Fields("GST").Value = Val(VELVATIX.getO(velvatixO, 1, "SalesTax"))
            VelvatixSet.Fields("Total").Value = Val(VELVATIX.getO(velvatixO, 1, "Total"))
            VelvatixSet.Fields("NoGL").Value = False

            ' When the supplier posts to the GL and supplier updates are allowed, the whole total
            ' is left unpaid. Otherwise it is recorded as fully paid and NoGL is set to True.
            If Suppset.Fields("NoGL").Value = False And Not DontUpdateSupplier Then
                VelvatixSet.Fields("Unpaid").Value = Val(VELVATIX.getO(velvatixO, 1, "Total"))
                VelvatixSet.Fields("Paid").Value = 0
                VelvatixSet.Fields("Internal").Value = False
            Else
                VelvatixSet.Fields("Unpaid").Value = 0
                VelvatixSet.Fields("Paid").Value = Val(VELVATIX.getO(velvatixO, 1, "Total"))
                VelvatixSet.Fields("NoGL").Value = True
            End If

            ' This block runs after the paid/unpaid choice so that it can zero those amounts for
            ' kit manufacture and delivery dockets. NSCOGS, SalesTax and GST are not cleared here.
            If KitMfg = 1 Or DelDocket = 1 Then
                VelvatixSet.Fields("SubTotal").Value = 0
                VelvatixSet.Fields("Freight").Value = 0
                VelvatixSet.Fields("Total").Value = 0
                VelvatixSet.Fields("Paid").Value = 0
                VelvatixSet.Fields("Unpaid").Value = 0
            End If

            If DontUpdateSupplier Then
                VelvatixSet.Fields("Internal").Value = True
            End If
            VelvatixSet.Fields("date").Value = VelvatixDate
            ' Appending "" turns a Null supplier field into an empty string, so Null or blank
            ' Phone, Fax and Account values are skipped rather than copied.
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then VelvatixSet.Fields("DelAd1").Value = Mid(Suppset.Fields("Phone").Value & "", 1, VelvatixSet.Fields("DelAd1").Size)
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then VelvatixSet.Fields("DelAd2").Value = Mid(Suppset.Fields("Fax").Value & "", 1, VelvatixSet.Fields("DelAd2").Size)
            If Trim(Suppset.Fields("Account").Value & "") > "" Then VelvatixSet.Fields("DelAd3").Value = Mid(Suppset.Fields("Account").Value & "", 1, VelvatixSet.Fields("DelAd3").Size)
            VelvatixSet.Fields("BatchNo").Value = recBatchNo

            ' This reassigns GLCode with the untrimmed input, which replaces the trimmed value
            ' written earlier.
            If Trim(VELVATIX.getO(velvatixO, 1, "GLCode")) > "" Then VelvatixSet.Fields("GLCode").Value = Mid(VELVATIX.getO(velvatixO, 1, "GLCode"), 1, VelvatixSet.Fields("GLCode").Size)

            If Trim(VELVATIXUser) > "" Then VelvatixSet.Fields("UserID").Value = Mid(VELVATIXUser, 1, VelvatixSet.Fields("UserID").Size)

            ' These defaults are overridden by the next block for NoGL or KitMfg suppliers and for
            ' the exact invoice text "DEL DKT".
            VelvatixSet.Fields("DontPost").Value = False
            VelvatixSet.Fields("Suspended").Value = False

            If Suppset.Fields("nogl").Value = True Or Suppset.Fields("KitMfg").Value = True Or VELVATIX.getO(velvatixO, 1, "InvNo") = "DEL DKT" Then
                VelvatixSet.Fields("DontPost").Value = True
                VelvatixSet.Fields("filestatus").Value = "Y"
                VelvatixSet.Fields("Suspended").Value = True
            End If

            ' GLStatus is set only when the company GL switch is on, the supplier posts to the GL,
            ' and the invoice is not "DEL DKT". Both this block and the previous one set
            ' filestatus to "Y".
            If Infoset.Fields("GLYN").Value = True And Suppset.Fields("NoGL").Value = False And Not VELVATIX.getO(velvatixO, 1, "InvNo") = "DEL DKT" Then
                VelvatixSet.Fields("GLStatus").Value = "VELVATIX"
                VelvatixSet.Fields("filestatus").Value = "Y"
            End If

            VelvatixSet.Fields("EnteredFrom").Value = "GI"

            ' For consignment, the list goes into Area and the warehouse into Arrival. Without
            ' consignment, the warehouse goes into Area.
            If CsgnYN = True Then
                If CsgnList > "" Then VelvatixSet.Fields("Area").Value = CsgnList
                If CsgnWH > "" Then VelvatixSet.Fields("Arrival").Value = CsgnWH
            Else
                If CsgnWH > "" Then VelvatixSet.Fields("Area").Value = CsgnWH
            End If

            VelvatixSet.Fields("GLUpdateStock").Value = True

            ' UpdateRec saves the header before any payment record is created.
            If VELVATIX.UpdateRec(VelvatixSet) = False Then
                Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
            End If
            ' A delivery docket gets no payment entry. Otherwise both TrnDate and ApplyDate take
            ' the due date.
            If DelDocket = 0 Then
                If VELVATIX.AddNewRec(InvPmtSet) = False Then
                    Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                End If

                InvPmtSet.Fields("TrnDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
                InvPmtSet.Fields("ApplyDate").Value = VELVATIX.getO(velvatixO, 1, "DueDate")
                If Trim(VELVATIX.getO(velvatixO, 1, "BillTo")) > "" Then InvPmtSet.Fields("CustSupp").Value = VELVATIX.getO(velvatixO, 1, "BillTo")
                ' The reference joins "GI", the supplier code and the trimmed invoice number, so
                ' supplier "S01" with invoice "778" gives "GIS01-778", cut to the field size.
                If Trim(VELVATIX.getO(velvatixO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Reference").Value = Mid("GI" & SupplierCode & "-" & Trim(VELVATIX.getO(velvatixO, 1, "InvNo")), 1, InvPmtSet.Fields("Reference").Size)
                InvPmtSet.Fields("Amount").Value = Val(VELVATIX.getO(velvatixO, 1, "Total"))
                If Trim(VELVATIX.getO(velvatixO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Invno").Value = Mid(Trim(VELVATIX.getO(velvatixO, 1, "InvNo")), 1, InvPmtSet.Fields("Invno").Size)
                InvPmtSet.Fields("GST").Value = Val(VELVATIX.getO(velvatixO, 1, "SalesTax"))
                InvPmtSet.Fields("Batch").Value = recBatchNo
                If Trim(VELVATIX.getO(velvatixO, 1, "GLCode")) > "" Then InvPmtSet.Fields("GLCode").Value = VELVATIX.getO(velvatixO, 1, "GLCode")

                If VELVATIX.UpdateRec(InvPmtSet) = False Then
                    Throw New Exception("Error VelvatixUpdate " & VELVATIX.errorMessage)
                End If
            End If
            Return True
        Catch ex As Exception
            ' Every exception raised above ends here, so the caller sees only False and reads the
            ' reason from VELVATIX.errorMessage.
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class

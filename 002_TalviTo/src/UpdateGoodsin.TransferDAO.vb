' Completes a branch transfer by moving stock out of the TRNST transit area and into the receiving
' warehouse named by CsgnList, working through DAO recordsets on Pbsdb. Header values (InvNo,
' Freight, SubTotal) come from row 1 of velvatixO, and line values come from rows of stkO. The
' Pbstrans consignment header and, for each line, the CG and CT stock transactions are re-pointed
' from transit to CsgnList. For each line whose part is found in Prodset, the TRNST consignment
' record is reduced. The warehouse consignment record is then increased with cost averaging,
' locations may be synced, and the product totals are rebuilt. Prodset, CsgnSet, Businfoset and
' Pbsdb are shared class state that must be open before the call.
Imports DAO
Imports System.Math
Imports System.Data.SqlClient
Partial Public Class UpdateGoodsin

#Region "Variables"
#End Region

    ''' <summary>
    ''' Moves one transfer out of transit into the receiving warehouse. Any failure sets
    ''' VELVATIX.errorMessage and returns False. No transaction is opened here, so records already saved
    ''' before a failure stay saved.
    ''' </summary>
    Private Function CsgnTfrUpdateDAO() As Boolean
        '************************************************************
        ' Update Goods from Consignment
        ' Use data from DBase
        '************************************************************

        Try

            Dim SQLQ As String
            Dim WHQty As Double, OldAveCost As Single
            Dim amountin As Integer
            Dim Consignmentrecord As DAO.Recordset  'Consignment record
            Dim StockTransrecord As DAO.Recordset  'Stock transaction record
            Dim ProdCost, Cost, WHCost, CsgnProdCost As Double
            Dim ConsignLvl, StockLvl, GRNTot As Single
            Dim Suppamt As Single
            Dim prodrecno As String
            Dim StkupRef As Boolean
            Dim j As Integer
            Dim WH As String

            SQLQ = "Select * from pbstrans where CustCode = '" & _
               Replace(Trim(CsgnList), "'", "''") & _
               "' and (ID LIKE 'CG*' and Area='" & _
               Replace(CsgnFrom, "'", "''") & _
               "' and ToArea='TRNST' and InvNo='" & _
               Replace(Trim(VELVATIX.getO(velvatixO, 1, "InvNo")), "'", "''") & _
               "') order by Duedate desc"
            ' Update VELVATIXTranfile
            Consignmentrecord = Pbsdb.OpenRecordset("Select * from Pbstrans where ID='CG" & _
                Replace(Trim(VELVATIX.getO(velvatixO, 1, "InvNo")), "'", "''") & "' and CustCode = '" & _
               Replace(Trim(CsgnList), "'", "''") & "'")
            Try
                ' The header is matched only on ID 'CG'+InvNo and CustCode. When there is no
                ' match, this step is skipped and the lines below are still processed.
                If Consignmentrecord.RecordCount > 0 Then
                    Consignmentrecord.MoveFirst()
                    If VELVATIX.EditRec(Consignmentrecord) = False Then
                        Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                    End If
                    ' Re-points the header's destination to the receiving warehouse. This is the
                    ' same CsgnList code the header was matched on as CustCode.
                    Consignmentrecord.Fields("TOArea").Value = CsgnList
                    If VELVATIX.UpdateRec(Consignmentrecord) = False Then
                        Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                    End If
                End If
            Finally
                ' Runs in a Finally block, so the header recordset is closed even when the edit or
                ' update throws.
                Consignmentrecord.Close()
            End Try
            ' end of Update PBStranfile
            CsgnProdCost = 0
            ' Multiplier on the quantity passed to updateLcnDAO. At 1, the location receives
            ' exactly the Supp quantity.
            amountin = 1
            ' Seek on Prodset needs the Part index to be current. It is set once here, before the
            ' loop.
            Prodset.Index = "Part"
            ' The loop starts at 1, so stkO element 0 is never read as a stock line.
            For j = 1 To stkO.Length - 1
                StkupRef = False
                ' This is a string comparison. Rows whose Part is empty or blank do not sort above
                ' twenty spaces, so they are skipped.
                If VELVATIX.getO(stkO, j, "Part") > Space(20) Then
                    prodrecno = Trim(VELVATIX.getO(stkO, j, "Part"))
                    Prodset.Seek("=", prodrecno)
                    ' Parts not found in Prodset are skipped without an error, and none of their
                    ' records are touched.
                    If Prodset.NoMatch = False Then
                        Suppamt = Val(VELVATIX.getO(stkO, j, "Supp"))
                        ProdCost = Val(VELVATIX.getO(stkO, j, "PreTax"))
                        ' Freight is spread only when the BranchTransferFreight setting is on and
                        ' Freight, SubTotal and the line's Supp are all positive. The positive
                        ' checks also prevent division by zero below.
                        If Businfoset.Fields("BranchTransferFreight").Value = True _
                         And (Val(VELVATIX.getO(velvatixO, 1, "Freight")) > 0 And Val(VELVATIX.getO(velvatixO, 1, "SubTotal")) > 0 _
                         And Val(VELVATIX.getO(stkO, j, "Supp")) > 0) Then

                            ' Gives the per-unit freight share in proportion to the line's Nett.
                            ' Example: Freight 50, Nett 200, SubTotal 1000, Supp 4 gives
                            ' 50*200/1000/4 = 2.5 added to each unit's cost.
                            Cost = Val(VELVATIX.getO(velvatixO, 1, "Freight")) _
                                   * Val(VELVATIX.getO(stkO, j, "Nett")) _
                                    / Val(VELVATIX.getO(velvatixO, 1, "SubTotal")) _
                                     / Val(VELVATIX.getO(stkO, j, "Supp"))
                        Else
                            Cost = 0
                        End If
                        ' Do the consignment file update
                        CsgnSet.Seek("=", prodrecno, "TRNST")
                        ' A found TRNST record is edited in place. Otherwise a new one is created
                        ' with its Part and Area keys set, so the subtraction below can drive it
                        ' negative.
                        If CsgnSet.NoMatch = False Then
                            If VELVATIX.EditRec(CsgnSet) = False Then
                                Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                            End If
                        Else
                            ' Create new consignment record
                            If VELVATIX.AddNewRec(CsgnSet) = False Then
                                Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                            End If
                            CsgnSet.Fields("Part").Value = prodrecno
                            CsgnSet.Fields("Area").Value = "TRNST"
                        End If
                        ' Reduce the consignment level at TRNST
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(VELVATIX.getO(stkO, j, "Supp"))
                        ConsignLvl = Val(CsgnSet.Fields("InStkQty").Value & "")
                        ' also adjust value - the Closebranch does not pick it up correctly
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                        ' Free quantity is stock less customer and job orders. Both it and its
                        ' value use the unchanged AveCost of the transit record.
                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                        StockLvl = Val(CsgnSet.Fields("InStkqty").Value & "")
                        ' The TRNST record must be saved before the Seek below, because Seek moves
                        ' CsgnSet to another record and a pending edit would not carry over.
                        If VELVATIX.UpdateRec(CsgnSet) = False Then
                            Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                        End If
                        ' The receiving warehouse is the same code used as CustCode and as the new
                        ' ToArea.
                        WH = CsgnList
                        CsgnSet.Seek("=", prodrecno, WH)
                        ' As for TRNST, a missing warehouse record is created with its Part and
                        ' Area set before quantities are added.
                        If CsgnSet.NoMatch = False Then
                            If VELVATIX.EditRec(CsgnSet) = False Then
                                Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                            End If
                        Else
                            ' Create new consignment record at the WH
                            If VELVATIX.AddNewRec(CsgnSet) = False Then
                                Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                            End If
                            CsgnSet.Fields("Part").Value = prodrecno
                            CsgnSet.Fields("Area").Value = WH
                        End If
                        ' The quantity and cost are captured before the receipt is added, because
                        ' the averaging below needs the old stock value.
                        WHQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                        WHCost = Val(CsgnSet.Fields("AveCost").Value & "")
                        ' Increase consignment level at the WH
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Val(VELVATIX.getO(stkO, j, "Supp"))
                        ' GRNTot is the warehouse quantity after the receipt. It is written later
                        ' as WHQty on the CT stock transaction.
                        GRNTot = Val(CsgnSet.Fields("InStkQty").Value & "")
                        ' Zero or negative Supp (credits) leave LastCost and AveCost untouched,
                        ' and only the quantity changes.
                        If Suppamt > 0 Then
                            'Not a credit
                            CsgnSet.Fields("LastCost").Value = ProdCost + Cost
                            ' Do cost averaging
                            Dim newamt As Double
                            newamt = Val(CsgnSet.Fields("InStkQty").Value & "")
                            ' Falls back to the incoming unit cost when the old cost is zero or
                            ' either quantity is below 1. This avoids averaging against empty or
                            ' negative stock.
                            If WHCost = 0 Or WHQty < 1 Or newamt < 1 Then
                                ' If no cost, or stock was less than zero use last cost
                                CsgnSet.Fields("AveCost").Value = ProdCost + Cost
                            Else
                                ' Weighted average of old stock and receipt. Example: WHQty 10 at
                                ' 5, Suppamt 4 at 8, newamt 14 gives (50+32)/14 ≈ 5.857.
                                CsgnSet.Fields("AveCost").Value = ((WHQty * WHCost) _
                                 + (Suppamt * (ProdCost + Cost))) / newamt
                            End If
                        End If
                        ' also adjust value - the Closebranch does not pick it up correctly
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                        ' These fields are recomputed after averaging, so LocalQty and LocalVal
                        ' reflect the new quantity and cost.
                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                        'Update location information for the consignment record
                        If Businfoset.Fields("SyncLocationQty").Value = True Then

                            ' Under location sync, a blank warehouse location becomes "TBA" so
                            ' updateLcnDAO always receives a location.
                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then  ' Not in global
                                CsgnSet.Fields("Location").Value = "TBA"
                            End If
                            ' A blank product location is also set to "TBA". It is saved at once
                            ' with its own edit and update, while CsgnSet is still being edited.
                            If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                If VELVATIX.EditRec(Prodset) = False Then
                                    Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                                End If
                                Prodset.Fields("Location").Value = "TBA"
                                If VELVATIX.UpdateRec(Prodset) = False Then
                                    Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                                End If
                            End If

                            ' For the CsgnWH warehouse, the product's location is used. For any
                            ' other warehouse, the consignment record's location is used.
                            If WH = CsgnWH Then
                                rc = updateLcnDAO(Pbsdb, prodrecno, WH, Trim(Prodset.Fields("Location").Value & ""), Val(VELVATIX.getO(stkO, j, "Supp")) * amountin)
                            Else
                                rc = updateLcnDAO(Pbsdb, prodrecno, WH, Trim(CsgnSet.Fields("Location").Value & ""), Val(VELVATIX.getO(stkO, j, "Supp")) * amountin)
                            End If
                        End If
                        ' Update information in consignment record at branch
                        If VELVATIX.UpdateRec(CsgnSet) = False Then
                            Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                        End If
                        ' Update information in Prod record
                        If VELVATIX.EditRec(Prodset) = False Then
                            Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                        End If
                        'Update main product record
                        Prodset.Fields("InStkQty").Value = addCsgnDAO(Pbsdb, prodrecno)
                        ' Despite its name, OldAveCost holds a quantity: the product's stock
                        ' before this line. Example: a rebuilt InStkQty of 20 with Suppamt 4 gives
                        ' 16.
                        OldAveCost = Val(Prodset.Fields("InStkQty").Value & "") - Suppamt ' Remove this GRN to get stock level before adjustment
                        ' Product average cost is recomputed only when freight was applied.
                        ' Without freight, the transfer moves stock at the existing product cost.
                        If Cost > 0 Then
                            ' Do cost averaging
                            Dim NewVal As Double, newamt As Single
                            newamt = Val(Prodset.Fields("InStkQty").Value & "")
                            NewVal = Val(Prodset.Fields("AveCost").Value & "")
                            If NewVal = 0 Or OldAveCost < 1 Or newamt < 1 Then
                                ' If no cost, or stock was less than zero use last cost
                                Prodset.Fields("AveCost").Value = ProdCost + Cost
                            Else
                                ' Example: 16 units at 5 plus 4 units at 7.5 over 20 units gives
                                ' (80+30)/20 = 5.5.
                                Prodset.Fields("AveCost").Value = ((OldAveCost * NewVal) _
                                 + (Suppamt * (ProdCost + Cost))) / newamt
                            End If
                        End If
                        ' At product level, only customer orders are subtracted. Job orders are
                        ' not subtracted here, unlike the consignment records.
                        Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InStkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "")
                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        If VELVATIX.UpdateRec(Prodset) = False Then
                            Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                        End If

                        ' update Stock TransFile - *** This should refer to Pbstrans
                        SQLQ = "Select * from Stktrans where Reference = '" & _
                           Replace(Trim(CsgnList), "'", "''") & _
                           "' and (ID LIKE 'CG*' and FromArea='" & _
                           Replace(CsgnFrom, "'", "''") & _
                           "' and ToArea='TRNST' and InvNo='" & _
                           Replace(Trim(VELVATIX.getO(velvatixO, 1, "InvNo")), "'", "''") & _
                           "') order by Duedate desc"

                        ' This query has no Part filter, so the same latest-due CG transaction is
                        ' matched and re-pointed on every line of the loop.
                        StockTransrecord = Pbsdb.OpenRecordset(SQLQ)
                        If StockTransrecord.RecordCount > 0 Then
                            StockTransrecord.MoveFirst()
                            If VELVATIX.EditRec(StockTransrecord) = False Then
                                Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                            End If
                            StockTransrecord.Fields("TOArea").Value = CsgnList
                            If VELVATIX.UpdateRec(StockTransrecord) = False Then
                                Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                            End If
                        End If
                        ' Each per-line recordset is closed before the variable is reused for the
                        ' CT query.
                        StockTransrecord.Close()
                        ' end of Update Stock TransFile

                        ' update Stock TransFile - *** This should refer to Pbstrans
                        SQLQ = "Select * from Stktrans where Reference = '" _
                        & Replace(Trim(CsgnList), "'", "''") & "' and (ID LIKE 'CT*' and " _
                        & "FromArea='" & Replace(CsgnFrom, "'", "''") & "' and " _
                        & "ToArea='TRNST' and " _
                        & "InvNo='" & Replace(Trim(VELVATIX.getO(velvatixO, 1, "InvNo")), "'", "''") & "' and Part='" & Replace(prodrecno, "'", "''") & "') order by Duedate desc"
                        ' This query is filtered by Part, so each line updates only its own
                        ' latest-due CT stock transaction.
                        StockTransrecord = Pbsdb.OpenRecordset(SQLQ)
                        If StockTransrecord.RecordCount > 0 Then
                            StockTransrecord.MoveFirst()
                            If VELVATIX.EditRec(StockTransrecord) = False Then
                                Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                            End If
                            StockTransrecord.Fields("TOArea").Value = CsgnList
                            ' Records the warehouse quantity after this receipt on the
                            ' transaction.
                            StockTransrecord.Fields("WHQty").Value = GRNTot
                            If VELVATIX.UpdateRec(StockTransrecord) = False Then
                                Throw New Exception("Error CsgnTfrUpdate " & VELVATIX.errorMessage)
                            End If
                        End If
                        StockTransrecord.Close()
                        ' end of Update Stock TransFile
                    End If
                End If
            Next
            ' True is returned only after every stkO row has been processed without an exception.
            Return True
        Catch ex As Exception
            ' The message is passed on through VELVATIX.errorMessage. The caller must check for the
            ' False result.
            VELVATIX.errorMessage = ex.Message
            ' Records already saved by earlier steps or lines are not reversed when False is
            ' returned.
            Return False
        End Try
        ' End CsgnTfrUpdate
    End Function
End Class

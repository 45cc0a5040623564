' Moves consignment stock for each invoice line from the CsgnFrom area to CsgnList, or to 'TRNST'.
' It does this in two parallel ways: CsgnStkUpdateDAO works on open DAO recordsets (Prodset,
' CsgnSet, Businfoset), and CsgnStkUpdateSQL builds SQL text that it runs through getD reads and
' putD writes. For each line, both versions subtract from the source ProdCsgn row and add to the
' destination row, creating either row if it is missing. They then recompute value and local
' quantities, optionally move bin quantities, and refresh the Product record. Each line then gets
' a 'CG' and a 'CT' transaction record, with the class-level CsgnQty holding the source quantity
' and then the destination quantity for those calls.
Option Strict Off
Option Explicit On
Partial Public Class UpdateInvoice

    ''' <summary>
    ''' DAO version. It relies on Prodset, CsgnSet, Businfoset and StkSet already being open, and on
    ''' CsgnSet's current index taking two keys (part, area), because only Prodset's index is set
    ''' here. It returns True only if every line and both of its transaction writes succeed. The
    ''' first failure stops the loop, and updates already made for earlier lines stay in place.
    ''' </summary>
    Private Function CsgnStkUpdateDAO() As Boolean

        ' Destination quantity after the move. It is declared outside the loop, so a line that
        ' skips the stock block reuses the previous line's value (0 before any) when CsgnQty is
        ' set for the CT record.
        Dim CsgnQtyLast As Single
        ' Source quantity after the subtraction; also the base of the product's LocalQty.
        Dim CsgnQtyNew As Single
        Dim IncCsgnNo As Integer
        Dim AreaCode As String

        ' True only when the part exists in Product; passed to both TrnUpdateDAO calls.
        Dim OrdErr2 As Boolean
        Dim CsgnSumerySet As DAO.Recordset


        Try
            CsgnSumerySet = Pbodb.OpenRecordset("Stktrans")
            CsgnSumerySet.Index = "UID"

            InvProfit = 0
            ' Fixed at 1, so each location adjustment is exactly minus or plus Supp.
            IncCsgnNo = 1

            Prodset.Index = "Part"
            ' Entry 0 of stkO is skipped. An stkO with fewer than two entries runs no iterations
            ' and returns True, while a Nothing stkO raises on .Length and is reported as False.
            For sc As Integer = 1 To stkO.Length - 1
                AreaCode = getO(stkO, sc, "Part")

                ' The string compare below tests against 20 spaces: an empty part, or one of up to
                ' 20 spaces, is not greater, so that line only gets its transaction records.
                OrdErr2 = False

                '================= Update CSGN ============
                If (AreaCode > Space(20)) Then


                    ' A part missing from Product skips all stock changes but still gets both
                    ' transaction records, with OrdErr2 False.
                    Prodset.Seek("=", AreaCode)
                    If Not Prodset.NoMatch Then
                        OrdErr2 = True
                        ' Source row is keyed by part and CsgnFrom; a missing row is created, so
                        ' the subtraction starts from zero.
                        CsgnSet.Seek("=", AreaCode, CsgnFrom)

                        If Not CsgnSet.NoMatch Then

                            If EditRec(CsgnSet) = False Then
                                Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                            End If
                        Else

                            If AddNewRec(CsgnSet) = False Then
                                Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                            End If

                            CsgnSet.Fields("Part").Value = AreaCode
                            CsgnSet.Fields("Area").Value = CsgnFrom

                        End If


                        ' Val(field & "") turns a Null field on a new row into 0. Example:
                        ' InStkQty 12 and Supp 5 give 7; with CustOrdQty 2 and JCOrdQty 1,
                        ' LocalQty is 4, and AveCost 3 gives InstkVal 21 and LocalVal 12.
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(getO(stkO, sc, "Supp"))
                        ' CsgnQty carries this source quantity into the CG transaction call below.
                        CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")

                        'UPDATE INSTkValue
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                        'And LocalQty = InStkQty - CustOrdQty - JCOrdQty
                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")

                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                        CsgnQtyNew = Val(CsgnSet.Fields("InStkqty").Value & "")
                        ' With location syncing on, a blank location on the area row or on the
                        ' product becomes 'TBA' before the bin quantity moves, so updateLcnDAO
                        ' gets a non-blank location.
                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                CsgnSet.Fields("Location").Value = "TBA"
                            End If


                            If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                ' The product edit runs while CsgnSet's edit is still pending;
                                ' CsgnSet's new Location is saved by the UpdateRec after this
                                ' block.
                                If EditRec(Prodset) = False Then
                                    Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                                End If

                                Prodset.Fields("Location").Value = "TBA"

                                If UpdateRec(Prodset) = False Then
                                    Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                                End If
                            End If

                            ' When the area equals CsgnWH the bin comes from the product record,
                            ' otherwise from the area's own row. The quantity is negative because
                            ' stock leaves CsgnFrom.
                            If CsgnFrom = CsgnWH Then
                                rc = updateLcnDAO(Pbsdb, AreaCode, CsgnFrom, Trim(Prodset.Fields("Location").Value & ""), -(Val(getO(stkO, sc, "Supp")) * IncCsgnNo))
                            Else
                                rc = updateLcnDAO(Pbsdb, AreaCode, CsgnFrom, Trim(CsgnSet.Fields("Location").Value & ""), -(Val(getO(stkO, sc, "Supp")) * IncCsgnNo))
                            End If

                        End If

                        ' Saves the source row, including any 'TBA' location, before CsgnSet is
                        ' re-seeked to the destination.
                        If UpdateRec(CsgnSet) = False Then
                            Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                        End If

                        ' The destination defaults to CsgnList. It becomes 'TRNST' only when
                        ' isTransitAreaDAO is true and CsgnList's CsgnArea record has
                        ' UseTransitArea set.
                        Dim ToArea As String
                        ToArea = CsgnList
                        If isTransitAreaDAO(CsgnFrom, CsgnList) = True Then
                            Dim SetArea As DAO.Recordset
                            ' CsgnArea is opened for each line and closed right after the lookup.
                            SetArea = Pbsdb.OpenTable("CsgnArea")
                            SetArea.Index = "Area"
                            SetArea.Seek("=", CsgnList)
                            If Not SetArea.NoMatch Then
                                If SetArea.Fields("UseTransitArea").Value = True Then
                                    ToArea = "TRNST"
                                End If
                            End If
                            SetArea.Close()
                        End If
                        ' Same find-or-create as for the source, now for the destination area, and
                        ' Supp is added instead of subtracted.
                        CsgnSet.Seek("=", AreaCode, ToArea)

                        If Not CsgnSet.NoMatch Then

                            If EditRec(CsgnSet) = False Then
                                Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                            End If
                        Else

                            If AddNewRec(CsgnSet) = False Then
                                Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                            End If

                            CsgnSet.Fields("Part").Value = AreaCode
                            CsgnSet.Fields("Area").Value = ToArea

                        End If


                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Val(getO(stkO, sc, "Supp"))


                        ' Destination quantity, later passed to the CT transaction through
                        ' CsgnQty.
                        CsgnQtyLast = Val(CsgnSet.Fields("InStkQty").Value & "")

                        'UPDATE INSTkValue
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                        'And LocalQty = InStkQty - CustOrdQty - JCOrdQty
                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")

                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                        If Businfoset.Fields("SyncLocationQty").Value = True Then

                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                CsgnSet.Fields("Location").Value = "TBA"
                            End If


                            If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                If EditRec(Prodset) = False Then
                                    Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                                End If

                                Prodset.Fields("Location").Value = "TBA"

                                If UpdateRec(Prodset) = False Then
                                    Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                                End If
                            End If


                            ' Mirrors the source branch, using ToArea in place of CsgnFrom and a
                            ' positive quantity.
                            If ToArea = CsgnWH Then
                                rc = updateLcnDAO(Pbsdb, AreaCode, ToArea, Trim(Prodset.Fields("Location").Value & ""), Val(getO(stkO, sc, "Supp")) * IncCsgnNo)
                            Else
                                rc = updateLcnDAO(Pbsdb, AreaCode, ToArea, Trim(CsgnSet.Fields("Location").Value & ""), Val(getO(stkO, sc, "Supp")) * IncCsgnNo)
                            End If

                        End If

                        If UpdateRec(CsgnSet) = False Then
                            Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                        End If

                        ' Prodset is still on the part found by the first seek; the location edits
                        ' above do not move it.
                        If EditRec(Prodset) = False Then
                            Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                        End If

                        'UPDATE STOCK QTYS & Value IN PRODUCT FILE
                        Prodset.Fields("InStkQty").Value = addCsgnDAO(Pbsdb, AreaCode)


                        ' InStkQty is taken from addCsgnDAO for the part, while LocalQty is based
                        ' on CsgnQtyNew, the source quantity after the move. Example: 7 - 2 - 1
                        ' gives 4.
                        Prodset.Fields("LocalQty").Value = CsgnQtyNew - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")

                        'UPDATE LOCAL VALUE IN PRODUCT FILE
                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")


                        If UpdateRec(Prodset) = False Then
                            Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                        End If

                    End If
                    ' Reset for every part that passes the blank check, whether or not the product
                    ' was found.
                    InvProfit = 0.0#

                End If

                '==========================================

                If Not TrnUpdateDAO(StkSet, sc, "CG", OrdErr2) Then

                    Throw New Exception("Error-TrnUpdate " & errorMessage)

                End If

                ' The CG record above was written while CsgnQty held the source quantity;
                ' switching to CsgnQtyLast gives the CT record the destination quantity.
                CsgnQty = CsgnQtyLast
                If Not TrnUpdateDAO(StkSet, sc, "CT", OrdErr2) Then


                    Throw New Exception("Error-TrnUpdate " & errorMessage)


                End If

            Next

            CsgnStkUpdateDAO = True

        Catch ex As Exception
            ' Messages thrown above already include the helper's errorMessage, so the caller sees
            ' that text prefixed with the failing step.
            errorMessage = ex.Message
            CsgnStkUpdateDAO = False
        Finally
            ' Runs on both success and failure; the Nothing check covers the case where
            ' OpenRecordset itself failed.
            If Not CsgnSumerySet Is Nothing Then CsgnSumerySet.Close()
        End Try

    End Function

    ''' <summary>
    ''' SQL version of the same move. Source and destination quantities are read back from ProdCsgn
    ''' with getD rather than taken from field values. Part and area codes are escaped with SqlQuote
    ''' before they are placed in the text.
    ''' </summary>
    Private Function CsgnStkUpdateSQL() As Boolean

        Dim CsgnQtyLast As Single
        Dim CsgnQtyNew As Single
        Dim IncCsgnNo As Integer
        Dim AreaCode As String
        Dim OrdErr2 As Boolean


        Try
            InvProfit = 0
            IncCsgnNo = 1
            For sc As Integer = 1 To stkO.Length - 1
                AreaCode = getO(stkO, sc, "Part")

                OrdErr2 = False

                '================= Update CSGN ============
                If (AreaCode > Space(20)) Then

                    ' Product existence check; as in the DAO path, only a part that is found sets
                    ' OrdErr2 and changes stock.
                    If getD("Select Part from product where Part ='" & SqlQuote(AreaCode) & "'").Tables(0).Rows.Count > 0 Then
                        OrdErr2 = True


                        ' The row is inserted if it is missing so that the Update below always
                        ' matches one row. The insert is only queued, so a read before the script
                        ' runs finds no row yet.
                        If getD("Select Part from ProdCsgn where Part ='" & SqlQuote(AreaCode) & "' and Area ='" & SqlQuote(CsgnFrom) & "'").Tables(0).Rows.Count = 0 Then
                            putD("Insert Into ProdCsgn (Part, Area) Values ('" & SqlQuote(AreaCode) & "','" & SqlQuote(CsgnFrom) & "')")
                        End If

                        ' The subtraction and the recomputed values go into one statement, limited
                        ' to the (part, CsgnFrom) row. Val puts a plain number into the text, so a
                        ' Supp of "5" gives InStkQty = InStkQty - 5.
                        s = "Update ProdCsgn Set"
                        s = s & " InStkQty = InStkQty - " & Val(getO(stkO, sc, "Supp"))

                        'UPDATE INSTkValue
                        s = s & ", InStkVal = InStkQty * AveCost"

                        s = s & ", LocalQty = InStkQty - CustOrdQty - JCOrdQty"

                        s = s & ", LocalVal = (InStkQty - CustOrdQty - JCOrdQty) * AveCost"
                        s = s & " where Part ='" & SqlQuote(AreaCode) & "' and Area = '" & SqlQuote(CsgnFrom) & "'"
                        putD(s)

                        ' Compute sums the returned rows. With no row it yields DBNull, which & ""
                        ' and Val turn into 0.
                        CsgnQty = Val(getD("Select Part,InStkQty from ProdCsgn where Part ='" & SqlQuote(AreaCode) & "' and Area ='" & SqlQuote(CsgnFrom) & "'").Tables(0).Compute("Sum(InStkQty)", "") & "")

                        CsgnQtyNew = CsgnQty

                        ' Reads the first Businfo row each time; an empty Businfo table throws,
                        ' and the function returns False.
                        If getD("Select SyncLocationQty from Businfo").Tables(0).Rows(0).Item("SyncLocationQty") = True Then

                            ' Location<'0' matches empty strings, which sort below '0'; a NULL
                            ' location does not satisfy the comparison.
                            putD("Update ProdCsgn Set Location = 'TBA' where Part ='" & SqlQuote(AreaCode) & "' and Area ='" & SqlQuote(CsgnFrom) & "' and Location<'0'")

                            putD("Update Product Set Location = 'TBA' where Part ='" & SqlQuote(AreaCode) & "' and Location<'0'")

                            ' When the area equals CsgnWH the bin is read from Product, otherwise
                            ' from the source ProdCsgn row. The quantity is negative because stock
                            ' leaves CsgnFrom.
                            If CsgnFrom = CsgnWH Then
                                rc = updateLcnSQL(AreaCode, CsgnFrom, getD("select Location from Product where Part ='" & SqlQuote(AreaCode) & "'").Tables(0).Rows(0).Item("Location"), -(Val(getO(stkO, sc, "Supp")) * IncCsgnNo))
                            Else
                                rc = updateLcnSQL(AreaCode, CsgnFrom, getD("select Location from ProdCsgn where Part ='" & SqlQuote(AreaCode) & "' and Area='" & SqlQuote(CsgnFrom) & "'").Tables(0).Rows(0).Item("Location"), -(Val(getO(stkO, sc, "Supp")) * IncCsgnNo))
                            End If

                        End If

                        Dim ToArea As String
                        ToArea = CsgnList
                        ' Unlike the DAO path, no CsgnArea lookup is made here: a true result from
                        ' isTransitAreaSQL alone sends the stock to 'TRNST'.
                        If isTransitAreaSQL(CsgnFrom, CsgnList) = True Then
                            ToArea = "TRNST"
                        End If


                        ' Find-or-create for the destination row, the same as for the source
                        ' above.
                        If getD("Select Part from ProdCsgn where Part ='" & SqlQuote(AreaCode) & "' and Area ='" & SqlQuote(ToArea) & "'").Tables(0).Rows.Count = 0 Then
                            putD("Insert Into ProdCsgn (Part, Area) Values ('" & SqlQuote(AreaCode) & "','" & SqlQuote(ToArea) & "')")
                        End If

                        ' Same statement shape as the source update, but adding Supp.
                        s = "Update ProdCsgn Set"
                        s = s & " InStkQty = InStkQty + " & Val(getO(stkO, sc, "Supp"))

                        'UPDATE INSTkValue
                        s = s & ", InStkVal = InStkQty * AveCost"

                        s = s & ", LocalQty = InStkQty - CustOrdQty - JCOrdQty"

                        s = s & ", LocalVal = (InStkQty - CustOrdQty - JCOrdQty) * AveCost"
                        s = s & " where Part ='" & SqlQuote(AreaCode) & "' and Area = '" & SqlQuote(ToArea) & "'"

                        putD(s)

                        ' Destination quantity for the CT record; 0 if no row is returned.
                        CsgnQtyLast = Val(getD("Select Part,InStkQty from ProdCsgn where Part ='" & SqlQuote(AreaCode) & "' and Area ='" & SqlQuote(ToArea) & "'").Tables(0).Compute("Sum(InStkQty)", "") & "")

                        If getD("Select SyncLocationQty from Businfo").Tables(0).Rows(0).Item("SyncLocationQty") = True Then

                            putD("Update ProdCsgn Set Location = 'TBA' where Part ='" & SqlQuote(AreaCode) & "' and Area ='" & SqlQuote(ToArea) & "' and Location<'0'")

                            putD("Update Product Set Location = 'TBA' where Part ='" & SqlQuote(AreaCode) & "' and Location<'0'")

                            ' Mirrors the source branch, using ToArea and a positive quantity.
                            If ToArea = CsgnWH Then
                                rc = updateLcnSQL(AreaCode, ToArea, getD("select Location from Product where Part ='" & SqlQuote(AreaCode) & "'").Tables(0).Rows(0).Item("Location"), Val(getO(stkO, sc, "Supp")) * IncCsgnNo)
                            Else

                                rc = updateLcnSQL(AreaCode, ToArea, getD("select Location from ProdCsgn where Part ='" & SqlQuote(AreaCode) & "' and Area='" & SqlQuote(ToArea) & "'").Tables(0).Rows(0).Item("Location"), Val(getO(stkO, sc, "Supp")) * IncCsgnNo)
                            End If

                        End If

                        ' addCsgnSQL's result and CsgnQtyNew are joined into the text as literals.
                        ' For example, CsgnQtyNew 7 produces LocalQty = 7-CustOrdQty - JCOrdQty.
                        s = "Update Product Set InStkQty = " & addCsgnSQL(AreaCode)
                        s = s & ",LocalQty = " & CsgnQtyNew & "-CustOrdQty - JCOrdQty"
                        s = s & ",LocalVal = LocalQty * AveCost"
                        s = s & " where Part = '" & SqlQuote(AreaCode) & "'"

                        putD(s)

                    End If
                    InvProfit = 0.0#

                End If

                '==========================================

                If Not TrnUpdateSQL(sc, "CG", OrdErr2) Then

                    Throw New Exception("Error-TrnUpdate " & errorMessage)

                End If

                ' As in the DAO path, CG used the source quantity and CT gets the destination
                ' quantity.
                CsgnQty = CsgnQtyLast
                If Not TrnUpdateSQL(sc, "CT", OrdErr2) Then


                    Throw New Exception("Error-TrnUpdate " & errorMessage)


                End If

            Next

            CsgnStkUpdateSQL = True

        Catch ex As Exception
            ' Any failure, including a throw from getD or putD, ends the loop and is reported
            ' through errorMessage.
            errorMessage = ex.Message
            CsgnStkUpdateSQL = False
        End Try

    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' SQL literal; for example, AB'C
    ''' becomes AB''C.
    ''' </summary>
    Private Shared Function SqlQuote(value As String) As String
        Return Replace(value, "'", "''")
    End Function


End Class

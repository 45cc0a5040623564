' Clears supplier backorders, numbers goods-in batches, links received stock lines to order
' transactions and evens out vehicle costs during goods-in invoice updates. Most operations have a
' DAO variant that edits recordsets one row at a time and a SQL variant that builds statements run
' through VELVATIX.getD and putD. They share class state: row 1 of velvatixO supplies OrderNo,
' RecBatchNo and DelDkt; stkO lines from index 1 receive matched UIDs; recBatchNo holds the last
' batch number worked out. The Try-wrapped functions report failure by returning False with
' VELVATIX.errorMessage set, and do not roll back rows already written.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class UpdateGoodsin
    '=========================================================
    'Update: Goodsin Invoice to Stock transaction
    '=========================================================
    ' PO ID reduced to Ord on PO Trans 
    '==========================


    'Consignment

    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

    ''' <summary>
    ''' Sets every in-stock vehicle of the same make and model as Part to their shared average
    ''' AveCost. On error it returns False with VELVATIX.errorMessage set, and any products already
    ''' updated stay updated.
    ''' </summary>
    Private Function AveVehiclesCostSQL(ByVal Part As String) As Boolean
        Try
            Dim DS, DS2 As DataSet
            Dim Query, Make, Model As String

            DS = New DataSet
            ' Single quotes are doubled so a part code containing an apostrophe stays inside the
            ' SQL string literal.
            Query = "Select * from Vehicle where StockID ='" & Replace(Part, "'", "''") & "'"
            DS = VELVATIX.getD(Query)
            ' An unknown StockID leaves every cost untouched and still returns True.
            If DS.Tables(0).Rows.Count > 0 Then
                'Find all Vehicles with same Make and Model and IN STK
                Make = Trim(DS.Tables(0).Rows(0)("Make") & "")
                Model = Trim(DS.Tables(0).Rows(0)("Model") & "")

                Dim AveCost As Double = 0
                Dim AveCount As Integer = 0
                ' Both Make and Model must be non-empty, so a vehicle without them is never
                ' averaged with others.
                If Make > "" And Model > "" Then
                    Dim DS3 As DataSet
                    DS3 = New DataSet
                    ' StockID is compared as text, so this keeps vehicles whose StockID sorts
                    ' after the string '0' and leaves out empty ones.
                    Query = "Select * from Vehicle where Make='" & Replace(Make, "'", "''") & "' and Model='" & Replace(Model, "'", "''") & "' and StockID >'0' Order By Rego"
                    DS3 = VELVATIX.getD(Query)
                    If DS3.Tables(0).Rows.Count > 0 Then
                        For I As Integer = 0 To DS3.Tables(0).Rows.Count - 1
                            DS2 = New DataSet
                            DS2 = VELVATIX.getD("Select Part, INstkQty, AveCost from Product where Part='" & Replace(Trim(DS3.Tables(0).Rows(I)("StockID") & ""), "'", "''") & "'")
                            If DS2.Tables(0).Rows.Count > 0 Then
                                ' Only products with exactly one unit in stock count toward the
                                ' average; a sold vehicle (0) or a grouped stock line (2 or more)
                                ' is left out of both the sum and the later update.
                                If Val(DS2.Tables(0).Rows(0)("InStkQty") & "") = 1 Then
                                    AveCost = AveCost + Val(DS2.Tables(0).Rows(0)("AveCost") & "") * Val(DS2.Tables(0).Rows(0)("InStkQty") & "")
                                    AveCount = AveCount + 1
                                End If
                            End If
                        Next I
                        ' The update needs at least two qualifying vehicles and a positive total.
                        ' For example, costs of 10000 and 12000 give 22000 / 2, so both are set to
                        ' 11000. A lone vehicle keeps its own cost.
                        If AveCost > 0 And AveCount > 1 Then
                            For I As Integer = 0 To DS3.Tables(0).Rows.Count - 1
                                DS2 = New DataSet
                                DS2 = VELVATIX.getD("Select Part, InStkQty, AveCost from Product where Part='" & Replace(Trim(DS3.Tables(0).Rows(I)("StockID") & ""), "'", "''") & "'")
                                If DS2.Tables(0).Rows.Count > 0 Then
                                    If Val(DS2.Tables(0).Rows(0)("InStkQty") & "") = 1 Then
                                        ' The second pass repeats the InStkQty = 1 test, so only
                                        ' the vehicles that made up the average receive it.
                                        Call VELVATIX.putD("Update Product Set AveCost = " & AveCost / AveCount & " where Part='" & Replace(Trim(DS3.Tables(0).Rows(I)("StockID") & ""), "'", "''") & "'")
                                    End If
                                End If
                            Next I
                        End If
                    End If
                End If
            End If
            Return True
        Catch EX As Exception
            VELVATIX.errorMessage = EX.Message
            Return False
        End Try
    End Function
    Private Function DeleteBackOrdersDAO() As Boolean
        Try
            ' With BackOrders set to 1 there are no backorders to reverse, so the function
            ' succeeds without touching anything.
            If BackOrders = 1 Then
                Return True
            End If
            Dim CsgnAreaList As String = CsgnList
            Dim OldBackorder As Boolean = False

            'Delete Backorder allocated to Product when Invoice recalled
            Dim ActionIs As String
            Dim IsDS As DAO.Recordset
            Dim OldSupplied As Single

            ' Without an order number on the first header row there is no SO transaction to
            ' reverse.
            If Val(VELVATIX.getO(velvatixO, 1, "OrderNo")) > 0 Then
                ActionIs = "SELECT * FROM stktrans WHERE ID = " & "'SO" & Replace(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")), "'", "''") & "'" & " and Ord > 0 "
                IsDS = Pbodb.OpenRecordset(ActionIs)
                If IsDS.RecordCount > 0 Then
                    OldBackorder = True
                End If
            Else
                Return True
            End If


            If OldBackorder Then
                IsDS.MoveFirst()
                Do Until IsDS.EOF
                    ' The old ordered quantity is kept before the row is zeroed, because Product
                    ' and ProdCsgn are reduced by it afterwards.
                    OldSupplied = Val(IsDS("Ord").Value & "")
                    '*******************************************
                    'Update Trans Backorders
                    If VELVATIX.EditRec(IsDS) = False Then
                        Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                    End If
                    ' Zeroing Ord also takes the row out of the Ord > 0 filter, so a repeat call
                    ' finds nothing left to reverse.
                    IsDS("Ord").Value = 0
                    IsDS("Nett").Value = 0
                    IsDS("Supp").Value = 0
                    If VELVATIX.UpdateRec(IsDS) = False Then
                        Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                    End If
                    '*******************************************
                    'Remove BackOrders update Orders + Products
                    Prodset.Seek("=", IsDS("Part").Value & "")
                    ' A part with no Product record still has its transaction zeroed; only the
                    ' product totals are skipped.
                    If Prodset.NoMatch = False Then
                        If VELVATIX.EditRec(Prodset) = False Then
                            Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                        End If
                        Prodset("SuppOrdQty").Value = Val(Prodset("SuppOrdQty").Value & "") - OldSupplied
                        ' The value is rebuilt from the already reduced quantity, for example 10 -
                        ' 3 = 7 on order at LastCost 2 gives 14.
                        Prodset("SuppOrdVal").Value = Val(Prodset("SuppOrdQty").Value & "") * Val(Prodset("LastCost").Value & "")
                        If VELVATIX.UpdateRec(Prodset) = False Then
                            Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                        End If
                    End If '*** Valid SO********************************
                    'Consignment
                    If CsgnYN Then 'Consignment
                        ' The consignment row is looked up by part plus the current consignment
                        ' area list, the same pair the SQL variant filters on.
                        CsgnSet.Seek("=", IsDS("Part").Value & "", CsgnAreaList)
                        If CsgnSet.NoMatch = False Then
                            If VELVATIX.EditRec(CsgnSet) = False Then
                                Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                            End If
                            CsgnSet("SuppOrdQty").Value = Val(CsgnSet("SuppOrdQty").Value & "") - OldSupplied
                            CsgnSet("SuppOrdVal").Value = Val(CsgnSet("SuppOrdQty").Value & "") * Val(CsgnSet("LastCost").Value & "")
                            If VELVATIX.UpdateRec(CsgnSet) = False Then
                                Throw New Exception("Error-DeleteBackOrders " & VELVATIX.errorMessage)
                            End If
                        End If '****Valid SO********************************
                    End If '* No Consignment
                    IsDS.MoveNext()
                Loop
            End If

            Return True
        Catch EX As Exception
            VELVATIX.errorMessage = EX.Message
            Return False
        End Try
    End Function
    Private Function DeleteBackOrdersSQL() As Boolean
        Try
            If BackOrders = 1 Then
                Return True
            End If
            Dim CsgnAreaList As String = CsgnList
            Dim OldBackorder As Boolean = False
            Dim DS As DataSet

            'Delete Backorder allocated to Product when Invoice recalled
            Dim ActionIs As String
            Dim OldSupplied As Single
            Dim PartStkID As String
            Dim ordDS As DataSet

            DS = New DataSet
            ' The SELECT runs before the zeroing UPDATE below, so DS still holds the old Ord
            ' values that the product reductions need.
            If Val(VELVATIX.getO(velvatixO, 1, "OrderNo")) > 0 Then
                ActionIs = "SELECT * FROM stktrans WHERE ID = " & "'SO" & Replace(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")), "'", "''") & "'" & " and Ord > 0 "
                DS = VELVATIX.getD(ActionIs)
                If DS.Tables(0).Rows.Count > 0 Then
                    OldBackorder = True
                End If
            Else
                Return True
            End If


            If OldBackorder Then
                ' One statement zeroes every open line of the order at once, replacing the
                ' row-by-row edits of the DAO variant.
                s = "Update Stktrans Set"
                s = s + " Ord =0"
                s = s + ",Supp =0"
                s = s + ",Nett =0"
                s = s + " WHERE ID = " & "'SO" & Replace(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")), "'", "''") & "'" & " and Ord > 0 "
                Call VELVATIX.putD(s)
                '*******************************************
                'Remove BackOrders update Orders + Products
                For I As Integer = 0 To DS.Tables(0).Rows.Count - 1
                    ' Ord is read from the copy loaded before the UPDATE, not from the now-zeroed
                    ' table.
                    OldSupplied = Val(DS.Tables(0).Rows(I)("Ord") & "")
                    ordDS = New DataSet
                    PartStkID = Trim(DS.Tables(0).Rows(I)("Part") & "")
                    s = "Update Product Set"
                    s = s + " SuppOrdQty = SuppOrdQty - " & OldSupplied
                    ' SET expressions see the column's value from before this statement, so the
                    ' quantity is reduced a second time here to price the new total, for example
                    ' (10 - 3) * 2 = 14.
                    s = s + ", SuppOrdVal= (SuppOrdQty - " & OldSupplied & ") * LastCost"
                    s = s + " where Part ='" & Replace(PartStkID, "'", "''") & "'"
                    Call VELVATIX.putD(s)

                    '*** Valid SO********************************

                    If CsgnYN Then 'Consignment
                        s = "Update ProdCsgn Set"
                        s = s + " SuppOrdQty = SuppOrdQty - " & OldSupplied
                        s = s + ", SuppOrdVal= (SuppOrdQty - " & OldSupplied & ") * LastCost"
                        ' Consignment stock is reduced only for the row of this part in the
                        ' current area.
                        s = s + " where Part ='" & Replace(PartStkID, "'", "''") & "' and Area ='" & Replace(CsgnAreaList, "'", "''") & "'"
                        Call VELVATIX.putD(s)
                    End If '* No Consignment
                Next I
            End If
            Return True
        Catch EX As Exception
            VELVATIX.errorMessage = EX.Message
            Return False
        End Try
    End Function
    Public Function NextBatchNoDAO(ByVal UpdateCounter As Integer) As Long
        '*************************************************************
        'UpdateCounter checks if record is being edited or reverted.
        'In these cases, this function must necessarily be called 
        'without incrementing the batchno.

        'Check Consignment Area for Invoice by Area Pd
        'Added UpdateCounter=-1 used to update data
        If CsgnGI > "" And Businfoset("CsgnInvoiceNumbers").Value = True Then
            ' Consignment areas keep their own batch counter when the business info enables
            ' per-area invoice numbers; otherwise the global counter in Infoset is used.
            Dim CsgnAreaSet As DAO.Recordset
            CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
            CsgnAreaSet.Index = "Area"
            CsgnAreaSet.Seek("=", CsgnGI)

            'get next available record number
            If CsgnAreaSet.NoMatch = False Then
                ' The next number is the stored counter plus one; it is written back only when
                ' UpdateCounter is -1, so other values only preview it.
                recBatchNo = Val(CsgnAreaSet("Batchno").Value) + 1
                If UpdateCounter = -1 Then
                    VELVATIX.EditRec(CsgnAreaSet)
                    CsgnAreaSet("Batchno").Value = recBatchNo
                    VELVATIX.UpdateRec(CsgnAreaSet)
                End If
            Else
                ' An area with no CsgnArea record gives batch number 0.
                recBatchNo = 0
            End If
            CsgnAreaSet.Close()
        Else
            ' For example, a stored Recbatchno of 41 gives 42, which is saved only when
            ' UpdateCounter is -1.
            recBatchNo = Val(Infoset("Recbatchno").Value) + 1
            If UpdateCounter = -1 Then
                VELVATIX.EditRec(Infoset)
                Infoset("Recbatchno").Value = recBatchNo
                VELVATIX.UpdateRec(Infoset)
            End If
        End If
        ' The result is also left in recBatchNo for other code in the class.
        Return recBatchNo
    End Function
    Public Function NextBatchNoSQL(ByVal UpdateCounter As Integer) As Long
        '*************************************************************
        'UpdateCounter checks if record is being edited or reverted.
        'In these cases, this function must necessarily be called 
        'without incrementing the batchno.

        'Check Consignment Area for Invoice by Area Pd
        'Added UpdateCounter=-1 used to update data
        If CsgnGI > "" And BusinfoDS.Tables(0).Rows(0)("CsgnInvoiceNumbers") = True Then
            ' Same choice between area and global counters as the DAO variant, but the counter is
            ' raised by an UPDATE on the database row.
            Dim CsgnDS As New DataSet
            CsgnDS = VELVATIX.getD("Select * from CsgnArea where Area = '" & Replace(CsgnGI, "'", "''") & "'")
            If CsgnDS.Tables(0).Rows.Count > 0 Then
                ' With UpdateCounter -1 the stored BatchNo is incremented first and the value read
                ' back afterwards has one added to it.
                If UpdateCounter = -1 Then
                    Call VELVATIX.putD("Update CsgnArea set BatchNo=BatchNo + 1 where Area = '" & Replace(CsgnGI, "'", "''") & "'")
                    recBatchNo = Val(VELVATIX.getD("Select BatchNo from CsgnArea where Area = '" & Replace(CsgnGI, "'", "''") & "'").Tables(0).Rows(0)("BatchNo")) + 1
                Else
                    recBatchNo = Val(VELVATIX.getD("Select BatchNo from CsgnArea where Area = '" & Replace(CsgnGI, "'", "''") & "'").Tables(0).Rows(0)("BatchNo")) + 1
                End If
            Else
                ' A missing area row gives 0, as in the DAO variant.
                recBatchNo = 0
            End If
        Else
            ' Info is treated as holding one row; the UPDATE touches every row and the read takes
            ' the first.
            If UpdateCounter = -1 Then
                Call VELVATIX.putD("Update Info set RecBatchNo=RecBatchNo + 1")
                recBatchNo = Val(VELVATIX.getD("Select RecBatchNo from Info").Tables(0).Rows(0)("RecBatchNo")) + 1
            Else
                recBatchNo = Val(VELVATIX.getD("Select RecBatchNo from Info").Tables(0).Rows(0)("RecBatchNo")) + 1
            End If
        End If
        Return recBatchNo
    End Function
    Public Function MatchOrdersDAO(ByVal ID As String) As Boolean
        Try
            Dim TransSet As DAO.Recordset
            ' Every stock line from index 1 is reset to UID 0 first, because 0 marks a line that
            ' is still free to be matched.
            For I As Integer = 1 To stkO.Length - 1
                VELVATIX.putO(stkO, I, "UID", "0")
            Next I
            ' A receipt recall (Recall "R" with DelDkt 2) matches against its own GI transactions
            ' in Pbsdb; an order recall ("E") matches against the SO lines in Pbodb.
            If Recall = "R" And Val(VELVATIX.getO(velvatixO, 1, "DelDkt")) = 2 Then 'Recall Receipt
                Dim SQL = "SELECT * FROM stktrans WHERE ID = " & "'GI" & Replace(Trim(VELVATIX.getO(velvatixO, 1, "RecBatchNo")), "'", "''") & "'" & " order by lne asc"
                TransSet = Pbsdb.OpenRecordset(SQL)
            ElseIf Recall = "E" Then  'Recall Order 
                Dim SQL = "SELECT * FROM stktrans WHERE ID = " & "'SO" & Replace(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")), "'", "''") & "'" & " order by lne asc"
                TransSet = Pbodb.OpenRecordset(SQL)
            Else 'First Delivery Invoice to link to Order on New DI
            'First time open invoice CDO, GI, GD, RV, DV
                Dim SQL As String
                ' When GIReduceSO is off, only the order named in the header is used; when it is
                ' on, every SO transaction whose Reference is this supplier is a candidate.
                If Pbsinfoset("GIReduceSO").Value = False Then
                    If Val(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo"))) > 0 Then
                        SQL = "SELECT * FROM stktrans WHERE ID = " & "'SO" & Replace(Trim(VELVATIX.getO(velvatixO, 1, "OrderNo")), "'", "''") & "'"
                    Else
                        ' With no order number there is nothing to link, and all lines keep UID 0.
                        Return True
                    End If
                Else
                    ' The * wildcard follows Access Like syntax, so this picks up every ID that
                    ' starts with SO.
                    SQL = "SELECT * FROM stktrans WHERE ID Like  'SO*' and Reference = " & "'" & Replace(SupplierCode, "'", "''") & "'"
                End If
                TransSet = Pbodb.OpenRecordset(SQL)
            End If
            If TransSet.RecordCount > 0 Then
                TransSet.MoveFirst()
                Do While TransSet.EOF = False
                    For I As Integer = 1 To stkO.Length - 1
                        If Trim(VELVATIX.getO(stkO, I, "StoredPart")) = Trim(TransSet("Part").Value & "") And Val(VELVATIX.getO(stkO, I, "UID")) = 0 Then
                            ' The UID is stored as text, and once it is non-zero that line is
                            ' skipped by later rows.
                            VELVATIX.putO(stkO, I, "UID", Trim(Val(TransSet("UID").Value & "")))
                            Exit For
                        End If
                    Next I
                    TransSet.MoveNext()
                Loop
            End If
            TransSet.Close()
            Return True
        Catch EX As Exception
            VELVATIX.errorMessage = EX.Message
            Return False
        End Try
    End Function
    Public Function MatchOrdersSQL(ByVal ID As String) As Boolean
        Try
            Dim InfoDS As New DataSet
            For I As Integer = 1 To stkO.Length - 1
                VELVATIX.putO(stkO, I, "UID", "0")
            Next I
            ' Unlike the DAO variant, the transaction ID to match is taken as given by the caller
            ' instead of being built from the header.
            Dim SQL = "SELECT * FROM stktrans WHERE ID = " & "'" & Replace(ID, "'", "''") & "'" & " order by lne asc"
            InfoDS = VELVATIX.getD(SQL)
            If InfoDS.Tables(0).Rows.Count > 0 Then
                For Idx As Integer = 0 To InfoDS.Tables(0).Rows.Count - 1
                    '*********************************************************
                    For I As Integer = 1 To stkO.Length - 1
                        ' Rows are read in lne order, so duplicate parts are paired with stock
                        ' lines in line order, first come first served.
                        If Trim(VELVATIX.getO(stkO, I, "StoredPart")) = Trim(InfoDS.Tables(0).Rows(Idx)("Part")) And Val(VELVATIX.getO(stkO, I, "UID")) = 0 Then
                            VELVATIX.putO(stkO, I, "UID", Val(InfoDS.Tables(0).Rows(Idx)("UID")))
                            Exit For
                        End If
                    Next I
                Next Idx
            End If
            Return True
        Catch EX As Exception
            VELVATIX.errorMessage = EX.Message
            Return False
        End Try
    End Function
End Class

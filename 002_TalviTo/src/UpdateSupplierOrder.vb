' Posts one supplier order, sent as delimited text, into two DAO databases as a single
' transaction. ProcessTransaction maps the text markers to VELVATIX separators and splits the text
' into header rows (velvatixO) and line rows (stkO). It then calls SupplierOrder, which opens
' every recordset, starts the transaction and runs SOUpdate. SupplierOrder then either stores the
' posting data or records PostingUID, and commits. SOUpdate writes each line to StkTrans and
' SOInv, moves product supplier-order totals through SuppOrder, and writes the Pbstrans header
' last with the summed tax buckets. Any failure ends as Status text starting with "!", which
' StatusChanged passes to listeners.
Imports System

''' <summary>
''' Posts one supplier order ("SO" and its number) from the delimited dxTransaction text, the way
''' Online's UpdateSupplierOrderDX enters one, and reports progress through StatusChanged.
''' </summary>
Public Class UpdateSupplierOrder
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' Folder that must hold VELVATIX.Mdb and PBO.Mdb; OpenRecordsets joins it to the file names
    ''' with a backslash.
    ''' </summary>
    Public Property dbLocation() As String
    ''' <summary>
    ''' Raw order text: "~~" divides the header table from the lines table, "~_" divides columns,
    ''' "~|" divides rows, and "^" stands for "&amp;".
    ''' </summary>
    Public Property dxTransaction() As String
    Private _Status As String
    Public Property Status() As String
        Set(ByVal value As String)
            ' The event fires only when the text changes, before _Status takes the new value.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
        Get
            Return _Status
        End Get
    End Property
    ''' <summary>
    ''' Zero makes SupplierOrder store the order text through VELVATIX.StorePostingData; any other
    ''' value is written to BusInfo.LastPostingUID instead.
    ''' </summary>
    Public Property PostingUID() As Double

    ' Private Variable Declaration -------------------------------------------------------------------------------------------------------
    Dim velvatixO() As String
    ''' <summary>
    ''' Order line rows from part 1 of the text. SOUpdate walks them from row 1, and Items counts
    ''' every row except row 0.
    ''' </summary>
    Dim stkO() As String
    Dim dbPwd As String = "<database-password>"
    Dim DBEngine As DAO.DBEngine = New DAO.DBEngine
    Dim Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database
    Dim Infoset, Pbsinfoset, Businfoset, SuppSet, Prodset, CsgnSet, SOInvSet As DAO.Recordset
    Dim VelvatixSet, StkSet As DAO.Recordset
    ''' <summary>
    ''' -1 only between BeginTrans and CommitTrans, so the error path rolls back only while a
    ''' transaction is open.
    ''' </summary>
    Dim DBBeginTrans As Integer
    ''' <summary>
    ''' Set once per run in SupplierOrder. SuppOrder keeps area totals only while it is non-blank.
    ''' </summary>
    Dim CsgnWH As String
    ''' <summary>
    ''' Order area from the header. SupplierOrder sets it, and SuppOrder and SOUpdate read it.
    ''' </summary>
    Dim Area As String

    ' MAIN ROUTINE -----------------------------------------------------------------------------------------------------------------------

    Public Sub ProcessTransaction()
        Dim nO() As String
        Try
            ' Working copy, so the markers are replaced without changing the dxTransaction
            ' property, which StorePostingData later stores as sent.
            Dim f As String = _dxTransaction
            If f > "" Then
                f = f.Replace("^", "&")
                f = f.Replace("~~", VELVATIX.splitTables)
                f = f.Replace("~_", VELVATIX.splitColumns)
                f = f.Replace("~|", VELVATIX.splitRows)
                ' Part 0 holds the header rows and part 1 the order lines. A missing part throws and
                ' is reported through Status.
                nO = f.Split(VELVATIX.splitTables)
                velvatixO = nO(0).Split(VELVATIX.splitRows)
                stkO = nO(1).Split(VELVATIX.splitRows)
                ' Runs only after both row arrays exist. SupplierOrder catches its own errors, so
                ' this outer Catch sees only parsing failures.
                Call SupplierOrder()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub

    ' Service Sub  --------------------------------------------------------------------------------------------------------------------

    Private Sub SupplierOrder()
        Try
            ' Cleared before anything opens, so a failure in OpenRecordsets skips Rollback.
            DBBeginTrans = 0
            ' Opens every recordset before the transaction starts. An open failure still reaches
            ' CloseRecordsets, which tolerates the ones left Nothing.
            OpenRecordsets()
            ' Area totals are kept only when consignment areas are on.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            If Infoset.Fields("CsgnYN").Value = False Then CsgnWH = ""
            Area = Trim(getO(velvatixO, 1, "Area"))
            ' The order and batch counters and all writes roll back together.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Supplier Order..."
            ' SOUpdate reports failure through its return value and errorMessage, not by throwing,
            ' so the failure is turned back into an exception here to reach the rollback.
            If SOUpdate() = False Then Throw New Exception("Error-SupplierOrder " & errorMessage)
            Status = "Finalising Update ..."
            ' Runs inside the transaction, so a failure while storing the posting data also undoes
            ' the order.
            If _PostingUID = 0 Then
                If VELVATIX.StorePostingData(_dbLocation, dbPwd, _dxTransaction, "SO") = False Then
                    Throw New Exception("Error-Storing PostingData to VELVATIXPost " & errorMessage)
                End If
            Else
                Businfoset.MoveFirst()
                VELVATIX.EditRec(Businfoset)
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
                VELVATIX.UpdateRec(Businfoset)
            End If
            ' Both databases were opened through this one DBEngine, so a single commit covers the
            ' order counters, lines, SOInv rows, product totals and header.
            DBEngine.CommitTrans()
            DBBeginTrans = 0
            If CloseRecordsets() = False Then Throw New Exception("Error-Closing () " & errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            ' A failure after CommitTrans leaves the flag at 0, so committed work is not rolled
            ' back.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            ' The result is ignored here; the original exception message is the one that reaches
            ' Status.
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ' Private Functions -------------------------------------------------------------------------------------------------------

    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        SuppSet = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")
        ' The order header and lines live in PBO.Mdb.
        VelvatixSet = Pbodb.OpenRecordset("Pbstrans")
        StkSet = Pbodb.OpenRecordset("StkTrans")

        ' DAO's Seek needs an Index on a table-type recordset. Every Seek in SOUpdate and
        ' SuppOrder relies on these indexes: SuppCode, Part, Part plus Area, SuppCode plus
        ' OrderNumber plus Part, ID, and UID.
        SuppSet.Index = "SuppCode"
        Prodset.Index = "Part"
        CsgnSet.Index = "Part"
        SOInvSet.Index = "SOPart"
        VelvatixSet.Index = "ID"
        StkSet.Index = "UID"

        ' Info, VELVATIXInfo and BusInfo are read from their first record only.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub

    Private Function CloseRecordsets() As Boolean
        Try
            ' The null-conditional calls let this run after a partial open. A recordset still set
            ' from an earlier run would be closed again.
            Infoset?.Close()
            Pbsinfoset?.Close()
            Businfoset?.Close()
            SuppSet?.Close()
            Prodset?.Close()
            CsgnSet?.Close()
            SOInvSet?.Close()
            VelvatixSet?.Close()
            StkSet?.Close()
            Pbsdb?.Close()
            Pbodb?.Close()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the order header and lines, the SOInv rows and the supplier-order totals. It returns
    ''' False with errorMessage set instead of throwing.
    ''' </summary>
    Private Function SOUpdate() As Boolean
        Try
            Dim SuppCode, OrderNo, Part, TaxCode, DueDate, v As String
            Dim BatchNo, GST, Rate, Price, Supp, Nett, NetPrice, Parts, NSale, Profit As Double
            Dim Tax(7) As Double
            ' A blank or non-numeric OrderNo also gives Val 0 and so counts as a new order.
            Dim NewOrder As Boolean = Val(getO(velvatixO, 1, "OrderNo")) = 0
            Dim GSTInc As Boolean = Pbsinfoset.Fields("GSTIncPrice").Value
            GST = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            SuppCode = Trim(getO(velvatixO, 1, "SuppCode"))
            ' Str puts a leading space before a positive number, which Trim removes: Val("42")
            ' gives "42", and the key becomes "SO42".
            OrderNo = Trim(Str(Val(getO(velvatixO, 1, "OrderNo"))))
            DueDate = Trim(getO(velvatixO, 1, "DueDate"))

            ' Order number 0 is a new order: it takes the next order and batch numbers from Info.
            If NewOrder Then
                If EditRec(Infoset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                ' For example, Info.OrderNo 41 and RecBatchNo 7 become 42 and 8. The new order is
                ' then "SO42" in batch 8.
                OrderNo = Trim(Str(Val(Infoset.Fields("OrderNo").Value & "") + 1))
                BatchNo = Val(Infoset.Fields("RecBatchNo").Value & "") + 1
                Infoset.Fields("OrderNo").Value = OrderNo
                Infoset.Fields("RecBatchNo").Value = BatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
            End If
            ' The supplier is required for new and edited orders alike. Its record stays current
            ' so the header can default the delivery name and address from it.
            SuppSet.Seek("=", SuppCode)
            If SuppSet.NoMatch Then Throw New Exception("Error - No Matching Supplier - " & SuppCode)

            If Not NewOrder Then
                ' An edited order keeps its batch. Its present lines come off the supplier-order
                ' totals and are marked batch 0: lines sent again are stamped anew below, the rest
                ' are deleted at the end.
                VelvatixSet.Seek("=", "SO" & OrderNo)
                If VelvatixSet.NoMatch Then Throw New Exception("Error - No Matching OrderNumber Slip - " & OrderNo)
                BatchNo = Val(VelvatixSet.Fields("BatchNo").Value & "")
                ' The order ID goes in as a query parameter instead of being joined into the SQL
                ' text.
                Dim qd As DAO.QueryDef = Pbodb.CreateQueryDef("", "PARAMETERS pOrderID Text; Select * from Stktrans where ID=[pOrderID]")
                qd.Parameters("pOrderID").Value = "SO" & OrderNo
                Dim rs As DAO.Recordset = qd.OpenRecordset()
                Do While rs.EOF = False
                    Supp = Val(rs.Fields("Supp").Value & "")
                    ' This reverses what the stored line added: 10 supplied at 5 gives -10 and
                    ' -50. The loop below then adds the resent values back.
                    SuppOrder(Trim(rs.Fields("Part").Value & ""), -Supp, -Supp * Val(rs.Fields("Price").Value & ""))
                    If EditRec(rs) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    rs.Fields("BatchNo").Value = 0
                    If UpdateRec(rs) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    rs.MoveNext()
                Loop
                rs.Close()
                qd.Close()
            End If

            ' Line rows start at 1, as header fields are read from velvatixO row 1.
            For i As Integer = 1 To stkO.Length - 1
                Part = Trim(getO(stkO, i, "Part"))
                ' A line with a UID edits that line, any other is added.
                If Val(getO(stkO, i, "UID")) = 0 Then
                    If AddNewRec(StkSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                Else
                    StkSet.Seek("=", Val(getO(stkO, i, "UID")))
                    If StkSet.NoMatch Then Throw New Exception("Error - No Matching Packing Slip UID - " & Val(getO(stkO, i, "UID")))
                    If EditRec(StkSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                End If
                Price = Val(getO(stkO, i, "Price"))
                Supp = Val(getO(stkO, i, "Supp"))
                ' Nett is quantity times the entered price. Whether that price includes GST
                ' depends on GSTIncPrice.
                Nett = Supp * Price
                StkSet.Fields("ID").Value = "SO" & OrderNo
                StkSet.Fields("OrderNo").Value = OrderNo
                StkSet.Fields("TrnType").Value = "SO"
                StkSet.Fields("EnteredFrom").Value = "SO"
                StkSet.Fields("Source").Value = "ONLINE"
                Qtrn(StkSet, "Reference", SuppCode)
                Qtrn(StkSet, "Status", Left(Trim(getO(velvatixO, 1, "Status")), 1))
                StkSet.Fields("Lne").Value = i
                Qtrn(StkSet, "Part", Part)
                Qtrn(StkSet, "Desc", Trim(getO(stkO, i, "Description")))
                Qtrn(StkSet, "AltPart", Trim(getO(stkO, i, "RefPart")))
                StkSet.Fields("Ord").Value = Val(getO(stkO, i, "Ord"))
                StkSet.Fields("Supp").Value = Supp
                StkSet.Fields("Price").Value = Price
                StkSet.Fields("RefPrice").Value = Val(getO(stkO, i, "RefPrice"))
                StkSet.Fields("Nett").Value = Nett
                ' The test compares strings, so a blank or "0" discount leaves the Disc field as
                ' it was.
                If Trim(getO(stkO, i, "Disc")) > "0" Then Qtrn(StkSet, "Disc", Trim(getO(stkO, i, "Disc")))
                ' Prices are entered without GST by default, with GST when GSTIncPrice is on.
                If GSTInc = False Then
                    ' With GST 10 and Price 10, TaxPrice is 11. With GSTIncPrice on, Price 11
                    ' gives PreTaxPrice 10, and Nett 55 gives NetPrice 50.
                    StkSet.Fields("TaxPrice").Value = Price * (100 + GST) / 100
                    StkSet.Fields("PreTaxPrice").Value = Price
                    NetPrice = Nett
                Else
                    StkSet.Fields("TaxPrice").Value = Price
                    StkSet.Fields("PreTaxPrice").Value = Price / ((100 + GST) / 100)
                    NetPrice = Nett / ((100 + GST) / 100)
                End If
                ' A due date that is not a date leaves these fields unset, so an edited line keeps
                ' its earlier dates.
                If IsDate(DueDate) Then
                    StkSet.Fields("DueDate").Value = DueDate
                    StkSet.Fields("ShipDate").Value = DueDate
                End If
                StkSet.Fields("BatchNo").Value = BatchNo
                TaxCode = "G"
                Rate = GST
                ' A known part adds to its supplier-order totals and lends the line its tax code,
                ' cost and grouping. Tax code F takes rate F, every other code rate G.
                If SuppOrder(Part, Supp, Nett) Then
                    If Trim(Prodset.Fields("TaxCode").Value & "") > "" Then TaxCode = Left(Trim(Prodset.Fields("TaxCode").Value & ""), 1)
                    If TaxCode = "F" Then Rate = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
                    StkSet.Fields("Cost").Value = Val(Prodset.Fields("AveCost").Value & "")
                    For Each v In New String() {"Location", "GrpCode", "SubGroup"}
                        If Trim(Prodset.Fields(v).Value & "") > "" Then Qtrn(StkSet, v, Trim(Prodset.Fields(v).Value & ""))
                    Next
                    If GSTInc = False Then
                        ' Rate 10 and Nett 50 give SalesTax 5. With GSTIncPrice on, Nett 55 gives
                        ' 55 / 1.1 × 0.1 = 5.
                        StkSet.Fields("SalesTax").Value = Nett * Rate / 100
                    Else
                        StkSet.Fields("SalesTax").Value = (Nett / ((100 + Rate) / 100)) * Rate / 100
                    End If
                End If
                ' The line stores its own code before the A to H check below, so only the summing
                ' bucket changes for other codes.
                StkSet.Fields("TaxCode").Value = TaxCode
                ' The ex-GST value is summed under the line's tax code, A to H, anything else G.
                If TaxCode < "A" Or TaxCode > "H" Then TaxCode = "G"
                ' Asc("F") - 65 = 5, so a line with code F adds to Tax(5), which is written to
                ' TaxF. Tax(7) has eight slots, from A to H.
                Tax(Asc(TaxCode) - 65) += NetPrice
                Parts += NetPrice
                NSale += Nett
                ' Profit is summed from the row's existing Profit field, which this routine does
                ' not write. The summed Profit is used again for COGS.
                Profit += Val(StkSet.Fields("Profit").Value & "")
                StkSet.Fields("PartsLabour").Value = "P"
                StkSet.Fields("Hour").Value = Hour(Now)
                Qtrn(StkSet, "UserID", Trim(getO(velvatixO, 1, "UserID")))
                If Area > "" Then Qtrn(StkSet, "FromArea", Area)
                If UpdateRec(StkSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

                ' SOInv keeps one row per supplier, order and part; goods-in later records what was
                ' supplied against it.
                SOInvSet.Seek("=", SuppCode, OrderNo, Part)
                If SOInvSet.NoMatch Then
                    If AddNewRec(SOInvSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    Qtrn(SOInvSet, "SuppCode", SuppCode)
                    Qtrn(SOInvSet, "OrderNumber", OrderNo)
                    Qtrn(SOInvSet, "Part", Part)
                Else
                    If EditRec(SOInvSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                End If
                If Trim(getO(velvatixO, 1, "PackSlip")) > "" Then Qtrn(SOInvSet, "PackSlip", Trim(getO(velvatixO, 1, "PackSlip")))
                ' The stored description has "*" appended.
                If Trim(getO(stkO, i, "Description")) > "" Then Qtrn(SOInvSet, "Description", Trim(getO(stkO, i, "Description")) & "*")
                If Trim(getO(stkO, i, "RefPart")) > "" Then Qtrn(SOInvSet, "SupplierPart", Trim(getO(stkO, i, "RefPart")))
                If IsDate(DueDate) Then SOInvSet.Fields("DateOrdered").Value = DueDate
                SOInvSet.Fields("QtyOrdered").Value = Val(getO(stkO, i, "Ord"))
                ' Quantity and price supplied start equal to those entered for the line.
                SOInvSet.Fields("QtySupplied").Value = Supp
                SOInvSet.Fields("PriceOrdered").Value = Price
                SOInvSet.Fields("PriceSupplied").Value = Price
                SOInvSet.Fields("Lne").Value = i
                If UpdateRec(SOInvSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
            Next

            ' Lines of an edited order that were not sent again are still batch 0.
            If Not NewOrder Then
                ' Runs after every resent line was stamped with the batch, so only lines absent
                ' from this posting are removed.
                Dim qd As DAO.QueryDef = Pbodb.CreateQueryDef("", "PARAMETERS pOrderID Text; Delete * from Stktrans where ID=[pOrderID] and BatchNo = 0")
                qd.Parameters("pOrderID").Value = "SO" & OrderNo
                qd.Execute()
            End If

            ' The header. A new order is added; an edited one was found above.
            If NewOrder Then
                If AddNewRec(VelvatixSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
            Else
                ' VelvatixSet has not moved since the Seek on "SO" & OrderNo, so this edits that
                ' order's header.
                If EditRec(VelvatixSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
            End If
            VelvatixSet.Fields("ID").Value = "SO" & OrderNo
            VelvatixSet.Fields("TrnType").Value = "SO"
            VelvatixSet.Fields("EnteredFrom").Value = "SO"
            VelvatixSet.Fields("Source").Value = "ONLINE"
            VelvatixSet.Fields("OrderNo").Value = OrderNo
            Qtrn(VelvatixSet, "SuppCode", SuppCode)
            v = Trim(getO(velvatixO, 1, "BillTo"))
            ' A blank BillTo falls back to the supplier code.
            Qtrn(VelvatixSet, "Billto", IIf(v > "", v, SuppCode))
            For Each v In New String() {"Name", "Address1", "Address2", "Address3", "Area", "Courier", "ConNote", "Cartons", "Weight", "Message", "InvoicedBy", "PackedBy", "CheckedBy", "GLCode", "DeptCode", "UserID"}
                If Trim(getO(velvatixO, 1, v)) > "" Then Qtrn(VelvatixSet, v, Trim(getO(velvatixO, 1, v)))
            Next
            ' Delivery name and address default to the supplier's.
            v = Trim(getO(velvatixO, 1, "DelName"))
            Qtrn(VelvatixSet, "DelNme", IIf(v > "", v, Trim(SuppSet.Fields("Name").Value & "")))
            If Trim(getO(velvatixO, 1, "DelAd1")) > "" Then
                For Each v In New String() {"DelAd1", "DelAd2", "DelAd3"}
                    If Trim(getO(velvatixO, 1, v)) > "" Then Qtrn(VelvatixSet, v, Trim(getO(velvatixO, 1, v)))
                Next
            Else
                Qtrn(VelvatixSet, "DelAd1", Trim(SuppSet.Fields("Address1").Value & ""))
                Qtrn(VelvatixSet, "DelAd2", Trim(SuppSet.Fields("Address2").Value & ""))
                ' Address3 and the postcode share DelAd3, and both are added only when Address3 is
                ' present.
                If Trim(SuppSet.Fields("Address3").Value & "") > "" Then Qtrn(VelvatixSet, "DelAd3", Trim(SuppSet.Fields("Address3").Value & "") & " " & Trim(SuppSet.Fields("PCode").Value & ""))
            End If
            If Trim(SuppSet.Fields("ABN").Value & "") > "" Then Qtrn(VelvatixSet, "ABN", Trim(SuppSet.Fields("ABN").Value & ""))
            If IsDate(DueDate) Then
                VelvatixSet.Fields("DueDate").Value = DueDate
                VelvatixSet.Fields("ShipDate").Value = DueDate
            End If
            ' The posting date comes from Info.VelvatixDate, not the clock; only VelvatixTime
            ' takes Now.
            VelvatixSet.Fields("Date").Value = Infoset.Fields("VelvatixDate").Value
            VelvatixSet.Fields("VelvatixTime").Value = Now
            VelvatixSet.Fields("BatchNo").Value = BatchNo
            Qtrn(VelvatixSet, "Status", Left(Trim(getO(velvatixO, 1, "Status")), 1))
            ' A status starting with "O" gives Reference "OPEN"; any other status, including
            ' blank, gives "FINAL".
            VelvatixSet.Fields("Reference").Value = IIf(Left(Trim(getO(velvatixO, 1, "Status")), 1) = "O", "OPEN", "FINAL")
            VelvatixSet.Fields("Period").Value = Val(Infoset.Fields("PeriodNo").Value & "")
            VelvatixSet.Fields("Year").Value = Val(Infoset.Fields("YearNo").Value & "")
            ' Writes TaxA to TaxH from Tax(0) to Tax(7).
            For t As Integer = 0 To 7
                VelvatixSet.Fields("Tax" & Chr(65 + t)).Value = Tax(t)
            Next
            VelvatixSet.Fields("Parts").Value = Parts
            ' Counts every row sent except row 0. With one line row, Items is 1.
            VelvatixSet.Fields("Items").Value = stkO.Length - 1
            VelvatixSet.Fields("Profit").Value = Profit
            ' NSale sums Nett as entered, which includes GST when GSTIncPrice is on, while Parts
            ' sums the ex-GST NetPrice.
            VelvatixSet.Fields("COGS").Value = NSale - Profit
            ' The totals are taken as sent; GST is stored as both GST and SalesTax.
            For Each v In New String() {"SubTotal", "Freight", "GST", "Total", "Paid", "Tendered", "Change"}
                VelvatixSet.Fields(v).Value = Val(getO(velvatixO, 1, v))
            Next
            VelvatixSet.Fields("SalesTax").Value = Val(getO(velvatixO, 1, "GST"))
            ' Total 55 with Paid 20 leaves Unpaid 35.
            VelvatixSet.Fields("Unpaid").Value = Val(getO(velvatixO, 1, "Total")) - Val(getO(velvatixO, 1, "Paid"))
            For Each v In New String() {"PayDays", "CommRate", "CommAmount", "CashDiscRate", "CashDiscAmount"}
                ' Only positive values are written, so an edited order keeps its earlier values
                ' when these are sent as zero or blank.
                If Val(getO(velvatixO, 1, v)) > 0 Then VelvatixSet.Fields(v).Value = Val(getO(velvatixO, 1, v))
            Next
            If IsDate(getO(velvatixO, 1, "PayDate")) Then VelvatixSet.Fields("PayDate").Value = getO(velvatixO, 1, "PayDate")
            If UpdateRec(VelvatixSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds Qty and Value to the part's supplier-order totals, and to its area's when consignment
    ''' areas are on. Returns False, changing nothing, for a blank or unknown part; otherwise
    ''' Prodset is left on the part.
    ''' </summary>
    Private Function SuppOrder(ByVal Part As String, ByVal Qty As Double, ByVal Value As Double) As Boolean
        ' A blank part is reported as unknown without a Seek.
        If Part = "" Then Return False
        Prodset.Seek("=", Part)
        If Prodset.NoMatch Then Return False
        If EditRec(Prodset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
        Qrec(Prodset, "SuppOrdQty", "", Qty)
        Qrec(Prodset, "SuppOrdVal", "", Value)
        If UpdateRec(Prodset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
        ' Area totals are kept only when SupplierOrder found consignment on and CsgnWH set. The
        ' row is keyed by part and the header Area, even when Area is blank.
        If CsgnWH > "" Then
            CsgnSet.Seek("=", Part, Area)
            If CsgnSet.NoMatch Then
                ' A missing area row is created for the part and area, so the totals below always
                ' have a row to add to.
                If AddNewRec(CsgnSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                CsgnSet.Fields("Part").Value = Part
                CsgnSet.Fields("Area").Value = Area
            Else
                If EditRec(CsgnSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
            End If
            ' An area row without costs takes the product's.
            If Val(CsgnSet.Fields("AveCost").Value & "") = 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
            If Val(CsgnSet.Fields("LastCost").Value & "") = 0 Then CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
            Qrec(CsgnSet, "SuppOrdQty", "", Qty)
            Qrec(CsgnSet, "SuppOrdVal", "", Value)
            If UpdateRec(CsgnSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
        End If
        ' True also tells SOUpdate that Prodset sits on this part for the tax code, cost and
        ' grouping reads.
        Return True
    End Function
End Class

Imports DAO

Partial Public Class UpdateInvoice
    ' The steps UpdateInvoiceDAO and UpdateInvoiceSQL call: each in a DAO and a SQL half. The SQL
    ' halves only queue statements with putD, so they read nothing back that an earlier statement of
    ' the same script has written.

    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

#Region " Matching Orders "
    ''' <summary>
    ''' Links each line to the order's stock transaction of the same StoredPart, in lne order, by
    ''' putting the transaction's UID into the line. Lines with no transaction keep UID 0.
    ''' </summary>
    Private Function MatchOrdersDAO(ByVal ID As String) As Boolean
        Dim n As Integer
        Dim Myset As DAO.Recordset
        Try
            ' An invoice whose PackSlip is "BackOrder" skips matching and returns True, so the
            ' lines keep whatever UIDs they already hold.
            If Trim(getO(velvatixO, 1, "PackSlip")) = "BackOrder" Then Return True
            ' stkO is walked from index 1, so index 0 is never a line. Every line is reset to UID
            ' "0" first, because the Val(UID) = 0 test below is what marks a line as still free. A
            ' UID left from an earlier pass would block that line.
            For n = 1 To stkO.Length - 1 : putO(stkO, n, "UID", "0") : Next
            ' ID is bound to the pRef parameter of OrderQuery rather than pasted into the text.
            ' Ordering by lne hands the transactions out in the order's line sequence.
            Myset = OrderQuery("SELECT * FROM stktrans WHERE ID = pRef order by lne asc", ID).OpenRecordset()
            If Myset.RecordCount > 0 Then
                Myset.MoveFirst()
                While Not Myset.EOF
                    For n = 1 To stkO.Length - 1
                        If Trim(getO(stkO, n, "StoredPart")) = Trim(Myset.Fields("Part").Value & "") And Val(getO(stkO, n, "UID")) = 0 Then
                            ' Val turns a null UID into 0. Such a line still counts as free and
                            ' can be claimed by a later transaction.
                            putO(stkO, n, "UID", Trim(Val(Myset.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next
                    Myset.MoveNext()
                End While
            End If
            Myset.Close()
            Return True
        Catch ex As Exception
            ' errorMessage carries the text to the caller, and the False result tells it that the
            ' step failed.
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function MatchOrdersSQL(ByVal ID As String) As Boolean
        Dim n, k As Integer
        Dim MyDS As DataSet
        Try
            ' This makes the same BackOrder exit and the same UID reset as MatchOrdersDAO, so both
            ' paths start from free lines.
            If Trim(getO(velvatixO, 1, "PackSlip")) = "BackOrder" Then Return True
            For n = 1 To stkO.Length - 1 : putO(stkO, n, "UID", "0") : Next
            ' getD reads at once, unlike putD, which only queues. Doubling each quote keeps an ID
            ' with an apostrophe inside the string literal.
            MyDS = getD("SELECT * FROM stktrans WHERE ID = '" & Replace(ID, "'", "''") & "' order by lne asc")
            For k = 0 To MyDS.Tables(0).Rows.Count - 1
                For n = 1 To stkO.Length - 1
                    ' The matching rule is the same as in the DAO half: the first free line with
                    ' an equal StoredPart takes the row's UID.
                    If Trim(getO(stkO, n, "StoredPart")) = Trim(MyDS.Tables(0).Rows(k)("Part") & "") And Val(getO(stkO, n, "UID")) = 0 Then
                        putO(stkO, n, "UID", Trim(Val(MyDS.Tables(0).Rows(k)("UID") & "")))
                        Exit For
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region " InfoUpdate "
    ''' <summary>
    ''' The counter of the document's series: invoices (and TI) count in InvoiceNo, credit notes in
    ''' CreditNo, consignment transfers in TransferNo.
    ''' </summary>
    Private Function SeriesField() As String
        ' Any other InvType, including ordinary invoices and TI, falls through to the InvoiceNo
        ' counter.
        If InvType = "C" Then Return "CreditNo"
        If InvType = "X" Then Return "TransferNo"
        Return "InvoiceNo"
    End Function

    ''' <summary>
    ''' Takes the next number of the series and the next batch number, from Info, or from the
    ''' CsgnArea row (CsgnFrom for "X", else CsgnList) when BusInfo.CsgnInvoiceNumbers is on. An
    ''' unknown area gives number 0 and changes nothing, as in the siblings' NextNumberSeries.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        ' WrkSet starts as the shared Infoset, which other steps keep using, so it is not closed
        ' below. Only a CsgnArea table opened here is closed.
        Dim WrkSet As DAO.Recordset = Infoset
        Dim BatchFld As String = "Recbatchno"
        Try
            ' InvoiceNo is cleared first, so an early return for an unknown area leaves it at 0.
            ' recBatchNo is left untouched in that case.
            InvoiceNo = 0
            ' `CsgnList > ""` holds for any non-empty area. Because this is And rather than
            ' AndAlso, the BusInfo flag is read even when CsgnList is empty.
            If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
                ' The table is opened with its Area index so that Seek can find the area's row.
                ' The batch counter there is Batchno, not Recbatchno.
                WrkSet = Pbsdb.OpenTable("CsgnArea") : WrkSet.Index = "Area" : BatchFld = "Batchno"
                ' A transfer ("X") numbers from its source area, CsgnFrom; every other type
                ' numbers from CsgnList.
                If InvType = "X" Then WrkSet.Seek("=", Trim(getO(velvatixO, 1, "CsgnFrom"))) Else WrkSet.Seek("=", CsgnList)
                ' No row for the area means no numbers are taken. The table is closed and the step
                ' still reports success, with InvoiceNo 0.
                If WrkSet.NoMatch Then WrkSet.Close() : Return True
            Else
                ' Without consignment numbering, the counters are taken from Infoset's first
                ' record.
                Infoset.MoveFirst()
            End If
            If EditRec(WrkSet) = False Then Throw New Exception("Error InfoUpdate " & errorMessage)
            ' The counter is read, incremented and written back in one edit. A stored 120 gives
            ' InvoiceNo 121, and an empty field gives Val("") = 0, so the number is 1.
            InvoiceNo = Val(WrkSet.Fields(SeriesField()).Value & "") + 1
            WrkSet.Fields(SeriesField()).Value = InvoiceNo
            recBatchNo = Val(WrkSet.Fields(BatchFld).Value & "") + 1
            WrkSet.Fields(BatchFld).Value = recBatchNo
            ' EditRec and UpdateRec bracket both counter changes. A failure of either raises an
            ' exception, so the Catch returns False.
            If UpdateRec(WrkSet) = False Then Throw New Exception("Error InfoUpdate " & errorMessage)
            ' IsNot compares references, so only the CsgnArea table opened above is closed here.
            If WrkSet IsNot Infoset Then WrkSet.Close()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The same numbers as InfoUpdateDAO. The counters are read first and the new values are
    ''' queued, so nothing is read back from the script.
    ''' </summary>
    Private Function InfoUpdateSQL() As Boolean
        ' For Info, Whr stays empty, so the Select reads all Info rows (only the first is used)
        ' and the Update writes every Info row.
        Dim Tbl As String = "Info", BatchFld As String = "Recbatchno", Whr As String = ""
        Try
            InvoiceNo = 0
            ' The flag is read from the first BusinfoDS row, matching the Businfoset test in the
            ' DAO half.
            If CsgnList > "" And BusinfoDS.Tables(0).Rows(0)("CsgnInvoiceNumbers") = True Then
                Tbl = "CsgnArea" : BatchFld = "Batchno"
                If InvType = "X" Then Whr = Trim(getO(velvatixO, 1, "CsgnFrom")) Else Whr = CsgnList
                ' One Whr serves both the Select and the queued Update, so both reach the same
                ' CsgnArea row.
                Whr = " where Area ='" & Replace(Whr, "'", "''") & "'"
            End If
            ' With Info and an invoice, this reads "Select InvoiceNo,Recbatchno from Info".
            Dim ds As DataSet = getD("Select " & SeriesField() & "," & BatchFld & " from " & Tbl & Whr)
            ' With no row, as for an unknown area, InvoiceNo stays 0 and nothing is queued, the
            ' same result as the DAO half.
            If ds.Tables(0).Rows.Count > 0 Then
                InvoiceNo = Val(ds.Tables(0).Rows(0)(SeriesField()) & "") + 1
                recBatchNo = Val(ds.Tables(0).Rows(0)(BatchFld) & "") + 1
                ' The new numbers go in as literals worked out in code, because a queued statement
                ' cannot be read back before the script runs.
                putD("Update " & Tbl & " Set " & SeriesField() & "=" & InvoiceNo & "," & BatchFld & "=" & recBatchNo & Whr)
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region " CustomerUpdate "
    ''' <summary>
    ''' Adds the sale (negative for a credit note) to the customer's sales, profit and monthly
    ''' CustGrph row, and for an account sale (payment method not 1 to 8) the unpaid amount to the
    ''' balance of the bill-to customer. Custset is left on the customer, whose fields PbsupdateDAO
    ''' reads next.
    ''' </summary>
    Private Function CustomerUpdateDAO() As Boolean
        Dim sign As Integer = 1
        Dim CustCode, BillTo As String
        Dim SaleVal, Profit As Double
        Try
            ' A credit note gets sign -1, which turns every sales, profit, balance and points
            ' amount below negative.
            If InvType = "C" Then sign = -1
            CustCode = Trim(getO(velvatixO, 1, "CustCode"))
            ' A missing customer is an error, unlike the bill-to lookup further down, which is
            ' skipped when it fails.
            Custset.Seek("=", CustCode)
            If Custset.NoMatch Then Throw New Exception("Customer " & CustCode & " not Found...")
            BillTo = CustCode
            ' A blank Billto leaves the customer billing itself.
            If Trim(Custset.Fields("Billto").Value & "") > "" Then BillTo = Trim(Custset.Fields("Billto").Value & "")
            If EditRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & errorMessage)
            ' These lines add to the stored totals, as the additions written out in
            ' CustomerUpdateSQL show. The transaction counters each go up by one.
            Qrec(Custset, "SalValMtd", "", Val(SubTotal) * sign)
            Qrec(Custset, "SalValYtd", "", Val(SubTotal) * sign)
            Qrec(Custset, "PftValMtd", "", InvProfit * sign)
            Qrec(Custset, "PftValYtd", "", InvProfit * sign)
            Qrec(Custset, "TransMtd", "", 1)
            Qrec(Custset, "TransYtd", "", 1)
            ' Margins are recomputed from the new totals. Sales of 1000 with profit 250 give PftPc
            ' 25. Zero sales give 0, which avoids the division.
            For Each p As String In New String() {"Mtd", "Ytd"}
                SaleVal = Val(Custset.Fields("SalVal" & p).Value & "") : Profit = Val(Custset.Fields("PftVal" & p).Value & "")
                Custset.Fields("PftPc" & p).Value = 0
                If SaleVal <> 0 Then Custset.Fields("PftPc" & p).Value = (Profit * 100) / SaleVal
            Next
            Custset.Fields("LSale").Value = VELVATIXDateDT
            ' FSale is only set when it does not hold a date, so the first sale date is kept.
            If Not IsDate(Custset.Fields("FSale").Value & "") Then Custset.Fields("FSale").Value = VELVATIXDateDT
            Custset.Fields("BatchNo").Value = recBatchNo
            Custset.Fields("LastModified").Value = VELVATIXDateDT
            If Custset.Fields("Rewards").Value = True Then
                ' The `+ 0.49` before Int rounds up only fractions of .51 or more. For example, 10
                ' points plus 45.3 × 2 gives 100.6, then 101.09, so 101. For a credit note, Int
                ' floors: 10 − 90.6 + 0.49 = −80.11 gives −81.
                Custset.Fields("LoyaltyPoints").Value = Int(Val(Custset.Fields("LoyaltyPoints").Value & "") + Val(Total) * Val(Businfoset.Fields("RewardPointsperDollar").Value & "") * sign + 0.49)
            End If
            If UpdateRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & errorMessage)

            ' Mth and Yr are class fields also used by the kit steps. They come from fixed
            ' positions in DueDate: the month is the two characters after the first slash and the
            ' year the four after the second, as in a dd/mm/yyyy text.
            Mth = CInt(Val(Mid(Trim(getO(velvatixO, 1, "DueDate")), 4, 2)))
            Yr = CInt(Val(Mid(Trim(getO(velvatixO, 1, "DueDate")), 7, 4)))
            ' CGrphset is sought on customer, year and month. A missing month row is added with
            ' its three key fields set before the amounts are added.
            CGrphset.Seek("=", CustCode, Yr, Mth)
            If CGrphset.NoMatch = False Then
                If EditRec(CGrphset) = False Then Throw New Exception("Error CustomerUpdate " & errorMessage)
            Else
                If AddNewRec(CGrphset) = False Then Throw New Exception("Error CustomerUpdate " & errorMessage)
                CGrphset.Fields("CustCode").Value = CustCode
                CGrphset.Fields("Year").Value = Yr
                CGrphset.Fields("Month").Value = Mth
            End If
            ' Graph sales use SubTotal, the same figure as the customer's sales totals, while the
            ' balance below uses Total.
            Qrec(CGrphset, "SalesVal", "", Val(SubTotal) * sign)
            Qrec(CGrphset, "ProfitVal", "", InvProfit * sign)
            Qrec(CGrphset, "Trans", "", 1)
            If UpdateRec(CGrphset) = False Then Throw New Exception("Error CustomerUpdate " & errorMessage)

            ' Payment methods 1 to 8 count as paid at the sale, and any other posts the unpaid
            ' part to the account. A Total of 200 with 50 paid adds 150 to Current and Total, or
            ' −150 on a credit note.
            If Paymethod < 1 Or Paymethod > 8 Then
                ' The balance goes to the bill-to customer. If that code is not found, the balance
                ' update is skipped without error.
                Custset.Seek("=", BillTo)
                If Custset.NoMatch = False Then
                    If EditRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & errorMessage)
                    Qrec(Custset, "Current", "", (Val(Total) - InvPaid) * sign)
                    Qrec(Custset, "Total", "", (Val(Total) - InvPaid) * sign)
                    If UpdateRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & errorMessage)
                End If
                ' Custset is sought back to the sold-to customer, so later steps find it there and
                ' not on the bill-to account.
                Custset.Seek("=", CustCode)
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function CustomerUpdateSQL() As Boolean
        Dim sign As Integer = 1
        Dim CustCode, BillTo, Whr, Dte As String
        Dim Sale(1), Pft(1) As Double
        Try
            If InvType = "C" Then sign = -1
            CustCode = Trim(getO(velvatixO, 1, "CustCode"))
            Whr = " where CustCode ='" & Replace(CustCode, "'", "''") & "'"
            ' The current totals are read once. The increments below are worked out in code from
            ' this snapshot.
            Dim ds As DataSet = getD("Select Billto,SalValMtd,SalValYtd,PftValMtd,PftValYtd,FSale,Rewards,LoyaltyPoints from Customer" & Whr)
            If ds.Tables(0).Rows.Count = 0 Then Throw New Exception("Customer " & CustCode & " not Found...")
            Dim r As DataRow = ds.Tables(0).Rows(0)
            BillTo = CustCode
            If Trim(r("Billto") & "") > "" Then BillTo = Trim(r("Billto") & "")
            ' Dates are written as dd/MMM/yyyy text literals throughout the SQL halves.
            Dte = VELVATIXDateDT.ToString("dd/MMM/yyyy")
            ' The new totals are worked out here, because every right-hand side of one UPDATE sees
            ' the row as it was.
            Sale(0) = Val(r("SalValMtd") & "") + Val(SubTotal) * sign : Sale(1) = Val(r("SalValYtd") & "") + Val(SubTotal) * sign
            Pft(0) = Val(r("PftValMtd") & "") + InvProfit * sign : Pft(1) = Val(r("PftValYtd") & "") + InvProfit * sign
            s = "Update Customer Set SalValMtd=" & Sale(0) & ",SalValYtd=" & Sale(1) & ",PftValMtd=" & Pft(0) & ",PftValYtd=" & Pft(1)
            ' IIf evaluates both branches. A zero Double divisor gives Infinity or NaN rather than
            ' an error, and the condition then picks 0.
            s = s & ",PftPcMtd=" & IIf(Sale(0) <> 0, Pft(0) * 100 / Sale(0), 0) & ",PftPcYtd=" & IIf(Sale(1) <> 0, Pft(1) * 100 / Sale(1), 0)
            ' The transaction counters need no snapshot: they are incremented in the statement
            ' itself.
            s = s & ",TransMtd=TransMtd + 1,TransYtd=TransYtd + 1,LSale='" & Dte & "',LastModified='" & Dte & "',BatchNo=" & recBatchNo
            If Not IsDate(r("FSale") & "") Then s = s & ",FSale='" & Dte & "'"
            ' Points use the same rounding as the DAO half, applied to the snapshot value.
            If r("Rewards") = True Then s = s & ",LoyaltyPoints=" & Int(Val(r("LoyaltyPoints") & "") + Val(Total) * Val(BusinfoDS.Tables(0).Rows(0)("RewardPointsperDollar") & "") * sign + 0.49)
            putD(s & Whr)

            Mth = CInt(Val(Mid(Trim(getO(velvatixO, 1, "DueDate")), 4, 2)))
            Yr = CInt(Val(Mid(Trim(getO(velvatixO, 1, "DueDate")), 7, 4)))
            ' Whr is extended with year and month, so the existence test and the Update both hit
            ' one CustGrph row.
            Whr = Whr & " and [Year]=" & Yr & " and [Month]=" & Mth
            ' A missing month row is inserted with zeros, so the additive Update after it works
            ' the same whether the row existed or not.
            If getD("Select CustCode from CustGrph" & Whr).Tables(0).Rows.Count = 0 Then
                putD("Insert into CustGrph (CustCode,[Year],[Month],SalesVal,ProfitVal,Trans) Values ('" & Replace(CustCode, "'", "''") & "'," & Yr & "," & Mth & ",0,0,0)")
            End If
            putD("Update CustGrph Set SalesVal=SalesVal + " & Val(SubTotal) * sign & ",ProfitVal=ProfitVal + " & InvProfit * sign & ",Trans=Trans + 1" & Whr)

            If Paymethod < 1 Or Paymethod > 8 Then
                ' Only the unpaid part, Total minus InvPaid, is posted, and only to BillTo. A
                ' BillTo with no Customer row simply updates nothing.
                putD("Update Customer Set [Current]=[Current] + " & (Val(Total) - InvPaid) * sign & ",Total=Total + " & (Val(Total) - InvPaid) * sign & " where CustCode ='" & Replace(BillTo, "'", "''") & "'")
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region " Order deletion "
    Private Function OrderID() As String
        ' The quotes are doubled for pasting into SQL text. OrderQuery passes the ID as a
        ' parameter instead and does not double them.
        Return Replace("CO" & Trim(getO(velvatixO, 1, "PackSlip")), "'", "''")
    End Function

    ' A query on PBO whose pRef is the order's ID (CO plus PackSlip) unless another is given.
    Private Function OrderQuery(ByVal sql As String, Optional ByVal ID As String = Nothing) As DAO.QueryDef
        ' An empty name makes a temporary QueryDef. The PARAMETERS clause declares pRef as text,
        ' so its value is bound rather than concatenated.
        OrderQuery = Pbodb.CreateQueryDef("", "PARAMETERS pRef Text ( 255 ); " & sql)
        ' If(ID, …) falls back to CO plus PackSlip only when ID is Nothing.
        OrderQuery.Parameters("pRef").Value = If(ID, "CO" & Trim(getO(velvatixO, 1, "PackSlip")))
    End Function

    ''' <summary>
    ''' The invoiced order (CO plus PackSlip, in PBO) loses its header once none of its lines has an
    ''' ordered quantity left. A back order keeps it.
    ''' </summary>
    Private Function VelvatixDeleteDAO() As Boolean
        Try
            ' Transfers and invoices without a PackSlip have no customer order to tidy, so the
            ' step succeeds without doing anything.
            If InvType = "X" Or Trim(getO(velvatixO, 1, "PackSlip")) = "" Then Return True
            ' Any order line still carrying an ordered quantity above zero keeps the header.
            Dim OrdSet As DAO.Recordset = OrderQuery("Select * from Stktrans where ID = pRef and Ord > 0").OpenRecordset()
            ' A RecordCount of 0 reliably means an empty DAO recordset, so the Pbstrans header is
            ' deleted only when no open line remains.
            If OrdSet.RecordCount = 0 Then OrderQuery("Delete * from Pbstrans where ID = pRef").Execute()
            OrdSet.Close()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function VelvatixDeleteSQL() As Boolean
        Try
            ' The same exits apply as in VelvatixDeleteDAO: transfers and orders without a
            ' PackSlip are left alone.
            If InvType = "X" Or Trim(getO(velvatixO, 1, "PackSlip")) = "" Then Return True
            ' The test is part of the statement, so it sees the order lines as the script has left them.
            putD("Delete from Pbstrans where ID ='" & OrderID() & "' and not exists (Select UID from Stktrans where ID ='" & OrderID() & "' and Ord > 0)")
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the order's lines that have nothing left on order. With BusInfo.IECOZero the zeroed
    ''' lines are kept, as StkUpdate keeps them.
    ''' </summary>
    Private Function DeleteCustOrdersDAO() As Boolean
        Try
            If InvType = "X" Or Trim(getO(velvatixO, 1, "PackSlip")) = "" Then Return True
            ' With IECOZero set, lines at zero stay in place and the step ends early.
            If Businfoset.Fields("IECOZero").Value = True Then Return True
            ' `Ord <= 0` also removes lines driven negative, not just those at exactly zero.
            OrderQuery("Delete * from Stktrans where ID = pRef and Ord <= 0").Execute()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function DeleteCustOrdersSQL() As Boolean
        Try
            If InvType = "X" Or Trim(getO(velvatixO, 1, "PackSlip")) = "" Then Return True
            ' The flag is read from the first BusinfoDS row, mirroring the Businfoset check in the
            ' DAO half.
            If BusinfoDS.Tables(0).Rows(0)("IECOZero") = True Then Return True
            ' The ID is quoted through OrderID, so an apostrophe in PackSlip stays inside the
            ' literal.
            putD("Delete from Stktrans where ID ='" & OrderID() & "' and Ord <= 0")
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region " Stock transactions "
    ''' <summary>
    ''' The 32 names must stay in step, position by position, with the array TrnValues returns. Both
    ''' TrnUpdate halves pair them by index, so inserting a field in one list only would shift every
    ''' value after it.
    ''' </summary>
    Private Shared ReadOnly TrnFields() As String = {"ID", "TrnType", "Lne", "Reference", "OrderNo", "PackSlip", "InvNo", "DueDate", "Part", "Desc", "TaxCode",
        "Ord", "Supp", "BkOrd", "Price", "InvPrice", "Nett", "SalesTax", "GST", "RetailTax", "Cost", "Profit", "Salesman", "UserID", "BatchNo",
        "FromArea", "ToArea", "DeptCode", "EnteredFrom", "PartsLabour", "Hour", "WHQty"}

    ''' <summary>
    ''' The values of one stock transaction row, in the order of TrnFields. IE/TI/CG rows carry the
    ''' line as supplied (negated on a credit note; CT is the CG line arriving at the destination). A
    ''' BO row carries the back-ordered quantity, under the order's ID when there is a PackSlip so
    ''' that MatchOrders finds it on the next invoice.
    ''' </summary>
    Private Function TrnValues(ByVal Row As Integer, ByVal TransType As String) As Object()
        Dim sign As Integer = 1
        ' Supp is the quantity supplied now, and Bord the quantity left on back order.
        Dim Qty As Double = Val(getO(stkO, Row, "Supp")), BOQty As Double = Val(getO(stkO, Row, "Bord"))
        Dim Price As Double = Val(getO(stkO, Row, "Price")), Nett As Double = Val(getO(stkO, Row, "Nett"))
        Dim Tax As Double = Val(getO(stkO, Row, "SalesTax")), Profit As Double = Val(getO(stkO, Row, "Profit"))
        ' The ID is the first two letters of TransType followed by the invoice number. For
        ' example, "IE" with invoice 121 gives "IE121". Trim strips the leading space that Str
        ' gives a positive number.
        Dim ID As String = Left(TransType, 2), FromArea As String = CsgnList, ToArea As String = ""
        If InvType = "C" Then sign = -1
        ' A CT row is filed under the CG prefix, so both halves of a consignment transfer share
        ' one ID.
        If TransType = "CT" Then ID = "CG"
        ID = ID & Trim(Str(InvoiceNo))
        ' A transfer moves from CsgnFrom to CsgnList. Other types record CsgnList as FromArea with
        ' no ToArea.
        If InvType = "X" Then FromArea = CsgnFrom : ToArea = CsgnList
        If TransType = "BO" Then
            If Trim(getO(velvatixO, 1, "PackSlip")) > "" Then ID = "CO" & Trim(getO(velvatixO, 1, "PackSlip"))
            ' A back-order row supplies nothing. Its Nett is the value of what is owed, for
            ' example 3 back-ordered at 12.50 gives 37.5, and it carries no tax or profit.
            Qty = 0 : Nett = BOQty * Price : Tax = 0 : Profit = 0
        Else
            ' Non-back-order rows carry no back-order quantity, so their Ord equals Supp.
            BOQty = 0
        End If
        Dim PL As String = "P"
        ' TaxCode "L" marks the line as labour ("L"); every other code gives "P".
        If Trim(getO(stkO, Row, "TaxCode")) = "L" Then PL = "L"
        ' Ord is (Qty + BOQty) × sign. A credit line of 2 therefore gives Ord −2 and Supp −2,
        ' while BkOrd, Price and Cost stay unsigned. CsgnQty is whatever the class field holds at
        ' this moment.
        Return New Object() {ID, TransType, Row, Trim(getO(velvatixO, 1, "CustCode")), Trim(getO(velvatixO, 1, "OrderNo")), Trim(getO(velvatixO, 1, "PackSlip")),
            Trim(Str(InvoiceNo)), DueDateDT, Trim(getO(stkO, Row, "Part")), Trim(getO(stkO, Row, "Desc")), Trim(getO(stkO, Row, "TaxCode")),
            (Qty + BOQty) * sign, Qty * sign, BOQty, Price, Price, Nett * sign, Tax * sign, Tax * sign, Val(getO(stkO, Row, "RetailTax")) * sign,
            Val(getO(stkO, Row, "UnitCost")), Profit * sign, Trim(getO(velvatixO, 1, "SalesMan")), VELVATIXUser & "", recBatchNo,
            FromArea & "", ToArea, Trim(getO(velvatixO, 1, "CurrentDept")), "IE", PL, Hour(Now), CsgnQty}
    End Function

    ''' <summary>
    ''' Adds the row to TrnSet (StkSet, or BOSet for back orders). With PartYN, Prodset is on the
    ''' line's product and its stock is recorded.
    ''' </summary>
    Private Function TrnUpdateDAO(ByVal TrnSet As DAO.Recordset, ByVal Row As Integer, ByVal TransType As String, ByVal PartYN As Boolean) As Boolean
        Try
            ' The values are built before AddNew, so a failure in TrnValues leaves no half-added
            ' row.
            Dim v() As Object = TrnValues(Row, TransType)
            If AddNewRec(TrnSet) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)
            For i As Integer = 0 To TrnFields.Length - 1
                ' String values go through Qtrn. Every other value, such as numbers and the due
                ' date, is assigned to its field as is.
                If TypeOf v(i) Is String Then Qtrn(TrnSet, TrnFields(i), v(i)) Else TrnSet.Fields(TrnFields(i)).Value = v(i)
            Next
            ' The stock figure is copied from Prodset's current record, so the caller must have
            ' Prodset on this line's product.
            If PartYN Then TrnSet.Fields("InStkQty").Value = Val(Prodset.Fields("InStkQty").Value & "")
            If UpdateRec(TrnSet) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function TrnUpdateSQL(ByVal Row As Integer, ByVal TransType As String, ByVal PartYN As Boolean) As Boolean
        Try
            Dim v() As Object = TrnValues(Row, TransType)
            Dim cols As String = "", vals As String = ""
            For i As Integer = 0 To TrnFields.Length - 1
                ' Every column is bracketed, because names such as Desc and Hour would otherwise
                ' read as SQL keywords.
                cols = cols & ",[" & TrnFields(i) & "]"
                If TypeOf v(i) Is String Then
                    ' Strings are quoted with doubled apostrophes.
                    vals = vals & ",'" & Replace(v(i), "'", "''") & "'"
                ElseIf TypeOf v(i) Is Date Then
                    ' Dates become dd/MMM/yyyy text, like the other SQL halves.
                    vals = vals & ",'" & CDate(v(i)).ToString("dd/MMM/yyyy") & "'"
                Else
                    ' Numbers and other values are pasted in as they convert to text.
                    vals = vals & "," & v(i)
                End If
            Next
            ' The stock is taken inside the statement, after the product updates queued before it.
            If PartYN Then cols = cols & ",InStkQty" : vals = vals & ",(Select InStkQty from Product where Part ='" & Replace(Trim(getO(stkO, Row, "Part")), "'", "''") & "')"
            ' Both lists begin with a comma, which Mid(…, 2) strips off.
            putD("Insert into Stktrans (" & Mid(cols, 2) & ") Values (" & Mid(vals, 2) & ")")
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region " Consignment and locations "
    ''' <summary>
    ''' A move between two different areas goes through transit; a move into or out of TRNST itself
    ''' does not. The callers then ask the destination's CsgnArea.UseTransitArea.
    ''' </summary>
    Private Function isTransitAreaDAO(ByVal fromArea As String, ByVal toArea As String) As Boolean
        ' Trimming and upper-casing make "main " and "MAIN" the same area.
        fromArea = UCase(Trim(fromArea)) : toArea = UCase(Trim(toArea))
        ' For example, MAIN to NORTH is true, MAIN to MAIN is false, anything into or out of TRNST
        ' is false, and an empty area on either side is false.
        Return fromArea > "" And toArea > "" And fromArea <> toArea And fromArea <> "TRNST" And toArea <> "TRNST"
    End Function

    ''' <summary>The SQL callers use the answer directly, so the destination's flag is asked here.</summary>
    Private Function isTransitAreaSQL(ByVal fromArea As String, ByVal toArea As String) As Boolean
        ' Only a move that passes the area test looks up the destination.
        If Not isTransitAreaDAO(fromArea, toArea) Then Return False
        Dim ds As DataSet = getD("Select UseTransitArea from CsgnArea where Area ='" & Replace(Trim(toArea), "'", "''") & "'")
        ' AndAlso reads Rows(0) only when a row exists, so an unknown destination answers False.
        Return ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0)("UseTransitArea") = True
    End Function
#End Region

#Region " Kits "
    ''' <summary>
    ''' With Info.AutoKit a kit sold is built from its components on the spot: each component's
    ''' stock goes down by KitQty per kit and counts as usage, the kit's stock goes back up by the
    ''' kits built at the components' cost, and each move gets a KM stock transaction. With
    ''' KitCheckStockLvl only the kits that stock does not cover are built. A credit note reverses
    ''' it. As in UpdatePOS.UpdateKits.
    ''' </summary>
    Private Function UpdateKitsDAO() As Boolean
        Dim Part, Mstr, Lcn As String
        Dim Qty, Usage, StockLevel, OldStock As Single
        Dim Sign As Integer = 1
        Dim TotalCost, OldCost As Double
        Dim Compnt As DAO.Recordset
        Dim KitQuery As DAO.QueryDef
        Try
            If InvType = "C" Then Sign = -1
            ' Kits are built in the area the stock leaves: CsgnFrom for a transfer, CsgnList
            ' otherwise.
            Lcn = CsgnList : If InvType = "X" Then Lcn = CsgnFrom
            ' With consignment on and KitFromCsgn off, kits are built only when selling from the
            ' warehouse area CsgnWH. The area names are compared case-blind.
            If CsgnYN AndAlso (Infoset.Fields("KitFromCsgn").Value = False And UCase(Lcn) <> UCase(CsgnWH)) Then Return True
            Mth = CInt(Val(Mid(Trim(getO(velvatixO, 1, "DueDate")), 4, 2)))
            Yr = CInt(Val(Mid(Trim(getO(velvatixO, 1, "DueDate")), 7, 4)))
            For StkIdx As Integer = 1 To stkO.Length - 1
                Part = Trim(getO(stkO, StkIdx, "Part")) : Qty = Val(getO(stkO, StkIdx, "Supp")) : TotalCost = 0
                ' Part is trimmed, so the comparison with Space(20) holds for a non-empty code
                ' whose first character sorts above a space. Lines with nothing supplied are
                ' skipped.
                If Part > Space(20) And Qty <> 0 Then
                    ' A line is a kit only when it is in KitInvset and also has a product record.
                    KitInvset.Seek("=", Part) : Prodset.Seek("=", Part)
                    If Not KitInvset.NoMatch And Not Prodset.NoMatch Then
                        If Pbsinfoset.Fields("KitCheckStockLvl").Value = True Then
                            ' Prodset already shows the stock after this sale, so adding Qty gives
                            ' the stock before it. With 5 in stock and 8 sold, InStkQty is −3 and
                            ' StockLevel is 5, so 3 kits are built. With 10 in stock and 4 sold,
                            ' none are built.
                            StockLevel = Val(Prodset.Fields("InStkQty").Value & "") + Qty
                            If CsgnYN Then
                                ' With consignment, the stock level comes from the area's ProdCsgn
                                ' row. A missing row counts as 0, so every kit sold is built.
                                CsgnSet.Seek("=", Part, Lcn) : StockLevel = 0
                                If Not CsgnSet.NoMatch Then StockLevel = Val(CsgnSet.Fields("InStkQty").Value & "") + Qty
                            End If
                            ' Negative stock counts as 0, so every kit sold beyond it is built.
                            If StockLevel < 0 Then StockLevel = 0
                            If Qty > StockLevel Then Qty = Qty - StockLevel Else Qty = 0
                        End If
                        ' KitManual kits are never built automatically.
                        If Prodset.Fields("KitManual").Value = False And Qty <> 0 Then
                            KitQuery = Pbsdb.CreateQueryDef("", "PARAMETERS pKitCode Text; SELECT * FROM Kit Where KitCode = pKitCode")
                            KitQuery.Parameters("pKitCode").Value = Part
                            Compnt = KitQuery.OpenRecordset()
                            ' The RecordCount test lets a kit with no component rows skip the
                            ' loop.
                            Do While Compnt.RecordCount > 0 And Not Compnt.EOF
                                Mstr = Trim(Compnt.Fields("KitPart").Value & "") : Usage = Val(Compnt.Fields("KitQty").Value & "")
                                Prodset.Seek("=", Mstr)
                                If Not Prodset.NoMatch And Mstr > Space(20) Then
                                    ' The build cost per kit is the sum of AveCost × KitQty over
                                    ' the components that are not ZeroStock. For example, 2 at
                                    ' 3.00 plus 1 at 4.00 gives 10.00.
                                    If Prodset.Fields("ZeroStock").Value = False Then TotalCost = TotalCost + Val(Prodset.Fields("AveCost").Value & "") * Usage
                                    ' Components leave stock at KitQty × kits built. Three kits
                                    ' needing 2 each move −6, or +6 on a credit note.
                                    If Not KitMoveDAO(Mstr, Lcn, -Usage * Qty * Sign, True) Then Throw New Exception("Error UpdateKits " & errorMessage)
                                    ' The component's KM row records the cost of its share in one
                                    ' kit, AveCost × KitQty.
                                    If Not KitTrnDAO(Mstr, -Usage * Qty * Sign, Val(Prodset.Fields("AveCost").Value & "") * Usage) Then Throw New Exception("Error UpdateKits " & errorMessage)
                                End If
                                Compnt.MoveNext()
                            Loop
                            Compnt.Close()
                            ' The kit's cost is averaged with the build cost, then the kits built go into stock.
                            Prodset.Seek("=", Part)
                            If Prodset.Fields("ZeroStock").Value = False Then
                                If EditRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & errorMessage)
                                OldCost = Val(Prodset.Fields("AveCost").Value & "")
                                ' OldStock takes the kits about to be built out of the current
                                ' stock, and the average below weighs them against it.
                                OldStock = Val(Prodset.Fields("InStkQty").Value & "") - Qty * Sign
                                Prodset.Fields("LastCost").Value = TotalCost
                                ' A zero old cost, an old stock of 1 or less, or a resulting stock
                                ' below 1 takes the build cost outright. Otherwise the costs are
                                ' averaged by quantity: 10 on hand at 8.00 plus 5 built at 10.00
                                ' give (80 + 50) / 15 ≈ 8.67.
                                If OldCost = 0 Or OldStock <= 1 Or OldStock + Qty * Sign < 1 Then
                                    Prodset.Fields("AveCost").Value = TotalCost
                                Else
                                    Prodset.Fields("AveCost").Value = ((OldStock * OldCost) + (Qty * Sign * TotalCost)) / (OldStock + Qty * Sign)
                                End If
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & errorMessage)
                                ' The kits built enter stock as a move that is not usage, so no
                                ' usage totals change.
                                If Not KitMoveDAO(Part, Lcn, Qty * Sign, False) Then Throw New Exception("Error UpdateKits " & errorMessage)
                            End If
                            ' The kit's KM row uses its AveCost as it now stands. This call sits
                            ' outside the ZeroStock test, so a ZeroStock kit still gets its row.
                            If Not KitTrnDAO(Part, Qty * Sign, Val(Prodset.Fields("AveCost").Value & "")) Then Throw New Exception("Error UpdateKits " & errorMessage)
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves Move units into the stock of Part (Prodset is on it), in area Lcn with consignment on,
    ''' and its location. A component (Used) also books -Move as usage, in the product, the area
    ''' and the month's ProdGrph/CsgnGrph rows. ZeroStock products keep their stock.
    ''' </summary>
    Private Function KitMoveDAO(ByVal Part As String, ByVal Lcn As String, ByVal Move As Single, ByVal Used As Boolean) As Boolean
        Dim InStock As Single
        Dim Flds() As String = {"UseQtyMtd", "UseQtyYtd"}
        Try
            ' With SalesIncludeUsage, usage is also counted in the sales quantity totals.
            If Businfoset.Fields("SalesIncludeUsage").Value = True Then Flds = New String() {"UseQtyMtd", "UseQtyYtd", "SalQtyMtd", "SalQtyYtd"}
            ' A ZeroStock product keeps its stock and values untouched. Only the graph usage
            ' further down can still be booked for it.
            If Prodset.Fields("ZeroStock").Value = False Then
                If EditRec(Prodset) = False Then Throw New Exception(errorMessage)
                If Used Then
                    ' A component's Move is negative, so −Move adds a positive usage. A move of −6
                    ' books 6 used.
                    For Each f As String In Flds : Qrec(Prodset, f, "", -Move) : Next
                End If
                ' An empty Location defaults to "TBA". The area row below gets the same treatment.
                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                ' With consignment and an area, the stock moves in the area's ProdCsgn row, which
                ' is created on first use.
                If CsgnYN And Lcn <> "" Then
                    CsgnSet.Seek("=", Part, Lcn)
                    If CsgnSet.NoMatch = False Then
                        If EditRec(CsgnSet) = False Then Throw New Exception(errorMessage)
                    Else
                        If AddNewRec(CsgnSet) = False Then Throw New Exception(errorMessage)
                        CsgnSet.Fields("Part").Value = Part
                        CsgnSet.Fields("Area").Value = Lcn
                    End If
                    If Used Then
                        For Each f As String In Flds : Qrec(CsgnSet, f, "", -Move) : Next
                    End If
                    Qrec(CsgnSet, "InStkQty", "", Move)
                    ' CsgnQty is the class field that TrnValues and KitTrnDAO write as WHQty. It
                    ' holds the area's stock after this move.
                    CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                    CsgnSet.Fields("InstkVal").Value = CsgnQty * Val(CsgnSet.Fields("AveCost").Value & "")
                    ' LocalQty is the free stock in the area. For example, 20 in stock less 3 on
                    ' customer orders and 2 on job orders gives 15.
                    CsgnSet.Fields("LocalQty").Value = CsgnQty - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                    CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                        ' The warehouse area syncs the product's location, and other areas their
                        ' own. rc receives the result.
                        If Lcn = CsgnWH Then rc = updateLcnDAO(Pbsdb, Part, Lcn, Trim(Prodset.Fields("Location").Value & ""), Move) Else rc = updateLcnDAO(Pbsdb, Part, Lcn, Trim(CsgnSet.Fields("Location").Value & ""), Move)
                    End If
                    If UpdateRec(CsgnSet) = False Then Throw New Exception(errorMessage)
                    ' CsgnSet is sought to the warehouse row so that the product's LocalQty below
                    ' is based on warehouse stock.
                    CsgnSet.Seek("=", Part, CsgnWH)
                    InStock = 0 : If Not CsgnSet.NoMatch Then InStock = Val(CsgnSet.Fields("InStkQty").Value & "")
                    ' The product's total stock is set from addCsgnDAO while Prodset is still in
                    ' its edit.
                    Prodset.Fields("InStkQty").Value = addCsgnDAO(Pbsdb, Part)
                Else
                    If Businfoset.Fields("SyncLocationQty").Value = True Then rc = updateLcnDAO(Pbsdb, Part, "", Trim(Prodset.Fields("Location").Value & ""), Move)
                    ' Without consignment, the move goes straight to the product's stock, which is
                    ' also the base for LocalQty.
                    Qrec(Prodset, "InStkQty", "", Move)
                    InStock = Val(Prodset.Fields("InStkQty").Value & "")
                End If
                Prodset.Fields("LocalQty").Value = InStock - Val(Prodset.Fields("CustOrdQty").Value & "")
                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                ' With ActivePartsOnly, any part whose stock moves is marked active.
                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                If UpdateRec(Prodset) = False Then Throw New Exception(errorMessage)
            End If
            If Used Then
                ' Graph rows are booked only for usage. A missing month row is added with its key
                ' fields first.
                PGrphSet.Seek("=", Part, Yr, Mth)
                If PGrphSet.NoMatch = False Then
                    If EditRec(PGrphSet) = False Then Throw New Exception(errorMessage)
                Else
                    If AddNewRec(PGrphSet) = False Then Throw New Exception(errorMessage)
                    PGrphSet.Fields("Part").Value = Part : PGrphSet.Fields("Year").Value = Yr : PGrphSet.Fields("Month").Value = Mth
                End If
                Qrec(PGrphSet, "UsageQty", "", -Move)
                If UpdateRec(PGrphSet) = False Then Throw New Exception(errorMessage)
                If CsgnYN Then
                    ' The area graph row is keyed by CsgnList, together with part, year and month.
                    CsgnGrphSet.Seek("=", Part, CsgnList, Yr, Mth)
                    If CsgnGrphSet.NoMatch = False Then
                        If EditRec(CsgnGrphSet) = False Then Throw New Exception(errorMessage)
                    Else
                        If AddNewRec(CsgnGrphSet) = False Then Throw New Exception(errorMessage)
                        CsgnGrphSet.Fields("Part").Value = Part : CsgnGrphSet.Fields("Area").Value = CsgnList
                        CsgnGrphSet.Fields("Year").Value = Yr : CsgnGrphSet.Fields("Month").Value = Mth
                    End If
                    Qrec(CsgnGrphSet, "UsageQty", "", -Move)
                    If UpdateRec(CsgnGrphSet) = False Then Throw New Exception(errorMessage)
                End If
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>The KM stock transaction of one kit move (unless VELVATIXInfo.SupressKitTrn).</summary>
    Private Function KitTrnDAO(ByVal Part As String, ByVal Supp As Single, ByVal Cost As Double) As Boolean
        ' When KM rows are suppressed, the method returns True and adds nothing.
        If Pbsinfoset.Fields("SupressKitTrn").Value = True Then Return True
        If AddNewRec(StkSet) = False Then Return False
        ' All KM rows of one invoice share the ID KM plus the invoice number.
        Qtrn(StkSet, "ID", "KM" & Trim(Str(InvoiceNo)))
        Qtrn(StkSet, "TrnType", "KM")
        Qtrn(StkSet, "Reference", Trim(getO(velvatixO, 1, "CustCode")))
        Qtrn(StkSet, "OrderNo", Trim(getO(velvatixO, 1, "OrderNo")))
        Qtrn(StkSet, "InvNo", Trim(Str(InvoiceNo)))
        StkSet.Fields("DueDate").Value = DueDateDT
        Qtrn(StkSet, "Part", Part)
        StkSet.Fields("Supp").Value = Supp
        StkSet.Fields("Cost").Value = Cost
        ' The stock is copied from Prodset's current record. In UpdateKitsDAO that is the part
        ' just moved.
        StkSet.Fields("InStkQty").Value = Val(Prodset.Fields("InStkQty").Value & "")
        ' WHQty takes CsgnQty as the last KitMoveDAO left it.
        StkSet.Fields("WHQty").Value = CsgnQty
        StkSet.Fields("BatchNo").Value = recBatchNo
        If CsgnYN Then
            Qtrn(StkSet, "FromArea", Trim(CsgnList))
            ' A transfer replaces FromArea with the source area and adds the destination as
            ' ToArea.
            If InvType = "X" Then Qtrn(StkSet, "FromArea", Trim(CsgnFrom)) : Qtrn(StkSet, "ToArea", Trim(CsgnList))
        End If
        Return UpdateRec(StkSet)
    End Function

    ''' <summary>
    ''' The same builds as UpdateKitsDAO, queued. Stock is read before the script runs, so the kit's
    ''' stock level is the one before this sale; totals that depend on queued changes are worked
    ''' out inside the statements. Locations are not moved on this path.
    ''' </summary>
    Private Function UpdateKitsSQL() As Boolean
        Dim Part, Mstr, Lcn, PWhr, GWhr As String
        Dim Qty, Usage, StockLevel, OldStock As Single
        Dim Sign As Integer = 1
        Dim TotalCost, OldCost As Double
        Dim pds, cds, mds As DataSet
        Try
            If InvType = "C" Then Sign = -1
            Lcn = CsgnList : If InvType = "X" Then Lcn = CsgnFrom
            ' This is the same consignment gate as the DAO half, read from InfoDS.
            If CsgnYN AndAlso (InfoDS.Tables(0).Rows(0)("KitFromCsgn") = False And UCase(Lcn) <> UCase(CsgnWH)) Then Return True
            Mth = CInt(Val(Mid(Trim(getO(velvatixO, 1, "DueDate")), 4, 2)))
            Yr = CInt(Val(Mid(Trim(getO(velvatixO, 1, "DueDate")), 7, 4)))
            For StkIdx As Integer = 1 To stkO.Length - 1
                Part = Trim(getO(stkO, StkIdx, "Part")) : Qty = Val(getO(stkO, StkIdx, "Supp")) : TotalCost = 0
                PWhr = " where Part ='" & Replace(Part, "'", "''") & "'"
                ' AndAlso makes the Kit lookup run only for non-empty lines with a quantity. A
                ' part with no Kit rows is not treated as a kit.
                If Part > Space(20) And Qty <> 0 AndAlso getD("Select KitCode from Kit where KitCode ='" & Replace(Part, "'", "''") & "'").Tables(0).Rows.Count > 0 Then
                    pds = getD("Select KitManual,ZeroStock,InStkQty,AveCost from Product" & PWhr)
                    If pds.Tables(0).Rows.Count > 0 Then
                        If PbsinfoDS.Tables(0).Rows(0)("KitCheckStockLvl") = True Then
                            ' The stock is read before the script runs, so it is already the level
                            ' before this sale and needs no added Qty. Stock of 5 with 8 sold
                            ' still builds 3.
                            StockLevel = Val(pds.Tables(0).Rows(0)("InStkQty") & "")
                            If CsgnYN Then
                                cds = getD("Select InStkQty from ProdCsgn" & PWhr & " and Area ='" & Replace(Lcn, "'", "''") & "'")
                                StockLevel = 0 : If cds.Tables(0).Rows.Count > 0 Then StockLevel = Val(cds.Tables(0).Rows(0)("InStkQty") & "")
                            End If
                            If StockLevel < 0 Then StockLevel = 0
                            If Qty > StockLevel Then Qty = Qty - StockLevel Else Qty = 0
                        End If
                        If pds.Tables(0).Rows(0)("KitManual") = False And Qty <> 0 Then
                            cds = getD("Select KitPart,KitQty from Kit where KitCode ='" & Replace(Part, "'", "''") & "'")
                            For Each r As DataRow In cds.Tables(0).Rows
                                Mstr = Trim(r("KitPart") & "") : Usage = Val(r("KitQty") & "")
                                mds = getD("Select ZeroStock,AveCost from Product where Part ='" & Replace(Mstr, "'", "''") & "'")
                                If mds.Tables(0).Rows.Count > 0 And Mstr > Space(20) Then
                                    ' ZeroStock components add no cost and move no stock, just as
                                    ' KitMoveDAO skips their stock.
                                    If mds.Tables(0).Rows(0)("ZeroStock") = False Then
                                        TotalCost = TotalCost + Val(mds.Tables(0).Rows(0)("AveCost") & "") * Usage
                                        KitMoveSQL(Mstr, Lcn, -Usage * Qty * Sign, True)
                                    End If
                                    GWhr = " where Part ='" & Replace(Mstr, "'", "''") & "' and [Year]=" & Yr & " and [Month]=" & Mth
                                    ' Graph usage is posted for every component found, ZeroStock
                                    ' or not, as KitMoveDAO books it outside its ZeroStock test. A
                                    ' missing month row is inserted at zero first.
                                    If getD("Select Part from ProdGrph" & GWhr).Tables(0).Rows.Count = 0 Then putD("Insert into ProdGrph (Part,[Year],[Month],UsageQty) Values ('" & Replace(Mstr, "'", "''") & "'," & Yr & "," & Mth & ",0)")
                                    ' Usage × Qty × Sign equals −Move, the usage KitMoveSQL would
                                    ' book.
                                    putD("Update ProdGrph Set UsageQty=UsageQty + " & Usage * Qty * Sign & GWhr)
                                    KitTrnSQL(Mstr, -Usage * Qty * Sign, Val(mds.Tables(0).Rows(0)("AveCost") & "") * Usage)
                                End If
                            Next
                            OldCost = Val(pds.Tables(0).Rows(0)("AveCost") & "")
                            If pds.Tables(0).Rows(0)("ZeroStock") = False Then
                                ' The kit's stock after this sale, as UpdateKitsDAO finds it, less the kits built.
                                OldStock = Val(pds.Tables(0).Rows(0)("InStkQty") & "") - Qty * Sign
                                ' The header's AdjustStock = 1 also takes off the line's full
                                ' supplied quantity, before any stock-level reduction.
                                If Val(getO(velvatixO, 1, "AdjustStock")) = 1 Then OldStock = OldStock - Val(getO(stkO, StkIdx, "Supp")) * Sign
                                ' TotalCost is reused to hold the result. It keeps the build cost
                                ' under the same three conditions that make UpdateKitsDAO take the
                                ' cost outright.
                                If Not (OldCost = 0 Or OldStock <= 1 Or OldStock + Qty * Sign < 1) Then TotalCost = ((OldStock * OldCost) + (Qty * Sign * TotalCost)) / (OldStock + Qty * Sign)
                                ' Both LastCost and AveCost get the value TotalCost now holds.
                                putD("Update Product Set LastCost=" & TotalCost & ",AveCost=" & TotalCost & PWhr)
                                ' OldCost carries the new cost to the kit's KM row. For a
                                ' ZeroStock kit, it keeps the stored AveCost.
                                OldCost = TotalCost
                                KitMoveSQL(Part, Lcn, Qty * Sign, False)
                            End If
                            KitTrnSQL(Part, Qty * Sign, OldCost)
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Sub KitMoveSQL(ByVal Part As String, ByVal Lcn As String, ByVal Move As Single, ByVal Used As Boolean)
        Dim PWhr As String = " where Part ='" & Replace(Part, "'", "''") & "'"
        Dim Use As String = ""
        If Used Then
            ' The usage fragments are appended to the stock updates, so the same usage lands on
            ' both ProdCsgn and Product.
            Use = ",UseQtyMtd=UseQtyMtd + " & -Move & ",UseQtyYtd=UseQtyYtd + " & -Move
            If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then Use = Use & ",SalQtyMtd=SalQtyMtd + " & -Move & ",SalQtyYtd=SalQtyYtd + " & -Move
        End If
        If CsgnYN And Lcn <> "" Then
            Dim AWhr As String = PWhr & " and Area ='" & Replace(Lcn, "'", "''") & "'"
            ' The existence test reads the table as it stands. A missing area row is inserted with
            ' zeros before the update adds to it.
            If getD("Select Part from ProdCsgn" & AWhr).Tables(0).Rows.Count = 0 Then putD("Insert into ProdCsgn (Part,Area,InStkQty,AveCost,CustOrdQty,JCOrdQty,UseQtyMtd,UseQtyYtd) Values ('" & Replace(Part, "'", "''") & "','" & Replace(Lcn, "'", "''") & "',0,0,0,0,0,0)")
            putD("Update ProdCsgn Set InStkQty=InStkQty + " & Move & Use & AWhr)
            ' Within one UPDATE, the right-hand sides see the row as it was. The derived values
            ' are therefore set in a second statement, after the new InStkQty.
            putD("Update ProdCsgn Set InStkVal=InStkQty*AveCost,LocalQty=InStkQty-CustOrdQty-JCOrdQty,LocalVal=(InStkQty-CustOrdQty-JCOrdQty)*AveCost" & AWhr)
            ' The product's stock becomes the sum over all its area rows, worked out inside the
            ' statement, so it includes the change queued just before.
            putD("Update Product Set InStkQty=(Select Sum(InStkQty) from ProdCsgn" & PWhr & ")" & Use & PWhr)
        Else
            putD("Update Product Set InStkQty=InStkQty + " & Move & Use & PWhr)
        End If
        ' This is again a separate statement, so the values and LocalQty use the stock as just
        ' updated.
        putD("Update Product Set InStkVal=InStkQty*AveCost,LocalQty=InStkQty-CustOrdQty,LocalVal=(InStkQty-CustOrdQty)*AveCost" & PWhr)
    End Sub

    Private Sub KitTrnSQL(ByVal Part As String, ByVal Supp As Single, ByVal Cost As Double)
        If PbsinfoDS.Tables(0).Rows(0)("SupressKitTrn") = True Then Exit Sub
        Dim FromArea As String = "", ToArea As String = ""
        ' With consignment, FromArea is CsgnList. A transfer overrides it with the source area and
        ' adds CsgnList as ToArea.
        If CsgnYN Then FromArea = Trim(CsgnList)
        If CsgnYN And InvType = "X" Then FromArea = Trim(CsgnFrom) : ToArea = Trim(CsgnList)
        ' InStkQty is taken by a subquery when the statement runs, after the queued stock moves.
        ' WHQty takes CsgnQty as the class field holds it.
        putD("Insert into Stktrans (ID,TrnType,Reference,OrderNo,InvNo,DueDate,Part,Supp,Cost,InStkQty,WHQty,BatchNo,FromArea,ToArea) Values ('KM" & Trim(Str(InvoiceNo)) & "','KM','" &
             Replace(Trim(getO(velvatixO, 1, "CustCode")), "'", "''") & "','" & Replace(Trim(getO(velvatixO, 1, "OrderNo")), "'", "''") & "','" & Trim(Str(InvoiceNo)) & "','" &
             DueDateDT.ToString("dd/MMM/yyyy") & "','" & Replace(Part, "'", "''") & "'," & Supp & "," & Cost & ",(Select InStkQty from Product where Part ='" & Replace(Part, "'", "''") & "')," &
             CsgnQty & "," & recBatchNo & ",'" & Replace(FromArea, "'", "''") & "','" & Replace(ToArea, "'", "''") & "')")
    End Sub
#End Region

End Class

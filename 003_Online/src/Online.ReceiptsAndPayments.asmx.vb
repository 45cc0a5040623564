' Posts a single receipt or supplier payment row onto an invoice, the matching customer or
' supplier master record and that party's monthly totals row. Both functions read the fields
' CustSupp, InvNo, Amount, TrnDate and ApplyDate from the current row of ps. They open their own
' recordsets on pbsdb and take the reference date VelvatixDate from the Info table. They write in
' a fixed order: invoice first, then master, then monthly row. Each returns "Success", a string
' starting with ":No Matching Invoice" when no invoice is found, or "!" followed by an error
' message.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Math
Imports TalviTo
Imports DAO

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Posts a customer receipt. It finds the invoice, adds Amount to its Paid, credits the
    ''' customer's month and year receipt totals, reduces one aging bucket and adds Amount to
    ''' RcptVal for the customer and TrnDate month.
    ''' </summary>
    Private Function UpdateCustomerReceipts(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim pbsinfo As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim custmast As DAO.Recordset = pbsdb.OpenRecordset("customer")
        Dim pbstrans As DAO.Recordset = pbsdb.OpenRecordset("Pbstrans")
        custmast.Index = "CustCode"
        Dim custgraph As DAO.Recordset = pbsdb.OpenRecordset("CustGrph")
        custgraph.Index = "CustCode"
        ' The invoice id is "IE" followed by InvNo, and it must also match Billto. Single quotes
        ' in InvNo and CustSupp are doubled so each value stays inside its quoted literal.
        Dim SQL As String = "Select * from Pbstrans where id= 'IE" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
        pbstrans.Close()
        pbstrans = pbsdb.OpenRecordset(SQL)
        ' An IE invoice takes precedence. The JN id is tried only when no IE row matched, so an IE
        ' and a JN invoice with the same number never both receive the receipt.
        If pbstrans.RecordCount = 0 Then
            'try JN (Service Invoice) 
            SQL = "Select * from Pbstrans where id= 'JN" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
            pbstrans.Close()
            pbstrans = pbsdb.OpenRecordset(SQL)
        End If
        Try
            ' With no invoice found, nothing has been written yet. All four recordsets are closed
            ' and the message carries the raw InvNo.
            If pbstrans.RecordCount = 0 Then
                Dim TranID As String = ps.Fields("InvNo").Value & ""
                pbsinfo.Close()
                custmast.Close()
                pbstrans.Close()
                custgraph.Close()
                Return ":No Matching Invoice:" & TranID & " for Receipt"
            End If
            EditRec(pbstrans)
            ' Null fields become "" and Val("") is 0, so an empty Paid counts as zero. Example:
            ' Paid 40 plus Amount 60 gives Paid 100.
            pbstrans.Fields("Paid").Value = Val(pbstrans.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' UnPaid is recomputed from Total and the Paid value just set, not decremented. With
            ' Total 100 and Paid 100 it becomes 0.
            pbstrans.Fields("UnPaid").Value = Val(pbstrans.Fields("Total").Value & "") - Val(pbstrans.Fields("Paid").Value & "")
            pbstrans.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(pbstrans) = False Then
                Throw New System.Exception("Error-Update " & pbstrans.Name & "-" & errorMessage)
            End If
            Dim CustCode As String = Trim(ps.Fields("CustSupp").Value & "")
            ' The customer code is trimmed before the seek, and a new record is stored with the
            ' same trimmed code, so later seeks find it.
            custmast.seek("=", CustCode)
            If Not custmast.NoMatch Then
                If EditRec(custmast) = False Then
                    Throw New System.Exception("Error-Edit " & custmast.Name & "-" & errorMessage)
                End If
            Else
                ' An unknown customer gets a new master row with area set to StoreCode and rptcode
                ' "PX". The receipt totals and buckets below then start from zero, so the new
                ' buckets go negative.
                If AddNewRec(custmast) = False Then
                    Throw New System.Exception("Error-AddNew " & custmast.Name & "-" & errorMessage)
                End If
                custmast.Fields("CustCode").Value = Trim(ps.Fields("custsupp").Value & "")
                custmast.Fields("area").Value = StoreCode
                custmast.Fields("rptcode").Value = "PX"
            End If
            custmast.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            ' Month-to-date and year-to-date receipts both grow by the same Amount. Nothing here
            ' resets either of them.
            custmast.Fields("RecMtd").Value = Val(custmast.Fields("RecMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            custmast.Fields("RecYtd").Value = Val(custmast.Fields("RecYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' DateDiff counts calendar-month boundaries, not 30-day spans. ApplyDate 31 Jan
            ' against VelvatixDate 1 Feb gives 1, so the amount comes off ThirtyDays. An ApplyDate
            ' after VelvatixDate gives a negative value and falls into Current.
            Dim IdSpan As Integer = DateDiff(DateInterval.Month, ps.Fields("ApplyDate").Value, pbsinfo.Fields("VelvatixDate").Value)
            ' Example beyond the comment above: ApplyDate in October against VelvatixDate in
            ' February gives 4. Any span of 3 or more reduces NinetyDays.
            If IdSpan <= 0 Then
                custmast.Fields("Current").Value = Val(custmast.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf IdSpan = 1 Then
                custmast.Fields("ThirtyDays").Value = Val(custmast.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf IdSpan = 2 Then
                custmast.Fields("SixtyDays").Value = Val(custmast.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf IdSpan >= 3 Then
                custmast.Fields("NinetyDays").Value = Val(custmast.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If
            ' Total is rebuilt from the four buckets rather than adjusted. With Current 100,
            ' ThirtyDays 50 and a receipt of 30 landing in Current, Total becomes 70 + 50 = 120.
            custmast.Fields("Total").Value = Val(custmast.Fields("Current").Value & "") + Val(custmast.Fields("ThirtyDays").Value & "") + Val(custmast.Fields("SixtyDays").Value & "") + Val(custmast.Fields("NinetyDays").Value & "")
            ' LastModified takes the date from the Info table, not the clock.
            custmast.Fields("LastModified").Value = pbsinfo.Fields("VelvatixDate").Value
            If UpdateRec(custmast) = False Then
                Throw New System.Exception("Error-Update " & custmast.Name & "-" & errorMessage)
            End If
            ' Year and month come from TrnDate, while the aging bucket used ApplyDate. A receipt
            ' can therefore age against one month and be charted in another.
            Dim CurrentYear As Integer = Year((ps.Fields("TrnDate").Value & ""))
            Dim CurrentMonth As Integer = Month(ps.Fields("TrnDate").Value)
            'update customer graph
            custgraph.seek("=", CustCode, CurrentYear, CurrentMonth)
            ' The CustCode index is sought with three values, giving one row per customer per
            ' calendar month. A missing month is created with its key fields filled in.
            If Not custgraph.NoMatch Then
                If EditRec(custgraph) = False Then
                    Throw New System.Exception("Error-Edit " & custgraph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(custgraph) = False Then
                    Throw New System.Exception("Error-Edit " & custgraph.Name & "-" & errorMessage)
                End If
                custgraph.Fields("CustCode").Value = CustCode
                custgraph.Fields("Year").Value = CurrentYear
                custgraph.Fields("Month").Value = CurrentMonth
            End If
            ' RcptVal accumulates, so several receipts in one month add together in the same row.
            custgraph.Fields("RcptVal").Value = Val(custgraph.Fields("RcptVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(custgraph) = False Then
                Throw New System.Exception("Error-Edit " & custgraph.Name & "-" & errorMessage)
            End If

            ' Every path closes all four recordsets before returning.
            pbstrans.Close()
            pbsinfo.Close()
            custmast.Close()
            custgraph.Close()
            Return "Success"
        Catch ex As Exception
            ' Rows already saved by earlier UpdateRec calls stay saved; only the recordsets are
            ' closed. The "!" prefix marks the exception text.
            pbstrans.Close()
            pbsinfo.Close()
            custmast.Close()
            custgraph.Close()
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Mirrors UpdateCustomerReceipts for a supplier payment. It uses the Supplier and SuppGrph
    ''' tables, PaidMtd and PaidYtd totals, and PaidVal in the monthly row.
    ''' </summary>
    Private Function UpdateSupplierPayments(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim pbsinfo As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim suppmast As DAO.Recordset = pbsdb.OpenRecordset("Supplier")
        suppmast.Index = "SuppCode"
        Dim suppgraph As DAO.Recordset = pbsdb.OpenRecordset("SuppGrph")
        suppgraph.Index = "SuppCode"
        ' Unlike receipts, the invoice is matched on the SuppCode and InvNo columns, and its ID
        ' only has to begin with "GI". The * is the wildcard of DAO's Like.
        Dim pbstrans As DAO.Recordset = pbsdb.OpenRecordset("Select * from Pbstrans where ID Like 'GI*' and SuppCode='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "' and InvNo='" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "'")
        Try
            'find Supplier Invoice with matching InvNo
            If pbstrans.RecordCount = 0 Then
                pbsinfo.Close()
                suppmast.Close()
                suppgraph.Close()
                pbstrans.Close()
                ' Here the message takes InvNo from ps directly, with a trailing space after the
                ' word Payment.
                Return ":No Matching Invoice: " & ps.Fields("InvNo").Value & " for Supplier Payment "
            End If
            EditRec(pbstrans)
            ' Same arithmetic as for receipts. For example, Total 250, Paid 0 and Amount 100 give
            ' Paid 100 and UnPaid 150.
            pbstrans.Fields("Paid").Value = Val(pbstrans.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            pbstrans.Fields("UnPaid").Value = Val(pbstrans.Fields("Total").Value & "") - Val(pbstrans.Fields("Paid").Value & "")
            pbstrans.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(pbstrans) = False Then
                Throw New System.Exception("Error-Update " & pbstrans.Name & "-" & errorMessage)
            End If
            ' Despite its name, CustCode holds the trimmed supplier code used for both the master
            ' and the monthly seek.
            Dim CustCode As String = Trim(ps.Fields("CustSupp").Value & "")
            suppmast.seek("=", CustCode)

            If Not suppmast.NoMatch Then
                If EditRec(suppmast) = False Then
                    Throw New System.Exception("Error-Edit " & suppmast.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(suppmast) = False Then
                    Throw New System.Exception("Error-AddNew " & suppmast.Name & "-" & errorMessage)
                End If
                ' A new supplier gets area set to StoreCode and rptcode "PX", like a new customer.
                suppmast.Fields("SuppCode").Value = Trim(ps.Fields("custsupp").Value & "")
                suppmast.Fields("area").Value = StoreCode
                suppmast.Fields("rptcode").Value = "PX"
            End If
            suppmast.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            suppmast.Fields("PaidMtd").Value = Val(suppmast.Fields("PaidMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            suppmast.Fields("PaidYtd").Value = Val(suppmast.Fields("PaidYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' The same month-boundary buckets as for receipts apply. A payment applied in the
            ' current month of VelvatixDate reduces Current.
            Dim IdSpan As Integer = DateDiff(DateInterval.Month, ps.Fields("ApplyDate").Value, pbsinfo.Fields("VelvatixDate").Value)
            If IdSpan <= 0 Then
                suppmast.Fields("Current").Value = Val(suppmast.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf IdSpan = 1 Then
                suppmast.Fields("ThirtyDays").Value = Val(suppmast.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf IdSpan = 2 Then
                suppmast.Fields("SixtyDays").Value = Val(suppmast.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf IdSpan >= 3 Then
                suppmast.Fields("NinetyDays").Value = Val(suppmast.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If
            ' Supplier Total is likewise the sum of the four buckets after the reduction.
            suppmast.Fields("Total").Value = Val(suppmast.Fields("Current").Value & "") + Val(suppmast.Fields("ThirtyDays").Value & "") + Val(suppmast.Fields("SixtyDays").Value & "") + Val(suppmast.Fields("NinetyDays").Value & "")
            suppmast.Fields("LastModified").Value = pbsinfo.Fields("VelvatixDate").Value
            If UpdateRec(suppmast) = False Then
                Throw New System.Exception("Error-Update " & suppmast.Name & "-" & errorMessage)
            End If
            ' TrnDate selects the monthly SuppGrph row, keyed by supplier code, year and month.
            Dim CurrentYear As Integer = Year(ps.Fields("trndate").Value & "")
            Dim CurrentMonth As Integer = Month(ps.Fields("trndate").Value)
            'update Supplier graph
            suppgraph.seek("=", CustCode, CurrentYear, CurrentMonth)
            If Not suppgraph.NoMatch Then
                If EditRec(suppgraph) = False Then
                    Throw New System.Exception("Error-Edit " & suppgraph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(suppgraph) = False Then
                    Throw New System.Exception("Error-AddNew " & suppgraph.Name & "-" & errorMessage)
                End If
                suppgraph.Fields("SuppCode").Value = CustCode
                suppgraph.Fields("Year").Value = CurrentYear
                suppgraph.Fields("Month").Value = CurrentMonth
            End If
            ' PaidVal accumulates all payments to the supplier within the TrnDate month.
            suppgraph.Fields("PaidVal").Value = Val(suppgraph.Fields("PaidVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(suppgraph) = False Then
                Throw New System.Exception("Error-Update" & suppgraph.Name & "-" & errorMessage)
            End If

            pbsinfo.Close()
            suppmast.Close()
            pbstrans.Close()
            suppgraph.Close()

            Return "Success"
        Catch ex As Exception

            pbsinfo.Close()
            suppmast.Close()
            pbstrans.Close()
            suppgraph.Close()

            ' Callers get the exception text behind "!". Invoice and master changes already saved
            ' remain in place.
            Return "!" & ex.Message
        End Try
    End Function


End Class

' Posts one purchase record, passed in as ps, into a supplier's running statistics in a DAO
' database. UpdateSupplierStats finds or creates the Supplier row by the trimmed code and adds the
' purchase subtotal to its month-to-date and year-to-date values. It then adds the same subtotal
' to the SuppGrph row keyed by code, due-date year and month, creating that row when absent. When
' the record carries a nonzero unpaid amount, the supplier row is sought again and that amount is
' added to its current and total balances. Any error comes back as a string starting with "!",
' otherwise the result is "Success".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.HttpContext
Imports System.Math
Imports System.IO.Compression
Imports peachtree
Imports peachtree.modUtilities
Imports System.Data.SqlServerCe
Imports M4U
Imports obj4u
Imports Microsoft.Reporting.WebForms

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' The ps recordset must already sit on the purchase to post; it is only read here, never moved
    ''' or closed.
    ''' </summary>
    Private Function UpdateSupplierStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim rsinfo As DAO.Recordset
        Dim rsp As DAO.Recordset
        Dim rss As DAO.Recordset
        Try
            rsinfo = pbsdb.OpenRecordset("Info")
            rsp = pbsdb.OpenRecordset("Supplier")
            rsp.Index = "SuppCode"
            rss = pbsdb.OpenRecordset("SuppGrph")
            rss.Index = "SuppCode"

            Dim mth As Integer
            Dim yr As Integer
            ' Trimmed once and used as the key for every seek below.
            Dim code As String = Trim(ps.Fields("Suppcode").Value & "")
            'alter supplier - purchases mtd/ytd
            rsp.Seek("=", code)
            If rsp.NoMatch = False Then
                If EditRec(rsp) = False Then
                    Throw New Exception("Error-Edit " & rsp.Name & "-" & errorMessage)
                End If
            Else
                ' A supplier missing from the table is created from the purchase's own name and
                ' address fields, skipping null ones so those columns keep their defaults.
                If AddNewRec(rsp) = False Then
                    Throw New Exception("Error-AddNew " & rsp.Name & "-" & errorMessage)
                End If
                rsp.Fields("SuppCode").Value = Trim(ps.Fields("Suppcode").Value & "")
                If IsDBNull(ps.Fields("Name").Value) = False Then
                    rsp.Fields("name").Value = Trim(ps.Fields("name").Value & "")
                End If
                If IsDBNull(ps.Fields("address1").Value) = False Then
                    rsp.Fields("address1").Value = Trim(ps.Fields("address1").Value & "")
                End If
                If IsDBNull(ps.Fields("address2").Value) = False Then
                    rsp.Fields("address2").Value = Trim(ps.Fields("address2").Value & "")
                End If
                If IsDBNull(ps.Fields("address3").Value) = False Then
                    rsp.Fields("address3").Value = Trim(ps.Fields("address3").Value & "")
                End If
                rsp.Fields("status").Value = StoreCode
                rsp.Fields("rptcode").Value = "PX"
            End If
            ' Val of a null field joined with "" gives 0, so a new row with no purchase value and
            ' a subtotal of 150 ends with 150 in both totals.
            rsp.Fields("PurValMtd").Value = Val(rsp.Fields("PurValMtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            rsp.Fields("PurValYtd").Value = Val(rsp.Fields("PurValYtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            rsp.Fields("LastModified").Value = rsinfo.Fields("VelvatixDate").Value
            If UpdateRec(rsp) = False Then
                Throw New Exception("Error-Update " & rsp.Name & "-" & errorMessage)
            End If

            'update supplier graph - purchval
            yr = Year(ps.Fields("duedate").Value & "")
            mth = Month(ps.Fields("duedate").Value)

            ' The SuppCode index on SuppGrph is sought with three values, code, year and month, so
            ' one row gathers each month's purchases for a supplier.
            rss.Seek("=", code, yr, mth)
            If rss.NoMatch = False Then
                If EditRec(rss) = False Then
                    Throw New Exception("Error-Edit " & rss.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rss) = False Then
                    Throw New Exception("Error-AddNew " & rss.Name & "-" & errorMessage)
                End If
                rss.Fields("SuppCode").Value = code
                rss.Fields("Year").Value = yr
                rss.Fields("Month").Value = mth
            End If

            rss.Fields("PurchVal").Value = Val(rss.Fields("PurchVal").Value & "") + Val(ps.Fields("subtotal").Value & "")

            If UpdateRec(rss) = False Then
                Throw New Exception("Error-Edit " & rss.Name & "-" & errorMessage)
            End If

            'update supplier graph - unpaid value
            If Val(ps.Fields("UnPaid").Value & "") <> 0 Then
                ' The seek repositions on the supplier row, which the first update either found or
                ' added.
                rsp.Seek("=", code)
                If rsp.NoMatch = False Then
                    If EditRec(rsp) = False Then
                        Throw New Exception("Error-Edit " & rsp.Name & "-" & errorMessage)
                    End If
                    rsp.Fields("Current").Value = Val(rsp.Fields("Current").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    rsp.Fields("Total").Value = Val(rsp.Fields("Total").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    ' This stamp uses the server clock, while the first update uses VelvatixDate from
                    ' Info.
                    rsp.Fields("LastModified").Value = Date.Now
                    If UpdateRec(rsp) = False Then
                        Throw New Exception("Error-Edit " & rsp.Name & "-" & errorMessage)
                    End If
                End If
            End If

            rsinfo.Close()
            rsp.Close()
            rss.Close()
            Return "Success"
        Catch ex As Exception
            ' Callers detect failure by the leading "!"; updates saved before the failing step
            ' stay saved.
            Return "!" & ex.Message
        End Try
    End Function

End Class

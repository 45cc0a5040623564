' Posts one sale or credit to the customer file in three stages that share the class's recordsets
' and sale totals. The customer's running sales, profit, transaction and loyalty figures are
' updated first, then the customer's monthly history row, and then, for payment type 9 only, the
' balance of the bill-to account. Each stage saves its own record, and any failure is thrown,
' caught at the end and turned into False.
Imports System.Math
Imports System.IO

Partial Public Class UpdatePOS


    ''' <summary>
    ''' Posts one invoice or credit note to the customer totals, the monthly history record and, for
    ''' account sales, the bill-to balance. Returns False with the reason in VELVATIX.errorMessage.
    ''' </summary>
    Public Function CustomerUpdate() As Boolean
        '
        Try
            '
            Dim sign As Integer = 1
            ' A credit note negates every value added below, so a credit with SubTotal 50 takes 50
            ' off the month and year sales.
            If Trim(VELVATIX.getO(velvatixO, 1, "txtINV")) = "CREDIT" Then sign = -1
            '
            'Update CUSTOMER File
            Dim CustCode As String, BillTo As String
            Dim Deposit As Double, Profit As Double, PftPerc As Double, SaleVal As Double, RewardPts As Double
            '
            Custset.Index = "CustCode"
            CustCode = Trim(VELVATIX.getO(velvatixO, 1, "CustCode"))
            BillTo = Trim(VELVATIX.getO(velvatixO, 1, "BillTo"))
            ' Val of an empty or non-numeric field gives 0, so with no deposit the whole Total
            ' reaches the account balance.
            Deposit = Val(Trim(VELVATIX.getO(velvatixO, 1, "Deposit")))
            '
            Custset.Seek("=", CustCode)
            ' An unknown customer code skips the totals and the history row, but the account step
            ' below still runs.
            If Custset.NoMatch = False Then
                '
                If VELVATIX.EditRec(Custset) = False Then
                    Throw New Exception("Error CustomerUpdate " & VELVATIX.errorMessage)
                End If
                '
                Custset("SalValMtd").Value = Val(Custset("SalValMtd").Value & "") + Val(SubTotal) * sign
                Custset("SalValYtd").Value = Val(Custset("SalValYtd").Value & "") + Val(SubTotal) * sign
                Custset("PftValMtd").Value = Val(Custset("PftValMtd").Value & "") + InvProfit * sign
                Custset("PftValYtd").Value = Val(Custset("PftValYtd").Value & "") + InvProfit * sign
                ' Transaction counts are not signed, so a credit also adds one.
                Custset("TransMtd").Value = Val(Custset("TransMtd").Value & "") + 1
                Custset("TransYtd").Value = Val(Custset("TransYtd").Value & "") + 1
                '
                SaleVal = Val(Custset("SalValMtd").Value) : Profit = Val(Custset("PftValMtd").Value)
                ' The percentage comes from the running totals, not this sale: a month of 200
                ' sales and 50 profit gives 25. Zero sales gives 0 rather than dividing by zero.
                PftPerc = 0 : If SaleVal <> 0 Then PftPerc = (Profit * 100) / SaleVal
                Custset("PftPcMtd").Value = PftPerc
                SaleVal = Val(Custset("SalValYtd").Value) : Profit = Val(Custset("PftValYtd").Value)
                PftPerc = 0 : If SaleVal <> 0 Then PftPerc = (Profit * 100) / SaleVal
                Custset("PftPcYtd").Value = PftPerc
                '
                Custset("LSale").Value = VelvatixDate
                ' The first-sale date is set only while no valid date is stored.
                If Not IsDate(Custset("FSale").Value & "") Then Custset("Fsale").Value = VelvatixDate
                '
                Custset("BatchNo").Value = recBatchNo
                Custset("LastModified").Value = VelvatixDate
                '
                If Custset("Rewards").Value = True Then
                    ' Points use Total, not SubTotal: a Total of 20 at 2 points per dollar gives
                    ' 40, or -40 for a credit.
                    RewardPts = (Val(Total) * Val(Businfoset("RewardPointsperDollar").Value & "")) * sign
                    ' Adding 0.49 before Int rounds up only from .51, so 40.6 becomes 41 but 40.5
                    ' stays 40.
                    Custset("LoyaltyPoints").Value = Int(Val(Custset("LoyaltyPoints").Value & "") + RewardPts + 0.49)
                End If
                '
                If VELVATIX.UpdateRec(Custset) = False Then
                    Throw New Exception("Error CustomerUpdate " & VELVATIX.errorMessage)
                End If
                '
                Yr = Val(Mid(VelvatixDate, 7, 4)) : Mth = Val(Mid(VelvatixDate, 4, 2))
                ' Year and month come from characters 7-10 and 4-5 of VelvatixDate, so VelvatixDate must
                ' keep that layout.
                CGrphset.Seek("=", CustCode, Yr, Mth)
                ' The history holds one row per customer, year and month; the first sale of a
                ' month creates it.
                If CGrphset.NoMatch = False Then
                    If VELVATIX.EditRec(CGrphset) = False Then
                        Throw New Exception("Error CustomerUpdate " & VELVATIX.errorMessage)
                    End If
                Else
                    ' no record found - add a new one
                    If VELVATIX.AddNewRec(CGrphset) = False Then
                        Throw New Exception("Error CustomerUpdate " & VELVATIX.errorMessage)
                    End If
                    '
                    CGrphset("CustCode").Value = CustCode
                    ' A new row has only its key set, so its totals start empty and the additions
                    ' below read them as 0.
                    CGrphset("Year").Value = Yr : CGrphset("Month").Value = Mth
                End If
                'save the sales amount and profit
                CGrphset("SalesVal").Value = Val(CGrphset("SalesVal").Value & "") + (Val(SubTotal) * sign)
                CGrphset("ProfitVal").Value = Val(CGrphset("ProfitVal").Value & "") + (InvProfit * sign)
                '
                CGrphset("Trans").Value = Val(CGrphset("Trans").Value & "") + 1
                '
                If VELVATIX.UpdateRec(CGrphset) = False Then
                    Throw New Exception("Error CustomerUpdate " & VELVATIX.errorMessage)
                End If
            End If
            '
            If Val(VELVATIX.getO(velvatixO, 1, "PmtType")) = 9 Then
                ' The balance goes to the bill-to customer when one is set, otherwise to the
                ' customer's own record.
                BillTo = Custset("CustCode").Value
                ' A bill-to that is empty, only blanks or not in the file leaves the balance on the
                ' customer's own account.
                If (Custset("Billto").Value & "") > Space(10) Then
                    BillTo = Custset("Billto").Value
                End If
                '
                Custset.Seek("=", BillTo)
                ' When the bill-to code isn't in the file, the balance falls back to the
                ' customer's own record.
                If Custset.NoMatch Then Custset.Seek("=", CustCode)
                If Custset.NoMatch = False Then
                    '
                    ' EditRec(Custset) returns a Status Boolean depending on whether the record can be locked
                    ' for updating.
                    ' If it returns True the Custset Recordset is in Edit mode ready for updating
                    If VELVATIX.EditRec(Custset) = False Then
                        Throw New Exception("Error CustomerUpdate " & VELVATIX.errorMessage)
                    End If
                    '
                    Custset("Current").Value = Val(Custset("Current").Value & "") + (Total - Val(Deposit)) * sign
                    Custset("Total").Value = Val(Custset("Total").Value & "") + (Total - Val(Deposit)) * sign
                    If VELVATIX.UpdateRec(Custset) = False Then
                        Throw New Exception("Error CustomerUpdate " & VELVATIX.errorMessage)
                    End If
                End If
            End If
            '
            Return True
            '
        Catch ex As Exception
            ' Records already saved by UpdateRec stay saved, so a failure partway leaves the
            ' earlier stages posted.
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class

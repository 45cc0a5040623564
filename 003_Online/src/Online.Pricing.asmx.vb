' Works out a customer's unit price for a stock item from several DAO recordsets that are already
' open: company settings, stock prices and costs, the customer record and further settings.
' CalcPrice reads the customer's price-level code, picks a list price or a cost-based markup, and
' sets the shared fields CRefPrice and CustomerDisc as side results. TaxPC supplies the tax
' percentage that CalcPrice adds for cost-based levels.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports DAO

Partial Public Class Online
    Inherits System.Web.Services.WebService
    Private Function CalcPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As DAO.Recordset) As Double
        Dim disc2 As String = ""
        Cprice = "0"
        ' PriceLvl is a level letter followed by a discount, so "B10" means the Price2 column less
        ' 10 percent.
        Dim pricelvl2 As String = Mid(PriceLvl, 1, 1)  'setting the price level
        Dim Disc As Double = Val(Mid(PriceLvl, 2, 5))  'setting the discount percenatge

        ' If the code starts with a digit, the whole first five characters are the discount and
        ' the price stays at Price1, so "15" gives Price1 less 15 percent.
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            Disc = Val(Mid(PriceLvl, 1, 5))
            disc2 = Trim(Mid(PriceLvl, 1, 5))
        End If

        Dim price As Double = Val(ps.Fields("Price1").Value & "")
        If pricelvl2 = "A" Then
            price = Val(ps.Fields("Price1").Value & "")
        End If
        If pricelvl2 = "B" Then
            price = Val(ps.Fields("Price2").Value & "")
        End If
        If pricelvl2 = "C" Then
            price = Val(ps.Fields("Price3").Value & "")
        End If
        If pricelvl2 = "D" Then
            price = Val(ps.Fields("Price4").Value & "")
        End If
        If pricelvl2 = "E" Then
            price = Val(ps.Fields("Price5").Value & "")
        End If
        If pricelvl2 = "F" Then
            price = Val(ps.Fields("Price6").Value & "")
        End If
        ' For "CD", Price4 replaces the Price3 chosen for "C" only when Price4 is higher.
        If Mid(PriceLvl, 1, 2) = "CD" And Val(ps.Fields("Price4").Value & "") > Val(ps.Fields("Price3").Value & "") Then
            price = Val(ps.Fields("Price4").Value & "")
        End If
        ' CRefPrice is a reference price kept beside the charged price.
        If Infoset.Fields("PrntRetail").Value = True Then
            CRefPrice = Val(ps.Fields("Price1").Value & "")
            If pbsinfoset.Fields("RefpriceB").Value = True And Not (Left(CStr(custset.Fields("PriceLvl").Value & ""), 1)) = "A" Then
                CRefPrice = ps.Fields("Price2").Value & ""
            End If
        Else
            CRefPrice = price
        End If
        ' The discount is taken off the list price, so a price of 20 with Disc 10 gives 18.
        Cprice = price * (100 - Disc) / 100

        ' Cost-based levels treat Disc as a markup on cost: a cost of 10 with Disc 25 gives 12.5.
        If pricelvl2 = "X" Then
            If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + Disc) / 100
            Else
                Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + Disc) / 100
            End If
            If Infoset.Fields("BaseCost").Value = True Then
                Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + Disc) / 100
                ' Price4 is used when the marked-up cost is above Price4 or Price5, or when it
                ' comes out as zero.
                If Val(ps.Fields("Price4").Value & "") < Cprice Or Val(ps.Fields("Price5").Value & "") < Cprice Or Cprice = 0 Then
                    Cprice = Val(ps.Fields("Price4").Value & "")
                End If
            End If
            ' Clearing disc2 leaves CustomerDisc empty for cost-based prices.
            disc2 = ""
        End If
        If pricelvl2 = "V" Then
            Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + Disc) / 100
            disc2 = ""
        End If
        'add code for last disc % on last cost for type L and M
        If pricelvl2 = "L" Or pricelvl2 = "M" Then
            Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + Disc) / 100
            disc2 = ""
        End If

        If pbsinfoset.Fields("GSTIncPrice").Value = True Then
            ' Only cost-based prices for customers who are not GST exempt have tax added.
            If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) AndAlso (pricelvl2 = "X" Or pricelvl2 = "V" Or pricelvl2 = "L" Or pricelvl2 = "M") Then
                Dim TaxPerc As Double = TaxPC(CStr(ps.Fields("TaxCode").Value & ""), pbsinfoset)
                Cprice = CStr(CDbl(Cprice) * ((100 + TaxPerc) / 100))

            End If
        End If

        CustomerDisc = disc2
        Cprice = Rounding(Cprice, 0.01)
        Return Cprice

    End Function
    ''' <summary>
    ''' Tax code "F" gives 0; every other code gives TaxRateG.
    ''' </summary>
    Private Function TaxPC(ByVal TaxCode As String, ByVal VELVATIXInfoset As DAO.Recordset) As Double
        TaxPC = Val(VELVATIXInfoset.Fields("TaxRateG").Value & "")
        If TaxCode = "F" Then TaxPC = 0
        If TaxCode = "G" Then TaxPC = Val(VELVATIXInfoset.Fields("TaxRateG").Value & "")


    End Function
End Class

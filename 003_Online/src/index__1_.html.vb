' Works out the unit price of one part for one customer from price records that the caller has
' already opened and positioned. SpecPrice starts from the customer's price level and scans the
' customer's price rules in two passes: group and subgroup rules first, then part rules, which can
' override them. It turns the winning rule into a price from a price column, a cost markup or a
' fixed price, then lets a cheaper current promotion replace it. As side effects it sets CRefPrice
' and CustomerDisc, which the caller reads after the call.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Data
Partial Public Class Online
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Reads only the current row of ps, custset, Infoset and pbsinfoset, but moves custprceset
    ''' from first to last row twice. The PriceLvl argument is not read, and Cprice is the fallback
    ''' price that is returned when no rule yields a price.
    ''' </summary>
    Private Function SpecPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As DAO.Recordset, ByVal CQty As Integer) As Double
        Dim MRefPrice, TempMRefPrice As String
        Dim Disc, MPriceLevel, MPriceGrp As String
        Dim Enddate As Date
        Dim StartDate As Date
        Dim MGrpPrice As Double
        Dim MTempPrice As Double
        Dim MpromoDisc, MSubgroup, MPromoSubgr As String
        Dim Promodate As DAO.Field
        Dim ProFROM As Date
        Dim ProTo As Date
        Dim TodayDate As Date
        Dim PromoPrice As Double
        Dim CurrValue, CurrPC
        Dim CondDate As Boolean
        Dim CurrDay As Double


        ' Disc ends up in CustomerDisc. It stays blank for fixed, cost-based and promotional
        ' prices and holds the percentage when a discount off a price column applies.
        Disc = ""
        MRefPrice = ""
        ' A fixed-price part returns the caller's price as it was given, skipping rules, reference
        ' price and promotions, so neither CRefPrice nor CustomerDisc is written.
        If ps("Fixprice").Value = True Then
            SpecPrice = Cprice
            Exit Function
        End If
        ' The customer's default level is the first character of PriceLVL, for example "C" from
        ' "C2". A matching discount rule can replace it.
        MPriceLevel = Mid(("" & custset("PriceLVL").Value), 1, 1)
        ' The key matched against each rule's Group comes from the part's PriceLvl, its preferred
        ' supplier or its group code, depending on settings.
        If Infoset("PriceLvl").Value = True Then
            MPriceGrp = Trim(("" & ps("PriceLvl").Value))
        Else
            If pbsinfoset("PriceBySupplier").Value = True Then
                MPriceGrp = Trim(("" & ps("PrefSupp").Value))
            Else
                MPriceGrp = Trim(("" & ps("GrpCode").Value))
            End If

        End If

        MSubgroup = Trim(("" & ps("SubGroup").Value))
        MGrpPrice = 0
        CondDate = False

        ' Every date test and the promotion window use this stored system date, not the clock.
        TodayDate = (Infoset("VelvatixDate").Value)
        If custprceset.RecordCount > 0 Then
            custprceset.MoveFirst()


            ' First pass, group rules. A later qualifying row overwrites what an earlier discount
            ' row set.
            Do While Not custprceset.EOF
                CondDate = False


                ' A rule whose EndDate is before today is skipped. One ending today still applies.
                ' A non-date value leaves that bound open.
                If IsDate(custprceset("EndDate").Value) Then
                    Enddate = (custprceset("EndDate").Value)
                    If DateDiff("d", TodayDate, Enddate) < 0 Then
                        CondDate = True
                    End If
                End If

                ' A rule whose StartDate is after today is not yet active.
                If IsDate(custprceset("StartDate").Value) Then
                    StartDate = (custprceset("StartDate").Value)
                    If DateDiff("d", TodayDate, StartDate) > 0 Then
                        CondDate = True
                    End If
                End If
                If CondDate = False Then

                    ' A blank or 1 QtyPrice applies to any quantity. QtyPrice 10 needs CQty of at
                    ' least 10.
                    If CQty >= Val("" & custprceset("QtyPrice").Value) Or Val("" & custprceset("QtyPrice").Value) <= 1 Then

                        ' A discount rule needs both Group and Disc filled in. A blank rule
                        ' SubGroup matches every subgroup of the group.
                        If Trim(("" & custprceset("Group").Value)) > "" And Trim(("" & custprceset("Disc").Value)) > "" Then

                            If Trim(("" & custprceset("Group").Value)) = Trim(MPriceGrp) Then
                                If Trim(("" & custprceset("SubGroup").Value)) = "" Or Trim(("" & custprceset("SubGroup").Value)) = Trim(MSubgroup) Then

                                    MGrpPrice = Val("" & ps("Price1").Value)

                                    ' Disc is coded as a level letter followed by a percentage,
                                    ' for example "B10", which gives level B less 10%.
                                    MPriceLevel = Mid(("" & custprceset("Disc").Value), 1, 1)
                                    MTempPrice = Val(Mid(("" & custprceset("Disc").Value), 2, 5))

                                    ' When Disc starts with a digit 1 to 9, the whole field is the
                                    ' percentage and no letter is given, for example "15" gives
                                    ' 15% off. The level then becomes that digit, so no letter
                                    ' branch below fires and the base stays at Price1.
                                    If Val(Mid(("" & custprceset("Disc").Value), 1, 1)) > 0 Then
                                        MTempPrice = Val(Mid(("" & custprceset("Disc").Value), 1, 5))
                                    End If
                                    Disc = MTempPrice
                                    MRefPrice = Trim("" & custprceset("RefPrice").Value)
                                End If

                            End If
                        End If


                        ' A fixed group price clears the level and the discount. It is kept only
                        ' if it is lower than the price already found, or if no price has been
                        ' found yet.
                        If Trim(("" & custprceset("Group").Value)) > "" And Val("" & custprceset("GrpPrice").Value) > 0 Then
                            If Trim(("" & custprceset("Group").Value)) = MPriceGrp Then
                                If Trim(("" & custprceset("SubGroup").Value)) = "" Or Trim(("" & custprceset("SubGroup").Value)) = MSubgroup Then
                                    If MGrpPrice = 0 Or Val("" & custprceset("GrpPrice").Value) < MGrpPrice Then
                                        MGrpPrice = Val("" & custprceset("GrpPrice").Value)
                                        MPriceLevel = ""
                                        MTempPrice = 0
                                        Disc = 0
                                        MRefPrice = Trim("" & custprceset("RefPrice").Value)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                custprceset.MoveNext()
            Loop


            ' Second pass, part rules. Because it runs after the group pass, a matching part row
            ' overrides whatever the group rows chose.
            custprceset.MoveFirst()
            Do While Not custprceset.EOF
                CondDate = False

                If IsDate(custprceset("EndDate").Value) Then
                    Enddate = (custprceset("EndDate").Value)
                    If DateDiff("d", TodayDate, Enddate) < 0 Then
                        CondDate = True
                    End If
                End If

                If IsDate(custprceset("StartDate").Value) Then
                    StartDate = (custprceset("StartDate").Value)
                    If DateDiff("d", TodayDate, StartDate) > 0 Then
                        CondDate = True
                    End If
                End If
                If CondDate = False Then


                    If CQty >= Val("" & custprceset("QtyPrice").Value) Or Val("" & custprceset("QtyPrice").Value) <= 1 Then
                        If Trim(("" & custprceset("Part").Value)) > "" Then
                            If Trim(("" & custprceset("Part").Value)) = Trim(("" & ps("Part").Value)) Then
                                If Trim(("" & custprceset("Disc").Value)) > "" Then
                                    MGrpPrice = Val("" & ps("Price1").Value)
                                    MPriceLevel = Mid(("" & custprceset("Disc").Value), 1, 1)
                                    MTempPrice = Val(Mid(("" & custprceset("Disc").Value), 2, 5))

                                    If Val(Mid(("" & custprceset("Disc").Value), 1, 1)) > 0 Then
                                        MTempPrice = Val(Mid(("" & custprceset("Disc").Value), 1, 5))
                                    End If
                                    Disc = MTempPrice
                                End If
                                ' A positive fixed part price wins over a Disc code in the same
                                ' row.
                                If Val("" & custprceset("Price").Value) > 0 Then
                                    MGrpPrice = Val("" & custprceset("Price").Value)
                                    MPriceLevel = ""
                                    MTempPrice = 0
                                    Disc = 0
                                End If
                                ' A matching part row always replaces the reference code, even
                                ' with a blank value.
                                MRefPrice = Trim("" & custprceset("RefPrice").Value)

                            End If
                        End If
                    End If
                End If
                custprceset.MoveNext()
            Loop
            ' A zero here means no rule matched, or the matched base was zero, and Cprice is left
            ' as passed in.
            If MGrpPrice > 0 Then
                If MPriceLevel = "A" Then MGrpPrice = Val("" & ps("Price1").Value)
                If MPriceLevel = "B" Then MGrpPrice = Val("" & ps("Price2").Value)
                If MPriceLevel = "C" Then MGrpPrice = Val("" & ps("Price3").Value)
                If MPriceLevel = "D" Then MGrpPrice = Val("" & ps("Price4").Value)
                If MPriceLevel = "E" Then MGrpPrice = Val("" & ps("Price5").Value)
                If MPriceLevel = "F" Then MGrpPrice = Val("" & ps("Price6").Value)


                ' Levels A to F take their base from Price1 to Price6. Example: level B, Price2 =
                ' 20, discount 10 gives 20 × 90 / 100 = 18. A fixed price has level "" and 0%, so
                ' it passes through unchanged.
                Cprice = MGrpPrice * (100 - MTempPrice) / 100
                Disc = MTempPrice
                ' X is cost plus a markup. It uses current cost unless last cost is higher and
                ' current cost is not forced as the base. For example, CurrCost 8 and markup 25
                ' give 10.
                If MPriceLevel = "X" Then
                    If Val("" & ps("CurrCost").Value) >= Val("" & ps("LastCost").Value) Or pbsinfoset("CurrentCostAsBase").Value = True Then
                        Cprice = Val("" & ps("CurrCost").Value) * (100 + MTempPrice) / 100
                    Else
                        Cprice = Val("" & ps("LastCost").Value) * (100 + MTempPrice) / 100
                    End If
                    If Infoset("BaseCost").Value = True Then
                        Cprice = Val("" & ps("CurrCost").Value) * (100 + MTempPrice) / 100
                        ' With BaseCost set, the current-cost markup is capped at Price4, and
                        ' Price4 is also used when the markup result is zero.
                        If Val("" & ps("Price4").Value) < Cprice Or Cprice = 0 Then
                            Cprice = Val("" & ps("Price4").Value)
                        End If
                    End If

                    Disc = ""
                End If

                ' V marks up average cost. L and M mark up last cost. These cost-based results,
                ' like X, carry no discount percentage.
                If MPriceLevel = "V" Then
                    Cprice = Val("" & ps("AveCost").Value) * (100 + MTempPrice) / 100
                    Disc = ""
                End If
                If MPriceLevel = "L" Or MPriceLevel = "M" Then


                    Cprice = Val("" & ps("LastCost").Value) * (100 + MTempPrice) / 100


                    Disc = ""
                End If
                ' Only the cost-based levels get tax added, using the part's tax code, for
                ' customers not flagged GST exempt. Price columns are taken as already
                ' tax-inclusive.
                If pbsinfoset("GSTIncPrice").Value = True Then
                    If Not CBool(Trim(UCase(custset("GSTExempt").Value))) Then
                        If MPriceLevel = "X" Or MPriceLevel = "V" Or MPriceLevel = "L" Or MPriceLevel = "M" Then
                            CurrDay = TaxPC(("" & ps("TaxCode").Value), pbsinfoset)
                            Cprice = Cprice * ((100 + CurrDay) / 100)
                        End If
                    End If
                End If


                ' When whole-cent pricing is configured, the price is rounded with a step of 0.01.
                If pbsinfoset("PriceDecimal").Value = False Then
                    Cprice = Rounding(Cprice, 0.01)
                End If
                ' The reference price defaults to retail Price1, or to Price2 for customers not on
                ' level A when RefpriceB is set. Otherwise it is the matched base price.
                If Infoset("PrntRetail").Value = True Then
                    CRefPrice = Val("" & ps("Price1").Value)
                    If pbsinfoset("RefpriceB").Value = True And Not Left("" & (custset("PriceLvl").Value), 1) = "A" Then
                        CRefPrice = Val("" & ps("Price2").Value)
                    End If
                Else
                    CRefPrice = MGrpPrice
                End If


            End If
        End If

        ' A rule's RefPrice overrides the reference price. It is either a plain positive amount or
        ' a letter code with a percentage.
        If MRefPrice > "" Then
            If Val(MRefPrice) > 0 Then
                CRefPrice = Val(MRefPrice)
            Else
                ' Example: "P20" gives the sale price plus 20%, and "B5" gives Price2 less 5%. An
                ' unknown letter leaves CRefPrice unchanged.
                CurrValue = Mid(MRefPrice, 1, 1)
                CurrPC = Val(Mid(MRefPrice, 2, 5))
                If CurrValue = "P" Then
                    CRefPrice = Cprice * (100 + CurrPC) / 100
                End If

                If CurrValue = "X" Then
                    ' And binds tighter than Or here, so current cost is used when POS is on and
                    ' current cost is at least last cost, or whenever CurrentCostAsBase is set.
                    If pbsinfoset("POS").Value = True And (Val("" & ps("CurrCost").Value) >= Val("" & ps("LastCost").Value)) Or pbsinfoset("CurrentCostAsBase").Value = True Then
                        CRefPrice = Val("" & ps("CurrCost").Value) * (100 + CurrPC) / 100
                    Else
                        CRefPrice = Val("" & ps("LastCost").Value) * (100 + CurrPC) / 100
                    End If
                End If
                If CurrValue = "A" Then CRefPrice = Val("" & ps("Price1").Value) * (100 - CurrPC) / 100
                If CurrValue = "B" Then CRefPrice = Val("" & ps("Price2").Value) * (100 - CurrPC) / 100
                If CurrValue = "C" Then CRefPrice = Val("" & ps("Price3").Value) * (100 - CurrPC) / 100
                If CurrValue = "D" Then CRefPrice = Val("" & ps("Price4").Value) * (100 - CurrPC) / 100
                If CurrValue = "E" Then CRefPrice = Val("" & ps("Price5").Value) * (100 - CurrPC) / 100
                If CurrValue = "F" Then CRefPrice = Val("" & ps("Price6").Value) * (100 - CurrPC) / 100
            End If

        End If

        PromoPrice = 0
        ' A promotion needs both dates to be valid and the customer not to be excluded from
        ' promotions. The window includes both end dates.
        If (custset("NoPromo").Value = False) And IsDate("" & ps("ProstDate").Value) And IsDate("" & ps("ProFinDate").Value) Then
            ProFROM = ps("ProstDate").Value
            ProTo = ps("ProFinDate").Value

            If (TodayDate >= ProFROM) And (TodayDate <= ProTo) Then
                ' Single letters G to K fall back to promo level A by string comparison.
                If MPriceLevel > "F" And MPriceLevel < "L" Then
                    MPriceLevel = "A"
                End If
                ' Promo1 is the default for any level without its own promo column, such as X, V,
                ' L, M, blank or a digit.
                PromoPrice = Val("" & ps("Promo1").Value)
                If MPriceLevel = "A" Then PromoPrice = Val("" & ps("Promo1").Value)
                If MPriceLevel = "B" Then PromoPrice = Val("" & ps("Promo2").Value)
                If MPriceLevel = "C" Then PromoPrice = Val("" & ps("Promo3").Value)
                If MPriceLevel = "D" Then PromoPrice = Val("" & ps("Promo4").Value)
                If MPriceLevel = "E" Then PromoPrice = Val("" & ps("Promo5").Value)
                If MPriceLevel = "F" Then PromoPrice = Val("" & ps("Promo6").Value)
            End If

            ' A promotion applies only if it is positive and cheaper than the price so far. It
            ' replaces the price and clears the discount.
            If PromoPrice > 0 And PromoPrice < Cprice Then
                Cprice = PromoPrice
                Disc = ""
            End If
        End If

        ' Cprice is a String, so the computed Doubles are stored as text and converted back to
        ' Double on return.
        CustomerDisc = Disc
        Return Cprice

    End Function
End Class

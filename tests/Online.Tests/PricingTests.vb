Imports System.Data
Imports Xunit

' Product status and customer prices: GetProductRefStatus, GetProductStatusDS, GetProductPriceDS and the
' price rules under them (CalcPrice, SpecPrice, TaxPC, Rounding), on a fresh data folder.
Public Class PricingTests

    ' Info.VelvatixDate is 01/01/2024. Product A1 is in price group G1; customer C1 takes the level given.
    Private Shared Function Seed(level As String, Optional more As String = "") As String
        Dim d = NewDataFolder()
        ' Price1 to Price4 are 10.5, 9, 8 and 8.5 and AveCost is 5, which the expected prices
        ' below are built from. The extra SQL in more runs after these rows, so it can update them
        ' or add CustPrce lines.
        Sqlite(d, "VELVATIX.Mdb",
            "insert into Product(UID,Part,Descr,BarCode,GrpCode,Price1,Price2,Price3,Price4,AveCost,CurrCost,LastCost,InStkQty,CustOrdQty,TaxCode) " &
            "values(1,'A1','Widget','9300000000011','G1',10.5,9,8,8.5,5,6,7,20,2,'G');" &
            "insert into Customer(CustCode,PriceLvl) values('C1','" & level & "');" & more)
        Return d
    End Function

    Private Shared Function Price(d As String) As Object
        ' Only the first row's CustomerPrice is read, so each seed holds a single product; the
        ' last argument is 10 in every call in this class.
        Dim ds = New Global.Online.Online().GetProductPriceDS("Select Part from Product", "Product", d, "C1", 10)
        Return ds.Tables(0).Rows(0)("CustomerPrice")
    End Function

    ''' <summary>
    ''' Each expected value matches arithmetic on the seeded prices: B10 is Price2 9 less 10% = 8.1,
    ''' 15 is 10.5 less 15% = 8.925 shown as 8.93, and X20 is 10.5 less 20% = 8.4. That 8.4 becomes
    ''' 9.24 with 10% added when prices include tax, and stays 8.4 for tax code F or a tax-exempt
    ''' customer. V gives AveCost 5.
    ''' </summary>
    <Theory>
    <InlineData("B10", "", 8.1)>
    <InlineData("15", "", 8.93)>
    <InlineData("CD", "", 8.5)>
    <InlineData("X20", "update VELVATIXInfo set GSTIncPrice=1;", 9.24)>
    <InlineData("X20", "update VELVATIXInfo set GSTIncPrice=1; update Product set TaxCode='F';", 8.4)>
    <InlineData("X20", "update VELVATIXInfo set GSTIncPrice=1; update Customer set GSTExempt=1;", 8.4)>
    <InlineData("V", "", 5.0)>
    <InlineData("A", "insert into CustPrce(CustCode,[Group],Disc) values('C1','G1','B10');", 8.1)>
    <InlineData("A", "insert into CustPrce(CustCode,[Group],Disc) values('C1','G1','B10'); insert into CustPrce(CustCode,Part,Price) values('C1','A1',9.5);", 9.5)>
    <InlineData("A", "insert into CustPrce(CustCode,[Group],GrpPrice,EndDate) values('C1','G1',7,'2023-12-31 00:00:00');", 10.5)>
    <InlineData("A", "insert into CustPrce(CustCode,[Group],GrpPrice,QtyPrice) values('C1','G1',7,5);", 10.5)>
    <InlineData("B", "update Product set ProstDate='2023-12-01 00:00:00', ProFinDate='2024-01-01 00:00:00', Promo2=8.75;", 8.75)>
    <InlineData("B", "update Customer set Rebate=12.5;", 7.88)>
    Public Sub CustomerPriceFollowsTheRules(level As String, more As String, expected As Double)
        ' In the CustPrce cases a part price of 9.5 beats the group discount. A group price that
        ' ended the day before Info's date, or one given with a QtyPrice, leaves level A's Price1
        ' 10.5. A promotion running up to that date gives Promo2. A 12.5 rebate on Price2 gives 9
        ' × 0.875 = 7.875, shown as 7.88. The comparison is to six decimal places.
        Assert.Equal(expected, CDbl(Price(Seed(level, more))), 6)
    End Sub

    <Fact>
    Public Sub PriceOfAnUnknownCustomerIsAnEmptyDataSet()
        ' ZZ is not in Customer, so the call answers with a DataSet holding no tables rather than
        ' a table of unpriced rows.
        Dim ds = New Global.Online.Online().GetProductPriceDS("Select Part from Product", "Product", Seed("A"), "ZZ", 10)
        Assert.Equal(0, ds.Tables.Count)
    End Sub

    ' A line whose part has no Product row comes back without a price; the others are still priced.
    <Fact>
    Public Sub LineWithoutProductHasNoPrice()
        ' The lines come from Stktrans, not Product, so part ZZ is priced even though no product
        ' row exists for it.
        Dim d = Seed("A", "insert into Stktrans(UID,ID,Part) values(1,'IE1','ZZ'),(2,'IE1','A1');")
        Dim t = New Global.Online.Online().GetProductPriceDS("Select Part from Stktrans order by UID", "Lines", d, "C1", 10).Tables(0)
        ' Flattening each row shows that the query's Part column is kept and one price column is
        ' added: DBNull for ZZ, and Price1 10.5 for A1 at level A.
        Assert.Equal({"ZZ", DBNull.Value, "A1", 10.5}, t.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))
    End Sub

    ''' <summary>
    ''' Each row gives a barcode and a part, Ord is always "3" and the other columns start empty, so
    ''' every value the asserts read was filled by the service.
    ''' </summary>
    Private Shared Function StatusRows(ParamArray rows As String()()) As DataSet
        Dim ds As New DataSet
        Dim t = ds.Tables.Add("Lines")
        For Each c In {"Barcode", "Part", "Ord", "Description", "RefPrice", "Disc", "Price", "InStkQty", "Available"}
            t.Columns.Add(c)
        Next
        For Each r In rows
            t.Rows.Add(r(0), r(1), "3")
        Next
        Return ds
    End Function

    <Fact>
    Public Sub StatusGivesPriceDiscountAndStock()
        ' The four rows look up A1 by barcode, A1 by part, nothing at all, and an unknown part;
        ' the group line B10 supplies the 10 discount.
        Dim ds = New Global.Online.Online().GetProductStatusDS(StatusRows({"9300000000011", ""}, {"", "A1"}, {"", ""}, {"", "ZZ"}), "", "C1",
                                                                Seed("A", "insert into CustPrce(CustCode,[Group],Disc) values('C1','G1','B10');"))
        Dim t = ds.Tables(0)
        Assert.Equal("NewDataSet", ds.DataSetName)
        For Each r As DataRow In {t.Rows(0), t.Rows(1)}
            ' Both found rows agree. RefPrice is Price1 10.50, Price is Price2 9 less 10% = 8.10,
            ' and Available is InStkQty 20 less CustOrdQty 2 = 18, all as text.
            Assert.Equal({"A1", "Widget", "10.50", "10", "8.10", "20", "18"},
                         {r("Part"), r("Description"), r("RefPrice"), r("Disc"), r("Price"), r("InStkQty"), r("Available")})
        Next
        ' A blank line keeps its blank Part and is marked Not Found, just like the unknown part.
        Assert.Equal({"", "Not Found"}, {t.Rows(2)("Part"), t.Rows(2)("Description")})
        Assert.Equal("Not Found", t.Rows(3)("Description"))
    End Sub

    <Fact>
    Public Sub StatusStockComesFromTheWarehouse()
        ' Consignment stock is switched on with default warehouse WH1; A1 holds 7 there and 4 in
        ' NSW, against 20 in Product.
        Dim d = Seed("A", "update Info set CsgnYN=1, CsgnWH='WH1'; insert into ProdCsgn(Part,Area,InStkQty) values('A1','WH1',7),('A1','NSW',4);")
        Dim o As New Global.Online.Online()
        ' With a blank area the default warehouse's 7 is used, and Available is 7 less the 2 on
        ' customer order.
        Dim r = o.GetProductStatusDS(StatusRows({"", "A1"}), "", "C1", d).Tables(0).Rows(0)
        Assert.Equal({"7", "5"}, {r("InStkQty"), r("Available")})
        r = o.GetProductStatusDS(StatusRows({"", "A1"}), "NSW", "C1", d).Tables(0).Rows(0)
        Assert.Equal({"4", "2"}, {r("InStkQty"), r("Available")})
        ' QLD has no ProdCsgn row, so stock is 0 and Available is 0, not 0 less 2.
        r = o.GetProductStatusDS(StatusRows({"", "A1"}), "QLD", "C1", d).Tables(0).Rows(0)
        Assert.Equal({"0", "0"}, {r("InStkQty"), r("Available")})
        ' An unknown customer is reported through the DataSet's name, not by an exception.
        Assert.Equal("!CustomerNotFound", o.GetProductStatusDS(StatusRows({"", "A1"}), "", "ZZ", d).DataSetName)
    End Sub

    ' Lines by part or by barcode, the quantity rounded up to whole packs; unknown parts marked.
    <Fact>
    Public Sub RefStatusFillsLinesFromTheReferenceParts()
        Dim d = Seed("A")
        ' R1 has pack size 6; R2 has no barcode and status DTS.
        Sqlite(d, "VELVATIXRef.Mdb", "insert into RefPart(Part,BarCode,[Desc],PriceA,Cost,PackSize,Status) values('R1','9300000000028','Ref part',12,4.5,'6','S'),('R2','','Old',1,1,'','DTS');")
        Dim hdr = "0|Part|BarCode|Desc|Status|Ord|Supp|Price|Disc|Cost|x|y|z"
        ' The first line asks for R1 by part with 5, the second for R1 by barcode with 12, and the
        ' third for R2.
        Dim ans = New Global.Online.Online().GetProductRefStatus(Dx(hdr & vbLf & "1|R1||||5|5||||||" & vbLf & "2||9300000000028|||12|12||||||" & vbLf & "3|R2||||1|1||||||"), "", "C1", d)
        ' 5 rounds up to one pack of 6 in both Ord and Supp, and 12 is already two packs. Price
        ' and cost come back with two decimals. R2 is in RefPart with status DTS, yet it comes
        ' back as ***Not Found with status X and its quantity unchanged.
        Assert.Equal(Dx(hdr & vbLf & "1|R1|9300000000028|Ref part|S|6|6|12.00||4.50|||" & vbLf &
                        "2|R1|9300000000028|Ref part|S|12|12|12.00||4.50|||" & vbLf & "3|R2||***Not Found|X|1|1||||||"), ans)
    End Sub

End Class

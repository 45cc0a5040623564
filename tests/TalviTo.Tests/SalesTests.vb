Imports Xunit

' Customer order, POS, receipt, payment and the classes nothing calls, DAO path, run as Online runs them.
Public Class SalesTests

    ''' <summary>
    ''' The counters start at InvoiceNo 100, PackSlipNo 200 and Recbatchno 50, so an invoice becomes
    ''' IE101, an order CO201 and the batch 51. The yes/no flags use -1 as true. P1 holds 10 at cost
    ''' 5 and P2 holds 4 at cost 2.
    ''' </summary>
    Private Shared Function Folder() As String
        Dim f As String = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb",
            "UPDATE Info SET VelvatixDate='2024-03-15 00:00:00', InvoiceNo=100, PackSlipNo=200, QuoteNo=300, Recbatchno=50, ShiftNo=1, PeriodNo=3, YearNo=2024, JrnlNo=10;" &
            "UPDATE VELVATIXInfo SET TaxRateG=10, GSTIncPrice=-1, POSOrders=-1;" &
            "INSERT INTO Customer (CustCode, Name, Active) VALUES ('A000','First Ltd',-1),('C001','Acme Ltd',-1);" &
            "INSERT INTO Supplier (SuppCode, Name) VALUES ('A000','First Supplies'),('S001','Widgets Ltd');" &
            "INSERT INTO Product (Part, Descr, InStkQty, AveCost, TaxCode) VALUES ('P1','Widget',10,5,'G'),('P2','Gadget',4,2,'G');")
        Return f
    End Function

    Private Const PosHeader As String = "QOIType|CustCode|Name|SubTotal|SalesTax|Total|Freight|InvPaid|PmtType|txtINV|ShipDate|Deposit|DepositPayment|OrderTotal|SPList|OrderNo|Recall|QRetrieve|CsgnIE|InvType"
    ''' <summary>
    ''' Nett is Ord×Price: 2×33=66 and 1×44=44, together 110, which equals SubTotal 100 plus
    ''' SalesTax 10. Supp is the quantity handed over now.
    ''' </summary>
    Private Const PosLines As String = "Part|Desc|Ord|Supp|Price|Nett|UnitCost|Profit|SalesTax|TaxCode|Retail|Disc" & vbLf &
        "P1|Widget|2|2|33|66|5|50|6|G|33|" & vbLf & "P2|Gadget|1|1|44|44|2|38|4|G|44|"

    ''' <summary>
    ''' This is the same late-bound driver as the other tests. PostingUID is optional so that one
    ''' test can pass 77.
    ''' </summary>
    Private Shared Function Run(job As Object, folder As String, dx As String, Optional postingUID As Double = 0) As String
        job.dbLocation = folder
        job.dxTransaction = dx
        job.PostingUID = postingUID
        job.ProcessTransaction()
        Return job.Status
    End Function

    <Fact>
    Public Sub PosInvoicePostsStockCustomerAndHeader()
        Dim f As String = Folder()
        Dim text As String = Dx(PosHeader & vbLf & "I|C001|Acme Ltd|100|10|110|0|110|1||15/03/2024||0|0|AB - Alan|||||" & vbLf & vbLf & PosLines)   ' no deposit
        Dim status As String = Run(New TalviTo.UpdatePOS, f, text)
        Assert.False(status.StartsWith("!"), status)
        ' The invoice counter and the batch counter each advance by one.
        Assert.Equal("101|51", Sqlite(f, "VELVATIX.Mdb", "SELECT InvoiceNo, Recbatchno FROM Info;"))
        ' Stock drops by the supplied quantities: 10−2=8 and 4−1=3.
        Assert.Equal("8.0" & vbLf & "3.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty FROM Product ORDER BY Part;"))
        Assert.Equal("IE101|P1" & vbLf & "IE101|P2", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Part FROM Stktrans ORDER BY Lne;"))
        ' InvPaid 110 equals Total, so the invoice row is left with Unpaid 0.
        Assert.Equal("IE101|110|0", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Total, Unpaid FROM Pbstrans;"))
        ' SalValMtd takes the 100 subtotal without the 10 tax.
        Assert.Equal("100", Sqlite(f, "VELVATIX.Mdb", "SELECT SalValMtd FROM Customer WHERE CustCode='C001';"))
        Assert.Equal("POS", Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))
    End Sub

    <Fact>
    Public Sub PosCreditTakesTheTaxOutOfFreightOnce()
        Dim f As String = Folder()
        Sqlite(f, "VELVATIX.Mdb", "UPDATE BusInfo SET POSFreightincGST=-1;")
        ' Freight 11 includes its tax, and txtINV CREDIT makes the sale a credit. Total 121 is
        ' 100+10+11.
        Dim text As String = Dx(PosHeader & vbLf & "I|C001|Acme Ltd|100|10|121|11|121|1|CREDIT|15/03/2024|0|0|0|AB - Alan|||||" & vbLf & vbLf & PosLines)
        Dim status As String = Run(New TalviTo.UpdatePOS, f, text)
        Assert.False(status.StartsWith("!"), status)
        ' The freight of 11 less its tax of 1 leaves 10, stored negative for the credit. Removing
        ' the tax a second time would give about −9.09.
        Assert.Equal("-10.0", Sqlite(f, "VELVATIX.Mdb", "SELECT ROUND(Freight, 2) FROM Pbstrans;"))
    End Sub

    <Fact>
    Public Sub PosWithPostingUidKeepsIt()
        Dim f As String = Folder()
        Dim text As String = Dx(PosHeader & vbLf & "I|C001|Acme Ltd|100|10|110|0|110|1||15/03/2024|0|0|0|AB - Alan|||||" & vbLf & vbLf & PosLines)
        Assert.False(Run(New TalviTo.UpdatePOS, f, text, 77).StartsWith("!"))
        ' The cast makes the check read 77 whatever numeric form the column keeps, showing that
        ' the given UID was stored.
        Assert.Equal("77", Sqlite(f, "VELVATIX.Mdb", "SELECT CAST(LastPostingUID AS INTEGER) FROM BusInfo;"))
    End Sub

    <Fact>
    Public Sub PosSaleWithAreasPostsToTheHeaderArea()
        Dim f As String = Folder()
        ' CsgnYN -1 turns areas on. MAIN, in the header's CsgnIE field, is the area the sale draws
        ' from.
        Sqlite(f, "VELVATIX.Mdb", "UPDATE Info SET CsgnYN=-1;")
        Dim text As String = Dx(PosHeader & vbLf & "I|C001|Acme Ltd|100|10|110|0|110|1||15/03/2024|0|0|0|AB - Alan||||MAIN|" & vbLf & vbLf & PosLines)
        Dim status As String = Run(New TalviTo.UpdatePOS, f, text)
        Assert.False(status.StartsWith("!"), status)
        ' No ProdCsgn rows exist beforehand, so each part's MAIN row is created at minus the
        ' quantity sold.
        Assert.Equal("P1|MAIN|-2.0" & vbLf & "P2|MAIN|-1.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Part, Area, InStkQty FROM ProdCsgn ORDER BY Part;"))
        Assert.Equal("P1|MAIN|2.0" & vbLf & "P2|MAIN|1.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Part, Area, SalesQty FROM CsgnGrph ORDER BY Part;"))
    End Sub

    <Fact>
    Public Sub PosOrderGoesToPbo()
        Dim f As String = Folder()
        ' The Replace calls set Supp to 0 so that nothing is handed over. InvPaid is 0 and
        ' OrderTotal is 110.
        Dim text As String = Dx(PosHeader & vbLf & "O|C001|Acme Ltd|100|10|110|0|0|9||20/03/2024|0|0|110|AB - Alan|PO-7||||" & vbLf & vbLf &
            PosLines.Replace("|2|2|33", "|2|0|33").Replace("|1|1|44", "|1|0|44"))
        Dim status As String = Run(New TalviTo.UpdatePOS, f, text)
        Assert.False(status.StartsWith("!"), status)
        ' An order takes the packing-slip counter (200→201), not the invoice counter.
        Assert.Equal("201", Sqlite(f, "VELVATIX.Mdb", "SELECT PackSlipNo FROM Info;"))
        Assert.Equal("2.0" & vbLf & "1.0", Sqlite(f, "VELVATIX.Mdb", "SELECT CustOrdQty FROM Product ORDER BY Part;"))
        ' The order header and its two lines go to PBO.Mdb, under CO followed by the slip number.
        Assert.Equal("CO201|110", Sqlite(f, "PBO.Mdb", "SELECT ID, Total FROM Pbstrans;"))
        Assert.Equal("2", Sqlite(f, "PBO.Mdb", "SELECT COUNT(*) FROM StkTrans WHERE ID='CO201';"))
    End Sub

    <Fact>
    Public Sub CustomerOrderPostsOrderLines()
        Dim f As String = Folder()
        Sqlite(f, "VELVATIX.Mdb", "UPDATE BusInfo SET Prefix='INV';")   ' the prefix does not enter the slip number
        Dim text As String = Dx("QOType|CustCode|Name|BillTo|SubTotal|SalesTax|Total|Freight|DueDate|OrderNo|RefNote|SalesMan|Recall|RetrievedFromQuote|PackSlipNo|CsgnList|CsgnFrom|StockOrder|Hold|Cut|UserID" & vbLf &
            "O|C001|Acme Ltd|C001|100|10|110|0|20/03/2024|PO-8|ref1|AB|||0|||0|0|0|U1" & vbLf & vbLf &
            "Part|Desc|Ord|Supp|BOrd|Price|Nett|Lne|TaxCode|SalesTax|UnitCost|Profit|UID|Status|Weight" & vbLf &
            "P1|Widget|2|0|0|33|66|1|G|6|5|50|0||0" & vbLf & "P2|Gadget|1|0|0|44|44|2|G|4|2|38|0||0")
        Dim status As String = Run(New TalviTo.UpdateCustomerOrder, f, text)
        Assert.False(status.StartsWith("!"), status)
        Assert.Equal("201", Sqlite(f, "VELVATIX.Mdb", "SELECT PackSlipNo FROM Info;"))
        ' CustOrdVal carries each line's Nett, 66 and 44.
        Assert.Equal("2.0|66" & vbLf & "1.0|44", Sqlite(f, "VELVATIX.Mdb", "SELECT CustOrdQty, CustOrdVal FROM Product ORDER BY Part;"))
        ' COInv gets one row per order line.
        Assert.Equal("2", Sqlite(f, "VELVATIX.Mdb", "SELECT COUNT(*) FROM COInv WHERE CustCode='C001';"))
        Assert.Equal("CO201|110", Sqlite(f, "PBO.Mdb", "SELECT ID, Total FROM Pbstrans;"))
        Assert.Equal("2", Sqlite(f, "PBO.Mdb", "SELECT COUNT(*) FROM StkTrans WHERE ID='CO201';"))
        Assert.Equal("CO", Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))
    End Sub

End Class

Imports System.IO
Imports Xunit

' The SQL Server path (dbLocation "sqlserver") of goods-in, invoice and customer order, run as Online runs them,
' against the SQL Server stand-in started in-process over a fresh data folder; \pbsvb\SQLServer.txt names it.
' One class, so the tests that rewrite that file never run side by side.
Public Class SqlPathTests

    ''' <summary>
    ''' Starts the server over the folder and writes the port it returns into the connection file
    ''' that the posting code reads. Both folders are created first so the file write has a place to
    ''' go. The folder is returned so tests can query it with Sqlite.
    ''' </summary>
    Private Shared Function Serve(folder As String) As String
        Dim port As Integer = SqlServer.SqlServer.Start(0, folder)
        Directory.CreateDirectory("C:")   ' the code's C:\ (its script files): under Mono a folder C: in the current folder
        Directory.CreateDirectory("/pbsvb")
        File.WriteAllText("/pbsvb/SQLServer.txt", "Data Source=127.0.0.1," & port & ";Initial Catalog=VELVATIX;User ID=sa;Password=x;" & vbLf)
        Return folder
    End Function

    ''' <summary>
    ''' dbLocation "sqlserver" selects the SQL Server path, so no folder is passed. The data lives
    ''' wherever Serve pointed the server.
    ''' </summary>
    Private Shared Function Run(job As Object, dx As String) As String
        job.dbLocation = "sqlserver"
        job.dxTransaction = dx
        job.PostingUID = 0
        job.ProcessTransaction()
        Return job.Status
    End Function

    <Fact>
    Public Sub GoodsInPostsThroughSqlServer()
        Dim f As String = Serve(GoodsInTests.Folder())
        ' PurQtyMtd 7 and a ProdAlt row for A100 from S01 let the test check that the month's
        ' purchases add on and that the supplier barcode reaches the stock line.
        Sqlite(f, "VELVATIX.Mdb", "UPDATE Product SET PurQtyMtd=7 WHERE Part='A100'; INSERT INTO ProdAlt (SuppProd, SuppCode, SuppBCode) VALUES ('A100','S01','BC-1');")
        Dim status As String = Run(New TalviTo.UpdateGoodsin, Dx(GoodsInTests.Header & vbLf & vbLf & GoodsInTests.Lines))
        Assert.True(status = "Completed...", status)
        ' The batch counter goes from 41 to 42, which names the goods-in GI42.
        Assert.Equal("42", Sqlite(f, "VELVATIX.Mdb", "SELECT Recbatchno FROM Info;"))
        ' A100 goes from 20 to 30 with 10 received, PurQtyMtd becomes 7+10=17, and LastCost
        ' becomes 5.
        Assert.Equal("30.0|5|17.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty, LastCost, PurQtyMtd FROM Product WHERE Part='A100';"))
        ' Only A100 has a ProdAlt row, so B200's AltPart is empty.
        Assert.Equal("GI42|GI|A100|10.0|BC-1" & vbLf & "GI42|GI|B200|5.0|",
                     Sqlite(f, "VELVATIX.Mdb", "SELECT ID, TrnType, Part, Supp, AltPart FROM Stktrans ORDER BY Lne;"))
        Assert.Equal("GI42|110|110", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Total, Unpaid FROM Pbstrans;"))
        ' The InvPmt reference is GI followed by the supplier code and the invoice number.
        Assert.Equal("GIS01-INV552|110", Sqlite(f, "VELVATIX.Mdb", "SELECT Reference, Amount FROM InvPmt;"))
        Assert.Equal("110", Sqlite(f, "VELVATIX.Mdb", "SELECT PurchVal FROM SuppGrph WHERE SuppCode='S01' AND Year=2024 AND Month=3;"))
        ' Consignment on, into area WH (A100 has no row there yet): a part's stock is its areas' total, a zero-stock part's 0.
        Sqlite(f, "VELVATIX.Mdb", "UPDATE Info SET CsgnYN=1; UPDATE Product SET ZeroStock=1 WHERE Part='B200'; INSERT INTO ProdCsgn (Part, Area, InStkQty) VALUES ('B200','WH',5);")
        ' The Replace puts WH into the header's area field and leaves the rest of the text
        ' unchanged.
        status = Run(New TalviTo.UpdateGoodsin, Dx((GoodsInTests.Header & vbLf & vbLf & GoodsInTests.Lines).Replace("USR|||||0|", "USR|||WH||0|")))
        Assert.True(status = "Completed...", status)
        ' A100's Product stock falls from 30 to 10, because its only area row is the new WH row
        ' holding the 10 received. B200 reads 0 in both tables despite the 5 seeded in WH.
        Assert.Equal("10.0|10.0" & vbLf & "0.0|0.0", Sqlite(f, "VELVATIX.Mdb", "SELECT p.InStkQty, c.InStkQty FROM Product p JOIN ProdCsgn c ON c.Part=p.Part ORDER BY p.Part;"))
    End Sub

    ' The open SO77 line leaves A100's order figures valued at the reduced quantity; job tracking as on the DAO path.
    <Fact>
    Public Sub GoodsInAgainstAnOrderThroughSqlServer()
        Dim f As String = Serve(GoodsInTests.Folder())
        ' OnOrder seeds the open order figures that the receipt is matched against.
        Sqlite(f, "VELVATIX.Mdb", GoodsInTests.OnOrder)
        Dim status As String = Run(New TalviTo.UpdateGoodsin, GoodsInTests.AgainstOrder)
        Assert.True(status = "Completed...", status)
        ' The quantity left on order is 6, valued at 30.
        Assert.Equal("6.0|30", Sqlite(f, "VELVATIX.Mdb", "SELECT SuppOrdQty, SuppOrdVal FROM Product WHERE Part='A100';"))
        ' Job JC5's A100 line takes status R after the receipt, while B200's stays blank.
        Assert.Equal("A100|R" & vbLf & "B200|", Sqlite(f, "VELVATIX.Mdb", "SELECT Part, Status FROM Stktrans WHERE ID='JC5' ORDER BY Part;"))
    End Sub

    <Fact>
    Public Sub GoodsInScriptRunsWhollyOrNotAtAll()
        Dim f As String = Serve(GoodsInTests.Folder())
        ' With InvPmt renamed away, the script fails when it runs.
        Sqlite(f, "VELVATIX.Mdb", "ALTER TABLE InvPmt RENAME TO Gone;")
        Dim text As String = Dx(GoodsInTests.Header & vbLf & vbLf & GoodsInTests.Lines)
        Assert.StartsWith("!Error Updating SQL", Run(New TalviTo.UpdateGoodsin, text))
        Sqlite(f, "VELVATIX.Mdb", "ALTER TABLE SuppGrph RENAME TO Gone2;")
        ' With SuppGrph also gone, the run stops at the supplier update and reports that error
        ' instead of the SQL one.
        Assert.StartsWith("!Error-SuppUpdate", Run(New TalviTo.UpdateGoodsin, text))
        ' The Replace works on Dx's output, where fields are split by ~_, so the S01 next to
        ' INV552 becomes the unknown S02.
        Assert.StartsWith("!Supplier S02 not found", Run(New TalviTo.UpdateGoodsin, text.Replace("S01~_INV552", "S02~_INV552")))
        ' After three failed runs the batch counter is still 41, A100 still holds 20 and Stktrans
        ' is empty, so none of the runs left partial writes.
        Assert.Equal("41|20.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Recbatchno, (SELECT InStkQty FROM Product WHERE Part='A100') FROM Info;"))
        Assert.Equal("0", Sqlite(f, "VELVATIX.Mdb", "SELECT COUNT(*) FROM Stktrans;"))
        Sqlite(f, "VELVATIX.Mdb", "ALTER TABLE Gone RENAME TO InvPmt; ALTER TABLE Gone2 RENAME TO SuppGrph;")
        Assert.Equal("Completed...", Run(New TalviTo.UpdateGoodsin, text))   ' the failed run's script file was let go
    End Sub

    <Fact>
    Public Sub InvoicePostsThroughSqlServer()
        Dim f As String = Serve(NewDataFolder())
        Sqlite(f, "VELVATIX.Mdb",
            "UPDATE Info SET VelvatixDate='2024-03-15 00:00:00', CsgnWH='WH', InvoiceNo=100, CreditNo=500, Recbatchno=50, PeriodNo=3, YearNo=2024;" &
            "INSERT INTO Customer (CustCode, Name) VALUES ('C001','Acme Pty Ltd');" &
            "INSERT INTO Product (Part, Descr, InStkQty, AveCost) VALUES ('P100','Widget',10,5),('P200','Gadget',5,4);")
        ' P100 gives 2×10=20 and P200 gives 1×10=10, so SubTotal is 30, tax 3 and Total 33.
        ' AdjustStock 1 has the invoice move stock.
        Dim text As String =
            "CustCode|BillTo|Name|InvType|Recall|CsgnIE|CsgnList|AdjustStock|SubTotal|SalesTax|Freight|FreightSalesTax|Total|EntryDate|PayDate|DueDate|PackSlip|OrderNo|TaxNumber|SalesMan|Note" & vbLf &
            "C001|C001|Acme Pty Ltd|I||||1|30|3|0|0|33|15/03/2024|15/04/2024|15/03/2024||||JS|Test invoice" & vbLf & vbLf &
            "Part|Desc|Supp|Bord|UnitCost|Price|Profit|Nett|SalesTax|RetailTax|TaxCode|UID|ID" & vbLf &
            "P100|Widget|2|0|5|10|10|20|2|0|G|0|" & vbLf & "P200|Gadget|1|0|4|10|6|10|1|0|G|0|"
        Dim status As String = Run(New TalviTo.UpdateInvoice, Dx(text))
        Assert.True(status = "Completed...", status)
        ' InvoiceNo goes from 100 to 101, giving IE101, and the batch from 50 to 51.
        Assert.Equal("101|51", Sqlite(f, "VELVATIX.Mdb", "SELECT InvoiceNo, Recbatchno FROM Info;"))
        ' Stock falls by the supplied quantities (10−2=8, 5−1=4), and SalQtyMtd takes the same 2
        ' and 1.
        Assert.Equal("8.0|2.0" & vbLf & "4.0|1.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty, SalQtyMtd FROM Product ORDER BY Part;"))
        ' SalValMtd takes the 30 subtotal, and Total takes the 33 owed.
        Assert.Equal("30|33", Sqlite(f, "VELVATIX.Mdb", "SELECT SalValMtd, Total FROM Customer WHERE CustCode='C001';"))
        Assert.Equal("IE101|I|33|33", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Status, Total, UnPaid FROM Pbstrans;"))
        Assert.Equal("2", Sqlite(f, "VELVATIX.Mdb", "SELECT COUNT(*) FROM Stktrans WHERE ID='IE101' AND TrnType='IE';"))
        ' A credit note for P100 against IE101, its second line labour with no part.
        status = Run(New TalviTo.UpdateInvoice, Dx(text.Replace("|I||", "|C||").Replace("G|0|" & vbLf, "G|0|IE101" & vbLf).Replace("P200|Gadget|1|0|4|10|6|10|1|0|G", "|Labour|1|0|0|10|10|10|1|0|L")))
        Assert.True(status = "Completed...", status)
        ' P100 sold 2 for 20 on the invoice and was credited 2 for 20, so ProdGrph nets to zero.
        Assert.Equal("0.0|0", Sqlite(f, "VELVATIX.Mdb", "SELECT SalesQty, SalesVal FROM ProdGrph WHERE Part='P100';"))
        Assert.Equal("2.0", Sqlite(f, "VELVATIX.Mdb", "SELECT RfcQty FROM Stktrans WHERE ID='IE101' AND Part='P100';"))
        ' CreditNo goes from 500 to 501, giving IE501, and labour 10 and parts 20 are stored
        ' negative.
        Assert.Equal("-10|-20", Sqlite(f, "VELVATIX.Mdb", "SELECT Labour, Parts FROM Pbstrans WHERE ID='IE501';"))
    End Sub

    <Fact>
    Public Sub CustomerOrderPostsThroughSqlServer()
        Dim f As String = Serve(NewDataFolder())
        ' TaxRateF 5 together with P2's TaxCode F puts a second tax rate on the order.
        Sqlite(f, "VELVATIX.Mdb",
            "UPDATE Info SET VelvatixDate='2024-03-15 00:00:00', CsgnWH='WH', PackSlipNo=200, QuoteNo=300, Recbatchno=50;" &
            "UPDATE VELVATIXInfo SET TaxRateF=5, TaxRateG=10;" &
            "INSERT INTO Customer (CustCode, Name) VALUES ('C001','Acme Ltd');" &
            "INSERT INTO Product (Part, Descr, InStkQty, AveCost, TaxCode) VALUES ('P1','Widget',10,5,'G'),('P2','Gadget',4,2,'F');")
        Dim status As String = Run(New TalviTo.UpdateCustomerOrder, Dx(
            "QOType|CustCode|Name|BillTo|SubTotal|SalesTax|Total|Freight|DueDate|OrderNo|RefNote|SalesMan|Recall|RetrievedFromQuote|PackSlipNo|CsgnList|CsgnFrom|StockOrder|Hold|Cut|UserID|UID" & vbLf &
            "O|C001|Acme Ltd|C001|100|10|110|0|20/03/2024|PO-8|ref1|AB|||0|||0|0|0|U1|0" & vbLf & vbLf &
            "Part|Desc|Ord|Supp|BOrd|Price|Nett|Lne|TaxCode|SalesTax|UnitCost|Profit|UID|Status|Weight" & vbLf &
            "P1|Widget|2|0|0|33|66|1|G|6|5|50|0||0" & vbLf & "P2|Gadget|1|0|0|44|44|2|F|4|2|38|0||0"))
        Assert.True(status = "Completed...", status)
        ' On this path the batch counter advances as well as the slip counter.
        Assert.Equal("201|51", Sqlite(f, "VELVATIX.Mdb", "SELECT PackSlipNo, Recbatchno FROM Info;"))
        Assert.Equal("2.0|66" & vbLf & "1.0|44", Sqlite(f, "VELVATIX.Mdb", "SELECT CustOrdQty, CustOrdVal FROM Product ORDER BY Part;"))
        Assert.Equal("2", Sqlite(f, "VELVATIX.Mdb", "SELECT COUNT(*) FROM COInv WHERE CustCode='C001' AND PackSlip='201';"))
        ' The order header lands in VELVATIX.Mdb's Pbstrans, not in PBO.Mdb as on the DAO path,
        ' and its EntryTime is the system date.
        Assert.Equal("CO201|110|2024-03-15 00:00:00", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Total, EntryTime FROM Pbstrans;"))
        Assert.Equal("CO201|P1" & vbLf & "CO201|P2", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Part FROM Stktrans ORDER BY Lne;"))
    End Sub

End Class

Imports Xunit

' Invoice and credit-note posting (UpdateInvoice), DAO path, as Online's dxUpdateIE runs it.
Public Class InvoiceTests

    Private Const Header As String = "CustCode|BillTo|Name|InvType|Recall|CsgnIE|CsgnList|AdjustStock|SubTotal|SalesTax|Freight|FreightSalesTax|Total|EntryDate|PayDate|DueDate|PackSlip|OrderNo|TaxNumber|SalesMan|Note"
    ''' <summary>
    ''' The first line's ID column holds {0}, which Post fills in; a credit passes the invoice it
    ''' credits there.
    ''' </summary>
    Private Const Lines As String = "Part|Desc|Supp|Bord|UnitCost|Price|Profit|Nett|SalesTax|RetailTax|TaxCode|UID|ID" & vbLf &
        "P100|Widget|2|0|5|10|10|20|2|0|G|0|{0}" & vbLf & "P200|Gadget|1|0|4|10|6|10|1|0|G|0|"

    Private Shared Function Post(folder As String, invType As String, id As String, Optional body As String = Lines) As String
        Dim ie As New TalviTo.UpdateInvoice
        ie.dbLocation = folder
        ' The header is customer C001: SubTotal 30 plus SalesTax 3 gives Total 33. Dates are
        ' day/month/year.
        ie.dxTransaction = Dx(Header & vbLf & "C001|C001|Acme Pty Ltd|" & invType & "||||1|30|3|0|0|33|15/03/2024|15/04/2024|15/03/2024||||JS|Test invoice" &
                              vbLf & vbLf & String.Format(body, id))
        ie.PostingUID = 0
        ie.ProcessTransaction()
        Return ie.Status
    End Function

    <Fact>
    Public Sub InvoiceThenCreditNote()
        Dim f As String = NewDataFolder()
        ' The next invoice number is 101 and the next credit number is 501. A000 and A0 are extra
        ' rows that sort before the ones being tested.
        Sqlite(f, "VELVATIX.Mdb",
            "UPDATE Info SET VelvatixDate='2024-03-15 00:00:00', InvoiceNo=100, CreditNo=500, Recbatchno=50, PeriodNo=3, YearNo=2024;" &
            "INSERT INTO Customer (CustCode, Name) VALUES ('A000','First'),('C001','Acme Pty Ltd');" &
            "INSERT INTO Product (Part, Descr, InStkQty, AveCost) VALUES ('A0','First',0,0),('P100','Widget',10,5),('P200','Gadget',5,4);")

        Assert.Equal("Completed...", Post(f, "I", ""))
        ' The invoice takes InvoiceNo 101 and batch 51, and leaves CreditNo untouched.
        Assert.Equal("101|500|51", Sqlite(f, "VELVATIX.Mdb", "SELECT InvoiceNo, CreditNo, Recbatchno FROM Info;"))
        ' P100: 10 - 2 = 8 left, valued 8*5 = 40, profit 10. P200: 5 - 1 = 4, valued 4*4 = 16,
        ' profit 6.
        Assert.Equal("8.0|40|2.0|10" & vbLf & "4.0|16|1.0|6",
                     Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty, InStkVal, SalQtyMtd, PftValMtd FROM Product WHERE Part<>'A0' ORDER BY Part;"))
        Assert.Equal("30|33", Sqlite(f, "VELVATIX.Mdb", "SELECT SalValMtd, Total FROM Customer WHERE CustCode='C001';"))
        ' The document's profit is the sum of its lines, 10 + 6 = 16.
        Assert.Equal("IE101|I|33|33|16", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Status, Total, UnPaid, Profit FROM Pbstrans;"))
        Assert.Equal("2", Sqlite(f, "VELVATIX.Mdb", "SELECT COUNT(*) FROM Stktrans WHERE ID='IE101' AND TrnType='IE';"))
        Assert.Equal("20|2.0", Sqlite(f, "VELVATIX.Mdb", "SELECT SalesVal, SalesQty FROM ProdGrph WHERE Part='P100' AND Year=2024 AND Month=3;"))

        ' A credit of the same lines uses CreditNo, which becomes 501 and gives IE501. The first
        ' line references IE101.
        Assert.Equal("Completed...", Post(f, "C", "IE101"))
        Assert.Equal("101|501", Sqlite(f, "VELVATIX.Mdb", "SELECT InvoiceNo, CreditNo FROM Info;"))
        ' The credit returns the stock sold and takes month-to-date sales quantity back to 0.
        Assert.Equal("10.0|0.0" & vbLf & "5.0|0.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty, SalQtyMtd FROM Product WHERE Part<>'A0' ORDER BY Part;"))
        Assert.Equal("0", Sqlite(f, "VELVATIX.Mdb", "SELECT Total FROM Customer WHERE CustCode='C001';"))
        Assert.Equal("C|-33", Sqlite(f, "VELVATIX.Mdb", "SELECT Status, Total FROM Pbstrans WHERE ID='IE501';"))
        ' The 2 credited are recorded against the original invoice line as RfcQty.
        Assert.Equal("2.0", Sqlite(f, "VELVATIX.Mdb", "SELECT RfcQty FROM Stktrans WHERE ID='IE101' AND Part='P100';"))
        Assert.Equal("IE" & vbLf & "IE", Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))
        ' Each posting adds one PostData record, so after two postings LastPostingUID is 2.
        Assert.Equal("2", Sqlite(f, "VELVATIX.Mdb", "SELECT CAST(LastPostingUID AS INTEGER) FROM BusInfo;"))

        ' A labour line with no part counts as labour, the rest as parts.
        Assert.Equal("Completed...", Post(f, "I", "", Lines.Replace("P200|Gadget|1|0|4|10|6|10|1|0|G", "|Labour|1|0|0|10|10|10|1|0|L")))
        ' Invoice IE102 puts the part-less L line's Nett of 10 into Labour, and P100's Nett of 20
        ' into Parts.
        Assert.Equal("10|20", Sqlite(f, "VELVATIX.Mdb", "SELECT Labour, Parts FROM Pbstrans WHERE ID='IE102';"))
    End Sub

End Class

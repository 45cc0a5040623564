Imports Xunit

' The service version and the eight dx postings, called as the web service calls them.
Public Class ServiceTests

    <Fact>
    Public Sub VersionAnswers()
        ' The answer is compared as an exact string.
        Assert.Equal("Online Version is 18th March 2010", New Online.Online().AVersion())
    End Sub

    ' One data folder serves every posting: counters, a customer, a supplier, two products and open invoices.
    Private Const Seed As String =
        "UPDATE Info SET VelvatixDate='2024-03-15 00:00:00', InvoiceNo=100, CreditNo=500, PackSlipNo=200, OrderNo=100, Recbatchno=41, CsgnWH='WH', CsgnYN=0, ShiftNo=1, PeriodNo=3, YearNo=2024;" &
        "UPDATE VELVATIXInfo SET TaxRateG=10;" &
        "INSERT INTO Customer (CustCode, Name, Active) VALUES ('C001','Acme Ltd',-1);" &
        "INSERT INTO Supplier (SuppCode, Name) VALUES ('S01','Acme Supplies');" &
        "INSERT INTO Product (Part, Descr, InStkQty, AveCost, LastCost, Price1, TaxCode) VALUES ('A100','Widget',20,4,4,9.95,'G'),('B200','Gadget',5,4,4,19.95,'G');" &
        "INSERT INTO Pbstrans (ID, CustCode, SuppCode, Total, GST, Paid, UnPaid, DueDate, InvNo) VALUES " &
        "('IE91','C001','',110,10,0,110,'2024-03-31 00:00:00','91'),('GI92','','S01',220,20,0,220,'2024-03-31 00:00:00','92');"

    ''' <summary>
    ''' A goods-in from S01 for 10 A100 and 5 B200. Header and lines are separated by a blank line,
    ''' and each part starts with its field names.
    ''' </summary>
    Private Const GI As String =
        "SuppCode|InvNo|DueDate|SubTotal|SalesTax|Total|Name|EnterBy|BackOrders|UserID" & vbLf & "S01|INV552|15/03/2024|100|10|110|Acme Supplies|USR|1|USR" & vbLf & vbLf &
        "Part|Desc|Ord|Supp|PreTax|Nett|SalesTax|Price1|StoredPart" & vbLf & "A100|Widget|0|10|5|50|5|9.95|A100" & vbLf & "B200|Gadget|0|5|10|50|5|19.95|B200"
    ''' <summary>
    ''' An invoice to C001 for 2 A100 and 1 B200, total 33.
    ''' </summary>
    Private Const IE As String =
        "CustCode|BillTo|Name|InvType|AdjustStock|SubTotal|SalesTax|Freight|Total|EntryDate|PayDate|DueDate|SalesMan" & vbLf & "C001|C001|Acme Ltd|I|1|30|3|0|33|15/03/2024|15/04/2024|15/03/2024|JS" & vbLf & vbLf &
        "Part|Desc|Supp|Bord|UnitCost|Price|Profit|Nett|SalesTax|TaxCode|UID" & vbLf & "A100|Widget|2|0|4|10|12|20|2|G|0" & vbLf & "B200|Gadget|1|0|4|10|6|10|1|G|0"
    ''' <summary>
    ''' A supplier order with two lines, total 43.
    ''' </summary>
    Private Const SO As String =
        "UID|SuppCode|Name|OrderNo|DueDate|SubTotal|Freight|GST|Total|Status|UserID" & vbLf & "0|S01|Acme Supplies|0|22/03/2024|40|0|3|43|Open|USR" & vbLf & vbLf &
        "RecordCount|Part|Description|Ord|Supp|Price|Total|UID" & vbLf & "1|A100|Widget|2|2|5|10|0" & vbLf & "2|B200|Gadget|3|3|10|30|0"
    ''' <summary>
    ''' A customer order for 2 A100, total 110, with nothing supplied yet.
    ''' </summary>
    Private Const CO As String =
        "QOType|CustCode|Name|BillTo|SubTotal|SalesTax|Total|Freight|DueDate|OrderNo|SalesMan|PackSlipNo|UserID" & vbLf & "O|C001|Acme Ltd|C001|100|10|110|0|20/03/2024|PO-8|AB|0|U1" & vbLf & vbLf &
        "Part|Desc|Ord|Supp|BOrd|Price|Nett|Lne|TaxCode|SalesTax|UnitCost|Profit|UID|Status|Weight" & vbLf & "A100|Widget|2|0|0|33|66|1|G|6|4|58|0||0"
    ''' <summary>
    ''' A point-of-sale invoice supplying 2 A100 and 1 B200, total 110.
    ''' </summary>
    Private Const POS As String =
        "QOIType|CustCode|Name|SubTotal|SalesTax|Total|Freight|InvPaid|PmtType|ShipDate|Deposit|DepositPayment|OrderTotal|SPList" & vbLf & "I|C001|Acme Ltd|100|10|110|0|110|1|15/03/2024|0|0|0|AB - Alan" & vbLf & vbLf &
        "Part|Desc|Ord|Supp|Price|Nett|UnitCost|Profit|SalesTax|TaxCode|Retail" & vbLf & "A100|Widget|2|2|33|66|4|58|6|G|33" & vbLf & "B200|Gadget|1|1|44|44|4|40|4|G|44"
    ''' <summary>
    ''' A receipt of 100 from C001, applied in full to the open invoice IE91.
    ''' </summary>
    Private Const CR As String =
        "CustCode|Name|Received|Discount|Reference|Date|PmtType|CsgnIE|BankAccount" & vbLf & "C001|Acme Ltd|100|0|CHQ123|20/03/2024|8||1-1000" & vbLf & vbLf &
        "ID|Apply" & vbLf & "IE91|100"
    ''' <summary>
    ''' A payment of 200 to S01, applied to the open goods-in GI92 of 220.
    ''' </summary>
    Private Const SP As String =
        "SuppCode|Name|Received|Discount|Reference|Date|PmtType|CsgnIE|BankAccount|Note1" & vbLf & "S01|Acme Supplies|200|0|EFT77|20/03/2024|7||1-1000|March" & vbLf & vbLf &
        "ID|Apply" & vbLf & "GI92|200"
    ''' <summary>
    ''' An import goods-in of 10 A100, with FOB 50 and duty 10.
    ''' </summary>
    Private Const GIM As String =
        "SuppCode|Reference|DueDate|Total|FOBTotal|Duty|ExRate|Name|InvNo|EnterBy|BackOrders" & vbLf & "S01|IMP9|15/03/2024|60|50|10|1|Acme Supplies|IMP9|USR|1" & vbLf & vbLf &
        "Part|Desc|Supp|Price|FOB|Duty|Nett|OrderNo|Reference|UID|StoredPart" & vbLf & "A100|Widget|10|6|5|1|60||IMP9|0|A100"

    ' The posting as the service runs it; PostingUID 0 stores the posting record.
    Private Shared Function Post(job As String, dx As String, folder As String) As String
        Dim service As New Global.Online.Online()
        Select Case job
            Case "GI" : Return service.dxUpdateGI(dx, folder, 0)
            Case "IE" : Return service.dxUpdateIE(dx, folder, 0)
            Case "SO" : Return service.dxUpdateSO(dx, folder, 0)
            Case "CO" : Return service.dxUpdateCO(dx, folder, 0)
            Case "POS" : Return service.dxUpdatePOS(dx, folder, 0)
            Case "CR" : Return service.dxUpdateCR(dx, folder, 0)
            Case "SP" : Return service.dxUpdateSP(dx, folder, 0)
            ' Any other job, which is GIM in these tests, goes to dxUpdateGIM.
            Case Else : Return service.dxUpdateGIM(dx, folder, 0)
        End Select
    End Function

    ''' <summary>
    ''' The expected values follow from the seed counters. InvoiceNo 100 gives IE101, OrderNo 100
    ''' gives SO101 and PackSlipNo 200 gives CO201, and the 42 in GI42 and CR42 is one past
    ''' Recbatchno 41. Stock goes from 20 to 30 on a goods-in and down to 18 and 4 on the POS sale.
    ''' SP takes its ID from the reference EFT77 and leaves GI92 with 220 less 200 = 20 unpaid.
    ''' </summary>
    <Theory>
    <InlineData("GI", GI, "VELVATIX.Mdb", "SELECT InStkQty FROM Product WHERE Part='A100'; SELECT ID FROM Pbstrans WHERE InvNo NOT IN ('91','92');", "30.0" & vbLf & "GI42")>
    <InlineData("IE", IE, "VELVATIX.Mdb", "SELECT InvoiceNo FROM Info; SELECT ID, Total FROM Pbstrans WHERE InvNo NOT IN ('91','92');", "101" & vbLf & "IE101|33")>
    <InlineData("SO", SO, "PBO.Mdb", "SELECT ID, Total FROM Pbstrans; SELECT COUNT(*) FROM Stktrans;", "SO101|43" & vbLf & "2")>
    <InlineData("CO", CO, "PBO.Mdb", "SELECT ID, Total FROM Pbstrans;", "CO201|110")>
    <InlineData("POS", POS, "VELVATIX.Mdb", "SELECT InStkQty FROM Product; SELECT ID, Total FROM Pbstrans WHERE InvNo NOT IN ('91','92');", "18.0" & vbLf & "4.0" & vbLf & "IE101|110")>
    <InlineData("CR", CR, "VELVATIX.Mdb", "SELECT Recbatchno FROM Info; SELECT ID, TrnType, Received, Apply0 FROM Pbstrans WHERE ID LIKE 'CR%'; SELECT Reference, Amount FROM InvPmt;", "42" & vbLf & "CR42|CR|100|100" & vbLf & "CRCHQ123|100")>
    <InlineData("SP", SP, "VELVATIX.Mdb", "SELECT Recbatchno FROM Info; SELECT ID, TrnType, Received, Apply0 FROM Pbstrans WHERE ID LIKE 'SP%'; SELECT Paid, UnPaid FROM Pbstrans WHERE ID='GI92';", "42" & vbLf & "SPEFT77|CR|200|200" & vbLf & "200|20")>
    <InlineData("GIM", GIM, "VELVATIX.Mdb", "SELECT InStkQty FROM Product WHERE Part='A100'; SELECT ID, EnteredFrom FROM Pbstrans WHERE InvNo NOT IN ('91','92');", "30.0" & vbLf & "GI42|GIM")>
    Public Sub PostingAnswersSuccessAndChangesTables(job As String, text As String, db As String, sql As String, expected As String)
        ' Each case starts from its own seeded folder, so counters and stock begin at the seed
        ' values.
        Dim f As String = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb", Seed)
        Assert.Equal("Success", Post(job, Dx(text), f))
        Assert.Equal(expected, Sqlite(f, db, sql))
        ' Each posting in the theory also stores one PostData row whose TransactionType is the
        ' job's code.
        Assert.Equal(job, Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))
    End Sub

    ' A receipt and a payment against documents the service itself posted find them in Pbstrans.
    <Fact>
    Public Sub ReceiptSettlesTwoPostedInvoices()
        Dim f As String = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb", Seed)
        Assert.Equal("Success", Post("IE", Dx(IE), f))
        Assert.Equal("Success", Post("IE", Dx(IE), f))
        ' The receipt is cut to 50 and applied as 33 to IE101 and 17 to IE102, the two invoices
        ' just posted. Replacing "|100|" touches only the header's Received cell.
        Assert.Equal("Success", Post("CR", Dx(CR.Replace("|100|", "|50|").Replace("IE91|100", "IE101|33" & vbLf & "IE102|17")), f))
        ' IE101 is settled, and IE102 keeps 33 less 17 = 16 unpaid.
        Assert.Equal("IE101|33|0" & vbLf & "IE102|17|16", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Paid, UnPaid FROM Pbstrans WHERE ID LIKE 'IE10%';"))
        ' The customer owes 66 less 50 = 16. The graph row records receipts of 50 and sales of 60,
        ' the two invoices' SubTotal of 30 each.
        Assert.Equal("16|16" & vbLf & "50|60", Sqlite(f, "VELVATIX.Mdb", "SELECT Current, Total FROM Customer; SELECT RcptVal, SalesVal FROM CustGrph;"))
    End Sub

    <Fact>
    Public Sub PaymentSettlesTwoPostedGoodsIn()
        Dim f As String = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb", Seed)
        Assert.Equal("Success", Post("GI", Dx(GI), f))
        ' A second goods-in under a new supplier invoice number becomes GI43.
        Assert.Equal("Success", Post("GI", Dx(GI.Replace("INV552", "INV553")), f))
        ' The payment is cut to 150 and applied as 110 to GI42 and 40 to GI43.
        Assert.Equal("Success", Post("SP", Dx(SP.Replace("|200|", "|150|").Replace("GI92|200", "GI42|110" & vbLf & "GI43|40")), f))
        ' GI43 keeps 110 less 40 = 70 unpaid.
        Assert.Equal("GI42|110|0" & vbLf & "GI43|40|70", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Paid, UnPaid FROM Pbstrans WHERE ID LIKE 'GI4%';"))
        ' The supplier is owed 220 less 150 = 70; the graph shows purchases of 220, payments of
        ' 150 and a balance of -150.
        Assert.Equal("70|70" & vbLf & "-150|150|220", Sqlite(f, "VELVATIX.Mdb", "SELECT Current, Total FROM Supplier; SELECT Balance, PaidVal, PurchVal FROM SuppGrph;"))
    End Sub

    ' Invoicing the whole of an order takes its header and lines out of PBO.
    <Fact>
    Public Sub InvoicedOrderLeavesPbo()
        Dim f As String = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb", Seed)
        ' The order is stored in PBO.Mdb as CO201, from PackSlipNo 200.
        Assert.Equal("Success", Post("CO", Dx(CO), f))
        Assert.Equal("CO201", Sqlite(f, "PBO.Mdb", "SELECT ID FROM Pbstrans;"))
        ' The invoice recalls packing slip 201 and supplies both of the 2 A100 ordered.
        Assert.Equal("Success", Post("IE", Dx("CustCode|BillTo|Name|InvType|Recall|PackSlip|AdjustStock|SubTotal|SalesTax|Total|EntryDate|PayDate|DueDate" & vbLf & "C001|C001|Acme Ltd|I|E|201|1|66|6|72|15/03/2024|15/04/2024|15/03/2024" & vbLf & vbLf &
            "Part|Desc|Supp|Bord|UnitCost|Price|Profit|Nett|SalesTax|TaxCode|UID|StoredPart" & vbLf & "A100|Widget|2|0|4|33|58|66|6|G|0|A100"), f))
        ' Both the order header and its line are gone from PBO.Mdb.
        Assert.Equal("0|0", Sqlite(f, "PBO.Mdb", "SELECT (SELECT COUNT(*) FROM Pbstrans), (SELECT COUNT(*) FROM Stktrans);"))
    End Sub

    <Fact>
    Public Sub EmptyDxIsRefusedByEveryPosting()
        ' No seed is needed here, because the empty text alone decides the answer.
        Dim f As String = NewDataFolder()
        For Each job As String In {"GI", "IE", "SO", "CO", "POS", "CR", "SP", "GIM"}
            Assert.Equal("! dxTransaction empty ...", Post(job, "", f))
        Next
        ' No posting file is created, so a refused posting leaves no PostData row.
        Assert.False(IO.File.Exists(IO.Path.Combine(f, "VELVATIXPost.Mdb")))
    End Sub

End Class

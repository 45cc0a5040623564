Imports System.IO
Imports Xunit

' Order and invoice entry (supplier and customer orders, invoices, order files, POL), called as the web service calls them.
Public Class OrderEntryTests

    Private Const HeadCols As String = "UID|CustCode|BillTo|Name|Address1|Address2|Address3|DelName|DelAd1|DelAd2|DelAd3|PackSlip|OrderNo|DueDate|Reference|SalesMan|Courier|ConNote|Cartons|Weight|Message|SubTotal|Freight|GST|Total|Area|Status|UserID|Paid|PmtMethod|Tendered|Change|InvoicedBy|PackedBy|CheckedBy|CashDiscRate|CashDiscAmount|CommRate|CommAmount|PayDays|PayDate|DeptCode|GLCode|Email"
    Private Const LineCols As String = "RecordCount|Part|RefPart|Description|Status|Ord|Supp|RefPrice|Disc|Price|Total|UID"

    ' A header row with the given "Name=Value" cells, the rest blank; code is "CustCode" or "SuppCode".
    Friend Shared Function Head(code As String, ParamArray cells() As String) As String
        Dim names = HeadCols.Replace("CustCode", code).Split("|"c)
        Dim vals(names.Length - 1) As String
        For i = 0 To names.Length - 1 : vals(i) = "" : Next
        vals(0) = "0"
        For Each c In cells
            vals(Array.IndexOf(names, c.Split("="c)(0))) = c.Split("="c)(1)
        Next
        Return String.Join("|", names) & vbLf & String.Join("|", vals)
    End Function

    Friend Shared Function Order(code As String, head() As String, ParamArray lines() As String) As String
        Return Dx(OrderEntryTests.Head(code, head) & vbLf & vbLf & LineCols & vbLf & String.Join(vbLf, lines))
    End Function

    ' The order as the DataSet POL builds: tables Pbstrans (header) and Stktrans (lines).
    Private Shared Function Tables(head As String, ParamArray lines() As String) As DataSet
        Dim ds As New DataSet("CustomerOrder")
        For Each t In {head, LineCols & vbLf & String.Join(vbLf, lines)}
            Dim dt = New Online.Online().fnCreateDataTable(Dx(t))
            dt.TableName = If(ds.Tables.Count = 0, "Pbstrans", "Stktrans")
            ds.Tables.Add(dt)
        Next
        Return ds
    End Function

    Private Shared Function Folder() As String
        Dim f = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb", "INSERT INTO Supplier(SuppCode,Name) VALUES('S1','Supplies Ltd');" &
               "INSERT INTO Customer(CustCode,Name,PriceLvl) VALUES('C1','Buyer','B');" &
               "INSERT INTO Product(Part,Descr,Price1,Price2,AveCost,InStkQty,TaxCode) VALUES('A1','Widget',10,9,5,20,'G');")
        Directory.CreateDirectory(Path.Combine(f, "Store"))
        Return f
    End Function

    <Fact>
    Public Sub SupplierOrderIsEntered()
        Dim f = Folder()
        Dim r = New Online.Online().UpdateSupplierOrderDX(Order("SuppCode", {"SuppCode=S1", "OrderNo=0", "DueDate=24/Aug/2024", "Status=F", "UserID=U1"},
                                                                "0|A1| |Widget|0|2|2|5| |5|10|0"), f)
        Assert.Equal("1001", r)
        Assert.Equal("SO1001|S1|SO|10", Sqlite(f, "PBO.Mdb", "SELECT ID,SuppCode,TrnType,Parts FROM Pbstrans"))
        Assert.Equal("SO1001|A1|2.0|10", Sqlite(f, "PBO.Mdb", "SELECT ID,Part,Supp,Nett FROM Stktrans"))
        Assert.Equal("2.0|10", Sqlite(f, "VELVATIX.Mdb", "SELECT SuppOrdQty,SuppOrdVal FROM Product"))
        Assert.Equal("1001|A1|2.0|2.0", Sqlite(f, "VELVATIX.Mdb", "SELECT OrderNumber,Part,QtyOrdered,QtySupplied FROM SOInv"))
        Assert.Equal("1001", Sqlite(f, "VELVATIX.Mdb", "SELECT OrderNo FROM Info"))
        Assert.True(File.Exists(Path.Combine(f, "Store", "S1.XSO")))
    End Sub

    <Fact>
    Public Sub EditedSupplierOrderReversesItsOwnLines()
        Dim f = Folder()
        Dim o As New Online.Online()
        o.UpdateSupplierOrderDX(Order("SuppCode", {"SuppCode=S1", "OrderNo=0", "DueDate=24/Aug/2024", "Status=F"}, "0|A1| |Widget|0|2|2|5| |5|10|0"), f)
        o.UpdateSupplierOrderDX(Order("SuppCode", {"SuppCode=S1", "OrderNo=0", "DueDate=24/Aug/2024", "Status=F"}, "0|A1| |Widget|0|3|3|7| |7|21|0"), f)
        Dim uid = Sqlite(f, "PBO.Mdb", "SELECT UID FROM Stktrans WHERE ID='SO1002'")
        Assert.Equal("1002", o.UpdateSupplierOrderDX(Order("SuppCode", {"SuppCode=S1", "OrderNo=1002", "DueDate=24/Aug/2024", "Status=F"}, "0|A1| |Widget|0|1|1|7| |7|7|" & uid), f))
        Assert.Equal("3.0|17", Sqlite(f, "VELVATIX.Mdb", "SELECT SuppOrdQty,SuppOrdVal FROM Product"))
        Assert.Equal("1001|2.0|5" & vbLf & "1002|1.0|7", Sqlite(f, "VELVATIX.Mdb", "SELECT OrderNumber,QtySupplied,PriceSupplied FROM SOInv ORDER BY OrderNumber"))
        Assert.Equal("SO1002|1.0", Sqlite(f, "PBO.Mdb", "SELECT ID,Supp FROM Stktrans WHERE ID='SO1002'"))
    End Sub

    <Fact>
    Public Sub NewSupplierOrderLinesKeepTheirOwnOrderedFigures()
        Dim f = Folder()
        Sqlite(f, "VELVATIX.Mdb", "INSERT INTO Product(Part,Descr,TaxCode) VALUES('B2','Gadget','G');")
        Assert.Equal("1001", New Online.Online().UpdateSupplierOrderDX(Order("SuppCode", {"SuppCode=S1", "OrderNo=0", "DueDate=24/Aug/2024", "Status=F"},
                                                                             "0|A1| |Widget|0|3|3|6| |6|18|0", "1|B2| |Gadget|0|7|7|8| |8|56|0"), f))
        Assert.Equal("A1|3.0|6" & vbLf & "B2|7.0|8", Sqlite(f, "VELVATIX.Mdb", "SELECT Part,QtyOrdered,PriceOrdered FROM SOInv ORDER BY Part"))
    End Sub

    <Fact>
    Public Sub SupplierOrderWithConsignmentMakesTheAreaRow()
        Dim f = Folder()
        Sqlite(f, "VELVATIX.Mdb", "UPDATE Info SET CsgnYN=-1,CsgnWH='WH1'")
        Assert.Equal("1001", New Online.Online().UpdateSupplierOrderDX(Order("SuppCode", {"SuppCode=S1", "OrderNo=0", "DueDate=24/Aug/2024", "Status=F", "Area=WH1"}, "0|A1| |Widget|0|2|2|5| |5|10|0"), f))
        Assert.Equal("A1|WH1|2.0|10|5", Sqlite(f, "VELVATIX.Mdb", "SELECT Part,Area,SuppOrdQty,SuppOrdVal,AveCost FROM ProdCsgn"))
    End Sub

    <Fact>
    Public Sub UnknownSupplierIsRefused()
        Dim f = Folder()
        Assert.Equal("Error - No Matching Supplier - S9", New Online.Online().UpdateSupplierOrderDX(Order("SuppCode", {"SuppCode=S9", "OrderNo=0", "DueDate=24/Aug/2024", "Status=F"}, "0|A1| |Widget|0|2|2|5| |5|10|0"), f))
        Assert.Equal("1000", Sqlite(f, "VELVATIX.Mdb", "SELECT OrderNo FROM Info"))
    End Sub

    <Fact>
    Public Sub CustomerInvoiceIsPosted()
        Dim f = Folder()
        Dim r = New Online.Online().UpdateCustomerInvoiceDX(Order("CustCode", {"CustCode=C1", "DueDate=10/Mar/2024", "PayDate=31/Mar/2024", "Status=F", "SubTotal=10", "GST=1", "Total=11"},
                                                                  "0|A1| |Widget|0|1|1|10| |10|10|0"), f)
        Assert.Equal("1001", r)
        Assert.Equal("IE1001|C1|F|11", Sqlite(f, "VELVATIX.Mdb", "SELECT ID,CustCode,Status,Total FROM Pbstrans"))
        Assert.Equal("IE1001|A1|1.0|F", Sqlite(f, "VELVATIX.Mdb", "SELECT ID,Part,Supp,Status FROM Stktrans"))
        Assert.Equal("19.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty FROM Product"))
        Assert.Equal("1001", Sqlite(f, "VELVATIX.Mdb", "SELECT InvoiceNo FROM Info"))
        Assert.True(File.Exists(Path.Combine(f, "Store", "C1.XIE")))
        ' Prices with GST: a tax-free (F) product's sale is its whole price, and a line with no product adds nothing.
        Sqlite(f, "VELVATIX.Mdb", "UPDATE VELVATIXInfo SET GSTIncPrice=-1,TaxRateF=0,TaxRateG=10;INSERT INTO Product(Part,Descr,TaxCode) VALUES('B2','Gadget','F');")
        Assert.Equal("1002", New Online.Online().UpdateCustomerInvoiceDX(Order("CustCode", {"CustCode=C1", "DueDate=10/Mar/2024", "PayDate=31/Mar/2024", "Status=F"},
                                                                               "0|B2| |Gadget|0|1|1|11| |11|11|0", "1| | |Delivery note|0|1|1|5| |5|5|0"), f))
        Assert.Equal("11|11|0", Sqlite(f, "VELVATIX.Mdb", "SELECT Parts,TaxF,TaxG FROM Pbstrans WHERE ID='IE1002'"))
    End Sub

    ' Two orders invoiced one after the other: each invoice finds its own order's COInv row, and the orders leave PBO.
    <Fact>
    Public Sub InvoicedOrdersLeavePbo()
        Dim f = Folder()
        Dim o As New Online.Online()
        For Each n In {"1001", "1002"}
            Assert.Equal(n, o.UpdateCustomerOrderDX(Order("CustCode", {"CustCode=C1", "PackSlip=0", "DueDate=10/Mar/2024", "Status=Final"}, "0|A1| |Widget|ORD|2|2|10| |9|18|0"), f))
        Next
        For Each n In {"1001", "1002"}
            Dim uid = Sqlite(f, "PBO.Mdb", "SELECT UID FROM Stktrans WHERE ID='CO" & n & "'")
            Assert.Equal(n, o.UpdateCustomerInvoiceDX(Order("CustCode", {"CustCode=C1", "PackSlip=" & n, "DueDate=10/Mar/2024", "PayDate=31/Mar/2024", "Status=F"}, "0|A1| |Widget|0|2|2|10| |9|18|" & uid), f))
        Next
        Assert.Equal("1001|1001" & vbLf & "1002|1002", Sqlite(f, "VELVATIX.Mdb", "SELECT PackSlip,InvoiceNumber FROM COInv ORDER BY PackSlip"))
        Assert.Equal("0|0", Sqlite(f, "PBO.Mdb", "SELECT (SELECT COUNT(*) FROM Pbstrans), (SELECT COUNT(*) FROM Stktrans);"))
        ' A customer who takes back orders, with no back-order system: two of three supplied leaves one on the order.
        Sqlite(f, "VELVATIX.Mdb", "UPDATE Customer SET BkOrd=-1")
        Assert.Equal("1003", o.UpdateCustomerOrderDX(Order("CustCode", {"CustCode=C1", "PackSlip=0", "DueDate=10/Mar/2024", "Status=Final"}, "0|A1| |Widget|ORD|3|3|10| |9|27|0"), f))
        Dim uid3 = Sqlite(f, "PBO.Mdb", "SELECT UID FROM Stktrans WHERE ID='CO1003'")
        Assert.Equal("1003", o.UpdateCustomerInvoiceDX(Order("CustCode", {"CustCode=C1", "PackSlip=1003", "DueDate=10/Mar/2024", "PayDate=31/Mar/2024", "Status=F"}, "0|A1| |Widget|0|3|2|10| |9|18|" & uid3), f))
        Assert.Equal("1.0", Sqlite(f, "PBO.Mdb", "SELECT Ord FROM Stktrans WHERE ID='CO1003'"))
    End Sub

    <Fact>
    Public Sub SoldKitUsesItsComponentsOnlyWithAutoKit()
        Dim f = Folder()
        Sqlite(f, "VELVATIX.Mdb", "INSERT INTO Product(Part,Descr,InStkQty) VALUES('K1','Kit',5);UPDATE Product SET TaxCode='G';INSERT INTO Kit VALUES('K1','A1',2);")
        Dim inv = Order("CustCode", {"CustCode=C1", "DueDate=10/Mar/2024", "PayDate=31/Mar/2024", "Status=F"}, "0|K1| |Kit|0|1|1|10| |10|10|0")
        Assert.Equal("1001", New Online.Online().UpdateCustomerInvoiceDX(inv, f))
        Assert.Equal("A1|20.0" & vbLf & "K1|4.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Part,InStkQty FROM Product ORDER BY Part"))
        Sqlite(f, "VELVATIX.Mdb", "UPDATE Info SET AutoKit=-1")
        Assert.Equal("1002", New Online.Online().UpdateCustomerInvoiceDX(inv, f))
        Assert.Equal("A1|18.0|2.0" & vbLf & "K1|3.0|0.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Part,InStkQty,UseQtyMtd FROM Product ORDER BY Part"))
    End Sub

    <Fact>
    Public Sub OnlineCustomerOrderIsEnteredAndExported()
        Dim f = Folder()
        Directory.CreateDirectory(Path.Combine(f, "POLData", "History"))
        Dim r = New Online.Online().UpdateCustomerOrderDX(Order("CustCode", {"CustCode=C1", "PackSlip=0", "OrderNo=PO7", "DueDate=10/Mar/2024", "Status=Final", "Message=Rush"},
                                                                "0|A1|R1|Widget|ORD|2|2|10| |9|18|0"), f)
        Assert.Equal("1001", r)
        Assert.Equal("CO1001|C1|F", Sqlite(f, "PBO.Mdb", "SELECT ID,CustCode,Status FROM Pbstrans"))
        Assert.Equal("CO1001|A1|2.0|18", Sqlite(f, "PBO.Mdb", "SELECT ID,Part,Supp,Nett FROM Stktrans"))
        Assert.Equal("2.0|18", Sqlite(f, "VELVATIX.Mdb", "SELECT CustOrdQty,CustOrdVal FROM Product"))
        Assert.Equal("1001|A1|2.0", Sqlite(f, "VELVATIX.Mdb", "SELECT PackSlip,Part,QtyOrdered FROM COInv"))
        Assert.Equal("C1|PO7|1001|A1|2.0", Sqlite(f, "Online.Mdb", "SELECT CustCode,OrderNo,PackSlip,Part,Ord FROM Orders"))
        Dim csv = "CustCode^Date^OrderNo^PackSlipNo^Part^Qty^Price^Message" & vbLf & "C1^10/03/2024^PO7^1001^A1^2^9^Rush"
        Assert.Equal(csv, File.ReadAllText(Path.Combine(f, "POLData", "CO_1001.txt")).Replace(vbCr, "").Trim())
        Assert.Equal(csv, File.ReadAllText(Path.Combine(f, "POLData", "History", "CO_1001.txt")).Replace(vbCr, "").Trim())
        Assert.True(File.Exists(Path.Combine(f, "Store", "1001.XCO")))
    End Sub

    ' Each line is taxed by its product's tax code (B2 is F, rate 0); the freight once, at the G rate.
    <Fact>
    Public Sub CustomerOrderTaxesEachLineByItsCodeAndTheFreightOnce()
        Dim f = Folder()
        Sqlite(f, "VELVATIX.Mdb", "INSERT INTO Product(Part,Descr,TaxCode) VALUES('B2','Gadget','F');")
        Assert.Equal("1001", New Online.Online().UpdateCustomerOrderDX(Order("CustCode", {"CustCode=C1", "PackSlip=0", "DueDate=10/Mar/2024", "Status=Final", "Freight=10"},
                                                                           "0|A1| |Widget|ORD|3|3|10| |10|30|0", "1|B2| |Gadget|ORD|2|2|30| |30|60|0"), f))
        Assert.Equal("4|104", Sqlite(f, "PBO.Mdb", "SELECT GST,Total FROM Pbstrans"))
    End Sub

    ' The business date, moved by UpdateUID, dates the next order.
    <Fact>
    Public Sub OrderTakesTheBusinessDateMovedByUpdateUID()
        Dim f = Folder()
        Dim o As New Online.Online()
        Assert.Equal("Success", o.UpdateUID("1", "VELVATIX.Mdb", "Info", f, "VelvatixDate", CStr(New Date(2024, 3, 15).ToOADate())))
        Assert.Equal("1001", o.UpdateCustomerOrderDX(Order("CustCode", {"CustCode=C1", "PackSlip=0", "DueDate=20/Mar/2024", "Status=Final"}, "0|A1| |Widget|ORD|2|2|10| |9|18|0"), f))
        Assert.Equal("2024-03-15 00:00:00", Sqlite(f, "PBO.Mdb", "SELECT Date FROM Pbstrans"))
    End Sub

    <Fact>
    Public Sub CustomerOrderEditedAsDataSetReplacesItsLines()
        Dim f = Folder()
        Dim o As New Online.Online()
        o.UpdateCustomerOrderDX(Order("CustCode", {"CustCode=C1", "PackSlip=0", "DueDate=10/Mar/2024", "Status=Final"}, "0|A1| |Widget|ORD|2|2|10| |9|18|0"), f)
        Dim uid = Sqlite(f, "PBO.Mdb", "SELECT UID FROM Stktrans")
        Dim ds = Tables(Head("CustCode", "CustCode=C1", "PackSlip=1001", "DueDate=10/Mar/2024", "Status=Final"), "0|A1| |Widget|ORD|5|5|10| |9|45|" & uid)
        Assert.Equal("1001", o.UpdateCustomerOrderDS(ds, f))
        Assert.Equal("CO1001|5.0", Sqlite(f, "PBO.Mdb", "SELECT ID,Supp FROM Stktrans"))
        Assert.Equal("5.0|45", Sqlite(f, "VELVATIX.Mdb", "SELECT CustOrdQty,CustOrdVal FROM Product"))
        Assert.Equal("1001|5.0", Sqlite(f, "VELVATIX.Mdb", "SELECT PackSlip,QtyOrdered FROM COInv"))
        ds.Tables(0).Rows(0)("PackSlip") = "1009"
        Assert.Equal("!Error - No Matching Packing Slip - 1009", o.UpdateCustomerOrderDS(ds, f))
    End Sub

    ' An order entered before consignment was on, then edited: the reversal makes the area row, which keeps its own value.
    <Fact>
    Public Sub CustomerOrderWithConsignmentValuesTheAreaRowByItself()
        Dim f = Folder()
        Dim o As New Online.Online()
        o.UpdateCustomerOrderDX(Order("CustCode", {"CustCode=C1", "PackSlip=0", "DueDate=10/Mar/2024", "Status=Final"}, "0|A1| |Widget|ORD|2|2|10| |9|18|0"), f)
        Sqlite(f, "VELVATIX.Mdb", "UPDATE Info SET CsgnYN=-1,CsgnWH='WH1'")
        Dim uid = Sqlite(f, "PBO.Mdb", "SELECT UID FROM Stktrans")
        Assert.Equal("1001", o.UpdateCustomerOrderDX(Order("CustCode", {"CustCode=C1", "PackSlip=1001", "DueDate=10/Mar/2024", "Status=Final"}, "0|A1| |Widget|ORD|5|5|10| |9|45|" & uid), f))
        Assert.Equal("5.0|45", Sqlite(f, "VELVATIX.Mdb", "SELECT CustOrdQty,CustOrdVal FROM Product"))
        Assert.Equal("WH1|3.0|27", Sqlite(f, "VELVATIX.Mdb", "SELECT Area,CustOrdQty,CustOrdVal FROM ProdCsgn"))
    End Sub

    <Fact>
    Public Sub CustomerOrderFileListsEachPartOnce()
        Dim x As New Online.Online()
        Dim ds = Tables(Head("CustCode", "CustCode=C1", "DueDate=10/Mar/2024", "Courier=ROAD", "Email=a@b.example"),
                        "0|A1|R1|Widget|ORD|2|2|10| |9|18|0", "1|B2|R2|Gadget|DTS|1|1|10| |9|9|0", "2|A1|R1|Widget|ORD|3|3|10| |9|27|0")
        Directory.CreateDirectory("d:/expdata")    ' the code's d:\expdata, relative on Linux
        Assert.Equal("1001", x.UpdateCustomerOrderAsFile(ds, "", "1001"))
        Dim lines = File.ReadAllLines("d:/expdata/00001001.soi")
        Directory.Delete("d:", True)
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("0|1|", lines(0))
        Assert.EndsWith("|C1|00001001|||||||ROAD|EDI Order||a@b.example||101270", lines(0))
        Assert.Equal("1|1|R1|A1||5||", lines(1))
    End Sub

End Class

Imports Xunit

' UpdateDX: a store's rows posted into a table, and the postings the rows reach (Online.UpdateDX, the stats pieces and Online.StoreUpdates).
Public Class StorePostingTests

    ''' <summary>
    ''' C1 owes 100 on open invoice IE500. S1 is owed 80 on GI600, whose supplier invoice number is
    ''' INV9. A1 holds 20 at cost 5. With csgn, consignment is switched on, and A1 is split 15 in
    ''' WH1 and 5 in NSW.
    ''' </summary>
    Private Shared Function Folder(Optional csgn As Boolean = False) As String
        Dim f = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb", "INSERT INTO Customer(CustCode,Name,Current,Total) VALUES('C1','Buyer',100,100);" &
               "INSERT INTO Supplier(SuppCode,Name,Current,Total) VALUES('S1','Supplies',80,80);" &
               "INSERT INTO Product(Part,Descr,InStkQty,AveCost) VALUES('A1','Widget',20,5);" &
               "INSERT INTO Pbstrans(ID,TrnType,Billto,CustCode,Total,UnPaid) VALUES('IE500','IE','C1','C1',100,100);" &
               "INSERT INTO Pbstrans(ID,TrnType,SuppCode,InvNo,Total,UnPaid) VALUES('GI600','GI','S1','INV9',80,80);" &
               If(csgn, "UPDATE Info SET CsgnYN=-1,CsgnWH='WH1';INSERT INTO ProdCsgn(Part,Area,InStkQty,AveCost) VALUES('A1','WH1',15,5);INSERT INTO ProdCsgn(Part,Area,InStkQty,AveCost) VALUES('A1','NSW',5,5);", ""))
        Return f
    End Function

    <Fact>
    Public Sub RowsAreWrittenByTheirIndex()
        Dim f = Folder()
        ' The table is Product and its key column is Part. Row A1 exists, so only Location changes
        ' and its stock of 20 stays. B2 is not there, so it is inserted with stock 0.
        Assert.Equal("Success", New Online.Online().UpdateDX(Dx("Row|Part|Location" & vbLf & "1|A1|Z9" & vbLf & "2|B2|Y1"), "Product", "Part", 1, "NSW", f))
        Assert.Equal("A1|Z9|20.0" & vbLf & "B2|Y1|0.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Part,Location,InStkQty FROM Product ORDER BY Part"))
    End Sub

    <Fact>
    Public Sub ReceiptsAndPaymentsApplyToTheirInvoices()
        Dim f = Folder()
        Dim o As New Online.Online()
        Const cols As String = "Row|Reference|CustSupp|Invno|Amount|TrnDate|ApplyDate|Batch" & vbLf
        ' CR77 pays 40 against invoice 500 (IE500). CR78 names invoice 999, which does not exist.
        Assert.Equal("Success", o.UpdateDX(Dx(cols & "1|CR77|C1|500|40|01/01/2024|01/01/2024|3" & vbLf & "2|CR78|C1|999|5|01/01/2024|01/01/2024|3"), "InvPmt", "Reference", 1, "NSW", f))
        Assert.Equal("40|60", Sqlite(f, "VELVATIX.Mdb", "SELECT Paid,UnPaid FROM Pbstrans WHERE ID='IE500'"))
        ' Current and Total fall 100 - 40 = 60 and RecMtd is 40, so CR78's 5 reached neither the
        ' customer nor InvPmt (see below).
        Assert.Equal("60|60|40", Sqlite(f, "VELVATIX.Mdb", "SELECT Current,Total,RecMtd FROM Customer"))
        ' The graph row is filed under year 2024, month 1, taken from the row's dates.
        Assert.Equal("C1|2024|1|40", Sqlite(f, "VELVATIX.Mdb", "SELECT CustCode,Year,Month,RcptVal FROM CustGrph"))
        ' The supplier payment is matched by S1's invoice number INV9, and its ApplyDate lies in
        ' the month before its TrnDate.
        Assert.Equal("Success", o.UpdateDX(Dx(cols & "1|SP12|S1|INV9|30|01/01/2024|01/12/2023|4"), "InvPmt", "Reference", 1, "NSW", f))
        Assert.Equal("30|50", Sqlite(f, "VELVATIX.Mdb", "SELECT Paid,UnPaid FROM Pbstrans WHERE ID='GI600'"))
        ' Current stays 80 and ThirtyDays takes -30, so the payment lands in the ageing bucket for
        ' its earlier ApplyDate; Total falls 80 - 30 = 50.
        Assert.Equal("80|-30|50|30", Sqlite(f, "VELVATIX.Mdb", "SELECT Current,ThirtyDays,Total,PaidMtd FROM Supplier"))
        Assert.Equal("CR77" & vbLf & "SP12", Sqlite(f, "VELVATIX.Mdb", "SELECT Reference FROM InvPmt ORDER BY Reference"))
    End Sub

    <Fact>
    Public Sub StoreSalesReachCustomerAndProductStatistics()
        Dim f = Folder(True)
        Dim o As New Online.Online()
        ' C2 does not exist, so the sale creates it with the row's Name, and the area argument NSW
        ' becomes its Area. SubTotal 50, Profit 20 and UnPaid 55 feed SalValMtd, PftValMtd and
        ' Total.
        Assert.Equal("Success", o.UpdateDX(Dx("Row|ID|TrnType|Source|CustCode|Name|SubTotal|Profit|UnPaid|DueDate" & vbLf & "1|IE900|IE|STAT|C2|New Buyer|50|20|55|15/01/2024"), "Pbstrans", "ID", 1, "NSW", f))
        Assert.Equal("C2|New Buyer|NSW|50|20|55", Sqlite(f, "VELVATIX.Mdb", "SELECT CustCode,Name,Area,SalValMtd,PftValMtd,Total FROM Customer WHERE CustCode='C2'"))
        Assert.Equal("C2|2024|1|50", Sqlite(f, "VELVATIX.Mdb", "SELECT CustCode,Year,Month,SalesVal FROM CustGrph"))
        ' The posted row's Source is rewritten from STAT to the store's area, NSW.
        Assert.Equal("IE900|NSW|NSW", Sqlite(f, "VELVATIX.Mdb", "SELECT ID,Source,Area FROM Pbstrans WHERE ID='IE900'"))
        ' Stock lines are keyed by IDLine, with the key column index 2. The line sells 2 of A1
        ' with a Nett of 30 that includes 3 of tax.
        Assert.Equal("Success", o.UpdateDX(Dx("Row|ID|Lne|TrnType|Source|PartsLabour|Part|Supp|Nett|SalesTax|DueDate" & vbLf & "1|IE900|1|IE|STAT|P|A1|2|30|3|15/01/2024"), "Stktrans", "IDLine", 2, "NSW", f))
        ' The NSW row drops 5 - 2 = 3, and sales value is Nett less tax, 30 - 3 = 27.
        Assert.Equal("A1|NSW|3.0|27", Sqlite(f, "VELVATIX.Mdb", "SELECT Part,Area,InStkQty,SalValMtd FROM ProdCsgn WHERE Area='NSW'"))
        ' Product also drops by the 2 sold, 20 - 2 = 18, and takes the same 27.
        Assert.Equal("18.0|27", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty,SalValMtd FROM Product"))
    End Sub

    <Fact>
    Public Sub StoreGoodsInReachSupplierAndProductStatistics()
        Dim f = Folder(True)
        Dim o As New Online.Online()
        ' GI700 has a blank Name, so S1 keeps "Supplies". GI701 is for unknown S2, which is
        ' created as "Parts Co".
        Assert.Equal("Success", o.UpdateDX(Dx("Row|ID|TrnType|Source|SuppCode|Name|SubTotal|UnPaid|DueDate" & vbLf & "1|GI700|GI|STAT|S1||40|44|15/01/2024" & vbLf & "2|GI701|GI|STAT|S2|Parts Co|10|11|15/01/2024"), "Pbstrans", "ID", 1, "NSW", f))
        ' PurValMtd takes SubTotal, and Total adds UnPaid: S1 80 + 44 = 124, and S2 11.
        Assert.Equal("S1|Supplies|40|124" & vbLf & "S2|Parts Co|10|11", Sqlite(f, "VELVATIX.Mdb", "SELECT SuppCode,Name,PurValMtd,Total FROM Supplier ORDER BY SuppCode"))
        Assert.Equal("S1|2024|1|40" & vbLf & "S2|2024|1|10", Sqlite(f, "VELVATIX.Mdb", "SELECT SuppCode,Year,Month,PurchVal FROM SuppGrph ORDER BY SuppCode"))
        Assert.Equal("Success", o.UpdateDX(Dx("Row|ID|Lne|TrnType|Source|PartsLabour|Part|Supp|Nett|Cost|Price|DueDate" & vbLf & "1|GI700|1|GI|STAT|P|A1|4|40|10|10|15/01/2024"), "Stktrans", "IDLine", 2, "NSW", f))
        Assert.Equal("9.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty FROM ProdCsgn WHERE Area='NSW'"))
        ' Receiving 4 at cost 10 gives 20 + 4 = 24 in stock, and AveCost (20*5 + 4*10) / 24 = 140
        ' / 24 = 5.8333.
        Assert.Equal("24.0|40|5.8333", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty,PurValMtd,printf('%.4f',AveCost) FROM Product"))
    End Sub

    <Fact>
    Public Sub StoreTransfersAndStocktakesMoveAreaStock()
        Dim f = Folder(True)
        Dim o As New Online.Online()
        Const cols As String = "Row|ID|Lne|TrnType|Source|PartsLabour|Part|Supp|FromArea|ToArea" & vbLf
        ' A CG transfer of 2 moves stock between area rows, NSW 5 to 3 and WH1 15 to 17; Product's
        ' total is not affected (19 below is 20 - 1).
        Assert.Equal("Success", o.UpdateDX(Dx(cols & "1|CG1|1|CG|STAT|P|A1|2|NSW|WH1"), "Stktrans", "IDLine", 2, "NSW", f))
        Assert.Equal("NSW|3.0" & vbLf & "WH1|17.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Area,InStkQty FROM ProdCsgn ORDER BY Area"))
        ' An ST line with no areas applies to the store's area NSW: 3 - 1 = 2 there, and Product
        ' 20 - 1 = 19.
        Assert.Equal("Success", o.UpdateDX(Dx(cols & "1|ST1|1|ST|STAT|P|A1|-1||"), "Stktrans", "IDLine", 2, "NSW", f))
        Assert.Equal("NSW|2.0" & vbLf & "WH1|17.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Area,InStkQty FROM ProdCsgn ORDER BY Area"))
        Assert.Equal("19.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty FROM Product"))
    End Sub

    <Fact>
    Public Sub StoreKitSaleUsesComponentsWithAutoKit()
        Dim f = Folder(True)
        ' AutoKit is on, and kit K1 is made of 2 of A1.
        Sqlite(f, "VELVATIX.Mdb", "UPDATE Info SET AutoKit=-1;INSERT INTO Product(Part,Descr) VALUES('K1','Kit');INSERT INTO Kit VALUES('K1','A1',2);")
        Assert.Equal("Success", New Online.Online().UpdateDX(Dx("Row|ID|Lne|TrnType|Source|PartsLabour|Part|Supp" & vbLf & "1|IE901|1|IE|SHOP|P|K1|3"), "Stktrans", "IDLine", 2, "NSW", f))
        ' Selling 3 kits uses 3 * 2 = 6 of A1, which takes NSW from 5 to -1; area stock is allowed
        ' to go negative.
        Assert.Equal("-1.0|6.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty,UseQtyMtd FROM ProdCsgn WHERE Part='A1' AND Area='NSW'"))
        ' Product drops 20 - 6 = 14 and records the same 6 as used.
        Assert.Equal("14.0|6.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty,UseQtyMtd FROM Product WHERE Part='A1'"))
    End Sub

End Class

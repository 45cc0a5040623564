Imports Xunit

' PDA stocktake and locations (GetPDAStocktake, location stocktakes, UpdatePDAStocktake, UpdateProdLcnDX), called as the web service calls them.
Public Class StocktakeTests

    ''' <summary>
    ''' The consignment warehouse is WH1 and the date is fixed, so stamped dates are predictable.
    ''' SyncLocationQty is set true (-1). P1 holds 10 in Product, 7 in the WH1 row and 3 in the NSW
    ''' row, and NSW is listed in CsgnArea so it counts as a valid area.
    ''' </summary>
    Private Shared Function Folder() As String
        Dim f = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb", "UPDATE Info SET CsgnWH='WH1',VelvatixDate='2024-03-01 00:00:00';UPDATE BusInfo SET SyncLocationQty=-1;" &
               "INSERT INTO Product(UID,Part,Descr,InStkQty,MinLvlQty,MaxLvlQty,Location,AveCost,Price1) VALUES(1,'P1','Widget',10,2,20,'A1',4.5,10);" &
               "INSERT INTO ProdCsgn(Part,Area,InStkQty) VALUES('P1','WH1',7);INSERT INTO ProdCsgn(Part,Area,InStkQty) VALUES('P1','NSW',3);INSERT INTO CsgnArea(Area) VALUES('NSW');")
        Return f
    End Function

    <Fact>
    Public Sub F11CountsSetTheAreaRow()
        Dim f = Folder()
        ' UpdateF11 writes the counted Qty, Min and Max into the P1 row of the area passed in,
        ' NSW, and leaves the WH1 row alone.
        Assert.Equal("Success", New Online.Online().UpdateF11(Dx("Row|Part|Qty|Min|Max" & vbLf & "1|P1|12|2|20"), "NSW", f))
        Assert.Equal("12.0|2.0|20.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty,MinLvlQty,MaxLvlQty FROM ProdCsgn WHERE Area='NSW'"))
        ' LastModified takes Info.VelvatixDate rather than the clock, which is why an exact value
        ' can be asserted.
        Assert.Equal("2024-03-01 00:00:00", Sqlite(f, "VELVATIX.Mdb", "SELECT LastModified FROM Product"))
    End Sub

    <Fact>
    Public Sub PdaStocktakeReadsAndCountsTheArea()
        Dim f = Folder()
        Dim o As New Online.Online()
        Const sql As String = "Select UID, Part, Descr, Location, InStkQty, MinLvlQty, MaxLvlQty from Product"
        Dim ds = o.GetPDAStocktake(sql, f, 50, "NSW")
        ' With area NSW the InStkQty returned is the NSW area's 3, not the 10 held in Product.
        Assert.Equal("P1|3", ds.Tables("Product").Rows(0)("Part") & "|" & ds.Tables("Product").Rows(0)("InStkQty"))
        ' ZZ is not in CsgnArea, so the call returns a DataSet named InvalidArea instead of
        ' failing.
        Assert.Equal("InvalidArea", o.GetPDAStocktake(sql, f, 50, "ZZ").DataSetName)
        ' The XML uses braces in place of angle brackets and holds two rows for the same P1, both
        ' counting 8, so the second row meets stock the first has already set.
        Dim xml = "{NewDataSet}{T}{UID}1{/UID}{Part}P1{/Part}{InStkQty}8{/InStkQty}{MinLvlQty}2{/MinLvlQty}{MaxLvlQty}20{/MaxLvlQty}{Location}A1{/Location}{/T}{T}{UID}1{/UID}{Part}P1{/Part}{InStkQty}8{/InStkQty}{/T}{/NewDataSet}"
        Assert.Equal("Success", o.UpdatePDAStocktake(xml, f, "", False))
        Assert.Equal("8.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty FROM Product"))
        ' Each row posts an ST transaction for the difference from current stock: the first is 8 -
        ' 10 = -2, and the second is 0 because stock is already 8; WHQty carries the new count.
        Assert.Equal("ST|P1|-2.0|8.0|PDA" & vbLf & "ST|P1|0.0|8.0|PDA", Sqlite(f, "VELVATIX.Mdb", "SELECT TrnType,Part,Supp,WHQty,EnteredFrom FROM Stktrans"))
        Assert.Equal("Success", o.UpdatePDAStocktake(xml.Replace("{InStkQty}8", "{InStkQty}4"), f, "NSW", True))
        ' The expected values follow from each row adding its count of 4 to the NSW row (3 + 4 + 4
        ' = 11), and from Product then equalling the area total, WH1 7 + NSW 11 = 18.
        Assert.Equal("11.0|18.0", Sqlite(f, "VELVATIX.Mdb", "SELECT (SELECT InStkQty FROM ProdCsgn WHERE Area='NSW'),InStkQty FROM Product"))
    End Sub

    <Fact>
    Public Sub LocationStocktakeCountsTheBin()
        Dim f = Folder()
        Dim o As New Online.Online()
        ' The row with UID 1 updates the existing P1, while UID 0 makes P2 a new product, shown by
        ' P2 appearing in Product below.
        Dim xml = "{NewDataSet}{T}{UID}1{/UID}{Part}P1{/Part}{InStkQty}4{/InStkQty}{Descr}Gizmo{/Descr}{Markup}4.5{/Markup}{/T}{T}{UID}0{/UID}{Part}P2{/Part}{InStkQty}3{/InStkQty}{Descr}Gadget{/Descr}{/T}{/NewDataSet}"
        Assert.Equal("Success", o.UpdateLocationStocktake(xml, "Product", f, "BIN1"))
        Assert.Equal("P1|Gizmo|2024-03-01 00:00:00" & vbLf & "P2|Gadget|2024-03-01 00:00:00", Sqlite(f, "VELVATIX.Mdb", "SELECT Part,Descr,STUpdated FROM Product ORDER BY Part"))
        ' Bin counts go to ProdLcn with the location BIN1 and an empty consignment area, one row
        ' per part.
        Assert.Equal("P1||BIN1|4.0" & vbLf & "P2||BIN1|3.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Part,CsgnArea,Location,InStkQty FROM ProdLcn ORDER BY Part"))
        ' Reading back by bin gives the bin's count of 4 for P1 rather than Product's stock, and
        ' Markup as it was sent.
        Dim ans = o.GetLocationStocktake("Select UID, Part, InStkQty, Markup from Product where Part='P1'", "Product", f, "BIN1", 10)
        Assert.Contains("<InStkQty>4</InStkQty>", ans)
        Assert.Contains("<Markup>4.5</Markup>", ans)
    End Sub

    <Fact>
    Public Sub LocationMoveKeepsProductStockInStep()
        Dim f = Folder()
        Dim o As New Online.Online()
        ' UpdateProdLcnDX takes the database file path itself rather than the folder.
        Dim db = f & "\VELVATIX.Mdb"
        ' Putting 5 in bin B1, with an empty previous location and a previous quantity of 0, makes
        ' the bins the whole stock. Product therefore drops from 10 to 5, and an ST transaction of
        ' -5 records the change.
        Assert.Equal("Success", o.UpdateProdLcnDX(db, Dx("Row|Loc|Qty|PLoc|PQty" & vbLf & "1|B1|5||0"), "P1", "", "", "", ""))
        Assert.Equal("P1||B1|5.0", Sqlite(f, "VELVATIX.Mdb", "SELECT Part,IFNULL(CsgnArea,''),Location,InStkQty FROM ProdLcn"))
        Assert.Equal("5.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty FROM Product"))
        Assert.Equal("ST|-5.0|5.0", Sqlite(f, "VELVATIX.Mdb", "SELECT TrnType,Supp,WHQty FROM Stktrans"))
        ' An unknown part is reported in the returned string, prefixed "!", and no exception is
        ' thrown.
        Assert.Equal("!Part Not Found :X", o.UpdateProdLcnDX(db, Dx("Row|Loc|Qty|PLoc|PQty" & vbLf & "1|B1|5||0"), "X", "", "", "", ""))
    End Sub

End Class

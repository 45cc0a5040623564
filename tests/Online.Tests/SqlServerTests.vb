Imports Xunit

' The SQL Server queries of the service (GetSQLDS, GetSQLDX, UpdateSQLDS) and GetSCAPartsDX's search of the POS
' SQL Server, against the SQL Server stand-in started in-process over a fresh data folder.
Public Class SqlServerTests

    ''' <summary>
    ''' Start receives 0 here, unlike the fixed 1433 used by the POS search test, and whatever it
    ''' returns goes after the comma, where a SQL Server data source takes its port; the connection
    ''' string therefore points at the server started over this folder.
    ''' </summary>
    Private Shared Function Connection(folder As String) As String
        Return "Data Source=127.0.0.1," & SqlServer.SqlServer.Start(0, folder) & ";Initial Catalog=VELVATIX;User ID=sa;Password=x;"
    End Function

    <Fact>
    Public Sub QueriesGiveDataSetAndDx()
        Dim f As String = NewDataFolder()
        ' P2 is inserted before P1, so the P1|P2 order checked below comes from the query's Order
        ' by and not from insertion order.
        Sqlite(f, "VELVATIX.Mdb", "INSERT INTO Product (Part, Descr, InStkQty) VALUES ('P2','Gadget',4),('P1','Widget',10);")
        Dim con As String = Connection(f)
        Dim ds As Data.DataSet = New Online.Online().GetSQLDS("Select Part, InStkQty from Product Order by Part", con)
        Assert.Equal("P1|P2", String.Join("|", ds.Tables("Items").Rows.Cast(Of Data.DataRow).Select(Function(r) r("Part"))))
        ' The dx form puts column names first, then type names, then the data rows, with "~_"
        ' between fields and "~|" between rows; InStkQty, inserted as the integer 10, comes back
        ' as Double.
        Assert.Equal("Part~_InStkQty~|String~_Double~|P1~_10~|P2~_4", New Online.Online().GetSQLDX("Select Part, InStkQty from Product Order by Part", con))
        ' A query on an unknown column does not throw; GetSQLDX returns text starting with "!".
        Assert.StartsWith("!", New Online.Online().GetSQLDX("Select Nothing from Product", con))
    End Sub

    <Fact>
    Public Sub UpdateSqlDsClearsCustomerSales()
        Dim f As String = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb", "INSERT INTO Customer (CustCode, SalValMtd, PftValMtd, SalValYtd) VALUES ('C1',50,10,70),('C2',20,5,30);")
        Dim result As String = New Online.Online().UpdateSQLDS("", Connection(f))
        ' Rows= 2 counts both seeded customers, and ms= is an elapsed time, matched with \d+
        ' because it varies between runs.
        Assert.Matches("^Success ms=\d+ Rows= 2$", result)
        ' Month-to-date sales and profit are zeroed while year-to-date is kept, e.g. C1 goes from
        ' 50|10|70 to 0|0|70.
        Assert.Equal("0|0|70" & vbLf & "0|0|30", Sqlite(f, "VELVATIX.Mdb", "SELECT SalValMtd, PftValMtd, SalValYtd FROM Customer ORDER BY CustCode;"))
    End Sub

    <Fact>
    Public Sub ScaPartsSearchPosServerThenPricing()
        ' The folder path now holds an apostrophe and a semicolon, so GetSCAPartsDX must quote it
        ' when it puts the path in a connection string.
        Dim f As String = Renamed(NewDataFolder())
        Sqlite(f, "store.Mdb",
            "INSERT INTO R1POS_PRODUCT_DETAILS VALUES ('100','AB1','Brake pad','BOSCH'),('101','AB12','Brake disc','BOSCH'),('102','AB1X','Brake kit','TRW'),('103','CD1','Clutch','LUK');" &
            "INSERT INTO R1POS_INVENTORY_DETAILS VALUES ('100',5,2),('101',1,0),('102',3,1),('103',9,9);" &
            "INSERT INTO R1POS_PRICING_DETAILS VALUES ('100',19.5),('101',40),('102',55),('103',99);")
        Sqlite(f, "Pricing.mdb", "INSERT INTO Pricing (Part, ""Desc"", Brand, Supplier, RefPrice, Price, SPCode, BarCode) VALUES ('AB1-T','Brake pad trade','BR','SUP',25,20,'SP1','9300'),('AB1-U','Other brand','XX','SUP',1,1,'SP2','9301');")
        SqlServer.SqlServer.Start(1433, f)
        ' The first field of the header is the row count, 3. AB1 and AB1X come from the POS
        ' tables, with Brand shown as SCA, the POS brand under Supplier, the price to two
        ' decimals, the POS id under OEM, and the two inventory figures reversed (5,2 becomes 2
        ' then 5). AB12 and CD1 are absent. AB1-T comes from Pricing with RefPrice as Price and
        ' Price as Cost, and AB1-U is dropped because its brand is not BR.
        Assert.Equal("3~_Part~_Desc~_Brand~_Supplier~_Price~_Cost~_OEM~_BarCode~_Status~|" &
                     "1~_AB1~_Brake pad~_SCA~_BOSCH~_19.50~_ ~_100~_2~_5~|" &
                     "2~_AB1X~_Brake kit~_SCA~_TRW~_55.00~_ ~_102~_1~_3~|" &
                     "3~_AB1-T~_Brake pad trade~_BR~_SUP~_25.00~_20.00~_SP1~_9300~_ ",
                     New Online.Online().GetSCAPartsDX("AB1", "", "BR", f.Replace("/", "\"), "127.0.0.1", 10))
    End Sub

End Class

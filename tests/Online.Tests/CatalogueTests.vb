Imports System.IO
Imports Xunit

' The generic OleDb / SQL CE queries (GetCDX both ways, GetCDS, GetCData, UpdateCDX), the parts
' catalogues (GetCatalogListDX, GetCatalogs) and the reference-part search (GetRefPartsSQLDX), called as the service does.
Public Class CatalogueTests

    ' The service's folder, joined as the code joins it (under the test runner it has no trailing slash)
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    ' A data folder as the service is given it: a path with backslashes (no drive letter)
    Private Shared Function Loc(folder As String) As String
        Return folder.Replace("/", "\")
    End Function

    Private Shared Function Products() As String
        Dim f = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb", "INSERT INTO Product (Part, Descr, Price1) VALUES ('A1','Widget',10),('B2','Big_Gear|^',12),('C3','Crate',20);")
        Return f
    End Function

    Private Const RefParts As String = "INSERT INTO RefPart (Part, CompressedPart, [Desc], Brand, MfgCode, PriceA, PriceB, PriceC, PriceD, Cost, BarCode, OEM, Status, PackSize) VALUES " &
        "('A1','A1','Widget','BR','M1',10,9,8,7,5,'9300000000011','',  'S','6'), ('A10','A10','Ten','BR','M1',1,1,1,1,1,'','','',''), " &
        "('A-1B','A1B','Bolt','XY','M2',2.5,2,2,2,1.25,'','OE1',NULL,'1'), ('B7','B7','Other','BR','M1',1,1,1,1,1,'','','','');"

    <Fact>
    Public Sub GetCDXWithoutIniAsksJet()
        Dim f = Products()
        ' ^ stands for & and ` for < in the SQL; _ | ^ in the data go out as ~ : &; cell 0 is the count of CountSQL
        Assert.Equal(Dx("3|Part|Descr" & vbLf & "3|A1|Widget" & vbLf & "3|B2|Big~Gear:&"),
                     New Global.Online.Online().GetCDX("Select Part,Descr from Product where Price1 ` 15 and Descr like '*' order by Part", "Select Count(*) from Product", Loc(f), "VELVATIX.Mdb"))
        Assert.StartsWith("!", New Global.Online.Online().GetCDX("Select Part from Product", "", Loc(f), "Nothing.mdb"))
    End Sub

    <Fact>
    Public Sub GetCDXWithIniCAsksSqlCompact()
        Dim f = Renamed(NewDataFolder()), ini = Bin & "PeachWebServer.ini"
        Sqlite(f, "velvatix.sdf", RefParts)
        File.WriteAllText(ini, "compact" & vbCrLf)
        Try
            ' the SQL is lowercased (names come back as the engine gives them), its Jet LIKE and TOP made SQL CE's,
            ' the db's .mdb read as .sdf; the count's own column is not left in front of the rows
            Assert.Equal(Dx("4|Part|Desc" & vbLf & "4|A1|Widget"),
                         New Global.Online.Online().GetCDX("Select Top 1 Part,[Desc] from RefPart where Part like 'A1*' order by Part", "Select Count(*) from RefPart", Loc(f), "VELVATIX.Mdb"), ignoreCase:=True)
        Finally
            File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub GetCDSFillsTheTableAndNamesTheErrorInTheDataSet()
        Dim f = Renamed(Products())
        Dim ds = New Global.Online.Online().GetCDS("Select Part,Price1 from Product order by Part", "Product", Loc(f), "VELVATIX.Mdb")
        Assert.Equal("A1 10|B2 12|C3 20", String.Join("|", ds.Tables("Product").Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1))))
        ds = New Global.Online.Online().GetCDS("Select Nope from Product", "Product", Loc(f), "VELVATIX.Mdb")
        Assert.Equal(0, ds.Tables.Count)
        Assert.NotEqual("NewDataSet", ds.DataSetName)
    End Sub

    <Fact>
    Public Sub UpdateCDXRunsTheUpdate()
        Dim f = Renamed(Products())
        Assert.Equal("Success", New Global.Online.Online().UpdateCDX("Update Product set Location='B1', Descr='Nuts ^ Bolts' where Part='A1'", Loc(f), "VELVATIX.Mdb"))
        Assert.Equal("B1|Nuts & Bolts" & vbLf & "|Crate", Sqlite(f, "VELVATIX.Mdb", "SELECT Location, Descr FROM Product WHERE Part IN ('A1','C3') ORDER BY Part;"))
        Assert.StartsWith("!", New Global.Online.Online().UpdateCDX("Update Nope set X=1", Loc(f), "VELVATIX.Mdb"))
    End Sub

    ' A catalogue folder: icat.mdb lists the catalogues, each <Catalog>.mdb holds its Items
    Private Shared Function Catalogues() As String
        Dim f = Path.Combine(Path.GetTempPath(), "catalogues-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(f)
        Sqlite(f, "icat.mdb", "CREATE TABLE Catalogs (Catalog TEXT, Lines INTEGER); INSERT INTO Catalogs VALUES ('Cat1',99),('Cat2',5),('Cat1+Cat2',7);")
        Sqlite(f, "Cat1.mdb", "CREATE TABLE Items (Make TEXT, Model TEXT, Part TEXT); INSERT INTO Items VALUES ('FORD','FALCON','F1'),('FORD','FALCON',NULL),('FORD','FOCUS','F3');")
        Return f
    End Function

    <Fact>
    Public Sub GetCDataBlanksNullsAndPutsTheCountInMake()
        Dim f = Renamed(Catalogues())
        Dim ds = New Global.Online.Online().GetCData("Select Make,Model,Part from Items where Model='FALCON' order by Part", "Select Count(*) from Items", "Items", "Cat1.mdb", Loc(f))
        Assert.Equal(" 3,FALCON, |FORD,FALCON,F1", String.Join("|", ds.Tables("Items").Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray))))
    End Sub

    <Fact>
    Public Sub GetCatalogListDXListsTheCatalogues()
        Dim f = Catalogues()
        Assert.Equal(Dx("1|Catalog|Lines" & vbLf & "1|Cat1|" & New FileInfo(Path.Combine(f, "Cat1.mdb")).Length),
                     New Global.Online.Online().GetCatalogListDX(Loc(f)))
    End Sub

    <Fact>
    Public Sub GetCatalogsCountsTheMakeAndModelInEachCatalogue()
        Dim f = Renamed(Catalogues())
        ' a catalogue with no .mdb, or a joined one (+), counts 0
        Assert.Equal(Dx("3|Catalog|Lines" & vbLf & "3|Cat1|2" & vbLf & "3|Cat1+Cat2|0" & vbLf & "3|Cat2|0"),
                     New Global.Online.Online().GetCatalogs("Select Catalog,Lines from Catalogs order by Catalog", "", Loc(f), "icat.mdb", "FORD", "FALCON"))
    End Sub

    <Fact>
    Public Sub GetRefPartsSQLDXSearchesAppDataVelvatixSdf()
        Dim appData = Bin & "App_Data"
        Directory.CreateDirectory(appData)
        Sqlite(appData, "velvatix.sdf", File.ReadAllText(Path.Combine(Root, "002_TalviTo", "src", "Schema", "velvatix.sdf.sql")) & RefParts)
        Try
            Dim head = "RecordCount|Part|Desc|Brand|Supplier|Price|Cost|OEM|BarCode|Status|PackSize|Price1|Price2|Price3|Price4|"
            Dim a1 = "|A1|Widget|BR|M1|10.00|5.00||9300000000011|S|6|10.00|9.00|8.00|7.00|"
            Dim a1b = "|A-1B|Bolt|XY|M2|2.50|1.25|OE1||REF|1|2.50|2.00|2.00|2.00|"
            ' a search ending in a digit skips parts that go on with a digit (A10, A-1B); the compressed part is searched too
            Assert.Equal(Dx(head & vbLf & "1" & a1), New Global.Online.Online().GetRefPartsSQLDX("a1", "", "", "", 10, ""))
            Assert.Equal(Dx(head & vbLf & "1" & a1b), New Global.Online.Online().GetRefPartsSQLDX("A1B", "", "", "", 10, ""))
            ' a brand narrows the search; a brand with no part falls back to the part alone, by brand then part, up to MaxRecs
            Assert.Equal(Dx(head & vbLf & "1" & a1b), New Global.Online.Online().GetRefPartsSQLDX("A", "", "XY", "", 10, ""))
            Assert.Equal(Dx(head & vbLf & "1" & a1 & vbLf & "2|A10|Ten|BR|M1|1.00|1.00|||REF||1.00|1.00|1.00|1.00|"),
                         New Global.Online.Online().GetRefPartsSQLDX("A", "", "ZZ", "", 2, ""))
            ' a data folder named by the caller, with an apostrophe and a semicolon in its name
            Dim f = Renamed(NewDataFolder())
            Sqlite(f, "velvatix.sdf", RefParts)
            Assert.Equal(Dx(head & vbLf & "1" & a1), New Global.Online.Online().GetRefPartsSQLDX("a1", "", "", Loc(f), 10, ""))
        Finally
            Directory.Delete(appData, True)
        End Try
    End Sub

End Class

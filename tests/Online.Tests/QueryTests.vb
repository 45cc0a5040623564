Imports System.Data
Imports Xunit

' The query methods a client calls for text (DX), XML and DataSets, on a fresh data folder.
Public Class QueryTests

    ''' <summary>
    ''' The query orders by Part so that A1 always comes before B2 in the expected text.
    ''' </summary>
    Private Const Sql As String = "Select Part,Price1 from Product order by Part"

    Private Shared Function Seed() As String
        Dim d = NewDataFolder()
        ' B2's Gad_get exercises underscore handling, and Fixprice -1 and 0 exercise Booleans.
        ' A1's ProdCsgn row, with a blank Area, holds 7 against Product's 20. Invoice IE200 in
        ' Pbstrans and Stktrans is there for GetIDX.
        Sqlite(d, "VELVATIX.Mdb",
            "insert into Product(UID,Part,Descr,Price1,InStkQty,Fixprice,LastModified) values(1,'A1','Widget',10.5,20,-1,'2024-03-05 00:00:00'),(2,'B2','Gad_get',20,3,0,null);" &
            "insert into ProdCsgn(Part,Area,InStkQty) values('A1','',7);" &
            "insert into Pbstrans(UID,ID,CustCode,Name,SubTotal) values(1,'IE200','C1','Cust',30);" &
            "insert into Stktrans(UID,ID,Part,[Desc],Ord,Supp,Price) values(5,'IE200','A1','Widget',2,2,10);")
        Return d
    End Function

    <Fact>
    Public Sub FieldsDXGivesNamesTypesAndSizes()
        ' The first row is the column count followed by the names; the second and third rows give
        ' one number per column.
        Assert.Equal(Dx("2|Part|Price1" & vbLf & "2|10|5" & vbLf & "2|20|8"), New Global.Online.Online().GetFieldsDX(Sql, Seed(), "VELVATIX.Mdb"))
    End Sub

    <Fact>
    Public Sub DSXGivesNamesTypesAndNumberedRows()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        ' The count 2 leads the second row, and each data row starts with its 1-based row number.
        Assert.Equal(Dx("RecordCount|Part|Price1" & vbLf & "2|10|5" & vbLf & "1|A1|10.5" & vbLf & "2|B2|20"), o.GetDSX(Sql, d, "VELVATIX.Mdb"))
        ' An empty result is a message starting with "!", not a header with no rows.
        Assert.Equal("!Not Found...", o.GetDSX("Select Part from Product where Part='ZZ'", d, "VELVATIX.Mdb"))
    End Sub

    ' Booleans as -1/0, dates dd/MM/yy, "_" in text made "-", and PicYN when the first column is Part.
    <Fact>
    Public Sub PDXGivesPdaRows()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        ' PicYN is added as the last name because Part is the first column, and each row gets N.
        Assert.Equal(Dx("2|Part|Descr|PicYN" & vbLf & "1|A1|Widget|N" & vbLf & "2|B2|Gad-get|N"), o.GetPDX("Select Part,Descr from Product order by Part", d, "VELVATIX.Mdb"))
        ' Without Part first, the header ends in an empty cell. Fixprice -1 stays -1, the date
        ' becomes 05/03/24 and a null date is empty.
        Assert.Equal(Dx("2|Fixprice|LastModified|" & vbLf & "1|-1|05/03/24|" & vbLf & "2|0||"), o.GetPDX("Select Fixprice,LastModified from Product order by Part", d, "VELVATIX.Mdb"))
    End Sub

    ' InStkQty is the warehouse's (Info.CsgnWH) stock, Doubles whole numbers, Currency two decimals, dates dd/MM/yyyy.
    <Fact>
    Public Sub LDXGivesWarehouseStock()
        ' The answer ends in a space after the rows. A1's stock is 7 from its ProdCsgn row rather
        ' than Product's 20, and B2, with no such row, shows 0 rather than 3.
        Assert.Equal(Dx("2|Part|InStkQty|Price1|LastModified" & vbLf & "1|A1|7|10.50|05/03/2024" & vbLf & "2|B2|0|20.00|") & " ",
                     New Global.Online.Online().GetLDX("Select Part,InStkQty,Price1,LastModified from Product order by Part", Seed(), "VELVATIX.Mdb"))
    End Sub

    ' GetF11 and receivedx give names then values, each row ending in an empty cell; receivedx (and
    ' receiverefdx, on PBSREF.Mdb) change "_" and "|" in values. The count takes the first name's place.
    <Fact>
    Public Sub F11AndReceiveDXGiveRows()
        Dim d = Seed()
        Sqlite(d, "PBSREF.Mdb", "insert into RefPart(Part,[Desc]) values('R_1','x|y');")
        Dim o As New Global.Online.Online()
        Dim q = "Select Part,Descr from Product order by Part"
        ' With True, the row count 2 replaces the first name Part; GetF11 leaves Gad_get as it is.
        Assert.Equal(Dx("2|Descr|" & vbLf & "A1|Widget|" & vbLf & "B2|Gad_get|"), o.GetF11(q, d, True))
        ' With False, receivedx keeps Part as the first name.
        Assert.Equal(Dx("Part|Descr|" & vbLf & "A1|Widget|" & vbLf & "B2|Gad-get|"), o.receivedx(q, d, False))
        ' Changing "|" to ":" keeps a cell from splitting the row, and R_1 comes back as R-1.
        Assert.Equal(Dx("Part|Desc|" & vbLf & "R-1|x:y|"), o.receiverefdx("Select Part,[Desc] from RefPart", d, False))
        ' An empty result gives an empty string, not a "!" message.
        Assert.Equal("", o.GetF11("Select Part from Product where Part='ZZ'", d, False))
    End Sub

    ' A WHERE over 200 characters and no ORDER BY: the count query keeps all of it.
    <Fact>
    Public Sub LongWhereIsCountedWhole()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        ' Twenty copies of Part='A1' joined by " or " make a WHERE of 20 × 9 + 19 × 4 = 256
        ' characters.
        Dim q = "Select Part from Product where " & String.Join(" or ", Enumerable.Repeat("Part='A1'", 20))
        ' The count row says 1 for the single matching product, which shows the count query kept
        ' the whole WHERE.
        Assert.Equal(Dx("RecordCount|Part" & vbLf & "1|10" & vbLf & "1|A1"), o.GetDSX(q, d, "VELVATIX.Mdb"))
        Assert.Equal(Dx("1|" & vbLf & "A1|"), o.GetF11(q, d, True))
        ' Every other method must answer without "!", which marks an error; receiverefdx runs the
        ' RefPart form of the query against PBSREF.Mdb.
        Assert.All({o.GetPDX(q, d, "VELVATIX.Mdb"), o.GetLDX(q, d, "VELVATIX.Mdb"), o.GetFieldsDX(q, d, "VELVATIX.Mdb"), o.receivedx(q, d, True), o.receiverefdx(q.Replace("Product", "RefPart"), d, True),
                    o.GetXMLData(q, d, "VELVATIX.Mdb"), New Global.Online.PeachData().GetXMLData(q, d, "VELVATIX.Mdb")}, Sub(a) Assert.DoesNotContain("!", a))
    End Sub

    <Fact>
    Public Sub IDXGivesHeaderAndLines()
        ' The header part and the line part of the answer are separated by "~~".
        Dim ans = New Global.Online.Online().GetIDX("IE200", Seed(), "VELVATIX.Mdb").Split({"~~"}, StringSplitOptions.None)
        ' Header fields are separated by "~|" and values inside one field by "~_"; only the first
        ' 14 characters of the second field are checked.
        Assert.Equal("1~_1~_IE200~_ ", ans(0).Split({"~|"}, StringSplitOptions.None)(1).Substring(0, 14))
        ' The line part is plain text in rows: blank text comes back as a single space and zero
        ' currency as .00. Price 10 appears as 10.00, and UID 5 is the Stktrans row's key.
        Assert.Equal(Dx("1|Part|AltPart|Desc|InStkQty|Ord|Supp|RefPrice|Disc|Price|Nett|UID|Status|Cost" & vbLf & "1|A1| |Widget|0|2|2|.00| |10.00|.00|5| |.00"), ans(1))
    End Sub

    ' Online's GetXMLData and the PeachData service's give the same XML; Currency has two decimals.
    <Fact>
    Public Sub XMLDataFromBothServices()
        Dim d = Seed()
        Dim xml = "<Data><Record><Part>A1</Part><Price1>10.50</Price1></Record><Record><Part>B2</Part><Price1>20.00</Price1></Record></Data>"
        ' Each record is a Record element under Data, with one child element per column, named
        ' after that column.
        Assert.Equal(xml, New Global.Online.Online().GetXMLData(Sql, d, "VELVATIX.Mdb"))
        Assert.Equal(xml, New Global.Online.PeachData().GetXMLData(Sql, d, "VELVATIX.Mdb"))
        ' A database file that does not exist gives a message starting with "!" rather than XML.
        Assert.StartsWith("!", New Global.Online.PeachData().GetXMLData(Sql, d, "Nothing.Mdb"))
        ' The ampersand has to reach the client escaped, so that the XML parses and its text reads
        ' back unchanged from both services.
        Sqlite(d, "VELVATIX.Mdb", "update Product set Descr='Nuts & Bolts' where Part='A1';")
        Dim q = "Select Descr from Product where Part='A1'"
        For Each x In {New Global.Online.Online().GetXMLData(q, d, "VELVATIX.Mdb"), New Global.Online.PeachData().GetXMLData(q, d, "VELVATIX.Mdb")}
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(x)
            Assert.Equal("Nuts & Bolts", doc.InnerText)
        Next
    End Sub

    ' An invoice line's price keeps its cents; its quantity stays whole.
    <Fact>
    Public Sub XMLDataGivesLinePriceWithCents()
        Dim d = Seed()
        Sqlite(d, "VELVATIX.Mdb", "insert into Stktrans(UID,ID,Part,Ord,Price) values(6,'IE201','B2',3,14.5);")
        Dim q = "Select Ord,Price from Stktrans where ID='IE201'"
        ' Ord 3 shows no decimals, while Price 14.5 shows as 14.50.
        Dim xml = "<Data><Record><Ord>3</Ord><Price>14.50</Price></Record></Data>"
        Assert.Equal(xml, New Global.Online.Online().GetXMLData(q, d, "VELVATIX.Mdb"))
        Assert.Equal(xml, New Global.Online.PeachData().GetXMLData(q, d, "VELVATIX.Mdb"))
    End Sub

    <Fact>
    Public Sub CheckGivesPartsAndCompany()
        Dim ds As New DataSet
        ' The answer is XML text that a DataSet can read back, schema included.
        ds.ReadXml(New IO.StringReader(New Global.Online.Online().CheckVELVATIXDatav30(Seed())))
        Assert.Equal("dsVELVATIX2", ds.DataSetName)
        ' The first Product row pairs the part with a company name that this seed does not insert.
        Assert.Equal({"A1", "Test Company"}, ds.Tables("Product").Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub VELVATIXDataGivesTypedTable()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        ' With 0 and 1 as the last two arguments only one row comes back, although the query
        ' matches two. That row also carries the company name after Part and Price1.
        Dim ds = o.GetVELVATIXData(Sql, "Product", d, 0, 1)
        Assert.Equal("dsVELVATIX2", ds.DataSetName)
        Assert.Equal({"A1", 10.5, "Test Company"}, ds.Tables("Product").Rows.Cast(Of DataRow).Single().ItemArray)
        ' The table takes the name given in the call, here T.
        Assert.Equal("ID", o.GetVELVATIXData("Select ID FROM Pbstrans", "T", d, 1, 5).Tables("T").Columns(0).ColumnName)
        ' A bad column is reported through a DataSetName starting with "!" rather than by an
        ' exception.
        Assert.StartsWith("!", o.GetVELVATIXData("Select Nope from Product", "Product", d, 0, 5).DataSetName)
    End Sub

    <Fact>
    Public Sub PBSSQLGivesDataSet()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        ' GetPBSSQL takes the full file path, not a folder and a file name.
        Dim ds = o.GetPBSSQL("Select Part,InStkQty,Fixprice from Product order by Part", d & "\VELVATIX.Mdb")
        Assert.Equal("dsVELVATIX2", ds.DataSetName)
        ' The table is named Table1; B2's InStkQty comes back as Double 3.0 and Fixprice 0 as
        ' Boolean False.
        Assert.Equal({"B2", 3.0, False}, ds.Tables("Table1").Rows(1).ItemArray)
        Assert.StartsWith("!", o.GetPBSSQL("Select Nope from Product", d & "\VELVATIX.Mdb").DataSetName)
    End Sub

    ' Rows found by the first index (or the second) get every column from the table; others stay.
    <Fact>
    Public Sub XDSFillsRowsFromTheTable()
        Dim ds As New DataSet
        Dim t = ds.Tables.Add("Product")
        t.Columns.Add("UID") : t.Columns.Add("Part") : t.Columns.Add("Descr")
        t.Rows.Add("", "A1", "") : t.Rows.Add("2", "", "") : t.Rows.Add("", "ZZ", "keep")
        ' Part is the first index tried and UID the second.
        ds = New Global.Online.Online().GetXDS(ds, Seed() & "\VELVATIX.Mdb", "Product", "Part", "UID")
        ' The first row is found by Part A1 and the second by UID 2, and each is filled from
        ' Product. ZZ matches nothing and keeps its own Descr, keep.
        Assert.Equal({"1", "A1", "Widget", "2", "B2", "Gad_get", "", "ZZ", "keep"}, t.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))
    End Sub

End Class

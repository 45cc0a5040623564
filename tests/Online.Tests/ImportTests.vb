Imports System.IO
Imports Xunit

' Product imports into RefPart and their progress (ImportProducts, ImportDTSProducts), as the web service calls them.
' Progress.mdb is opened from the application folder, here the test bin folder.
Public Class ImportTests

    ' Made where the code looks: BaseDirectory & "Progress.mdb" (the test host's BaseDirectory has no
    ' trailing separator, the web host's has).
    Private Shared Sub Progress()
        Dim p = AppDomain.CurrentDomain.BaseDirectory & "Progress.mdb"
        File.Delete(p)
        Sqlite(Path.GetDirectoryName(p), Path.GetFileName(p), File.ReadAllText(Path.Combine(Root, "002_TalviTo", "src", "Schema", "Progress.mdb.sql")))
    End Sub

    Private Shared Function ImportFile(f As String, header As String, rows As IEnumerable(Of String)) As String
        Dim p = Path.Combine(f, "import.txt")
        File.WriteAllLines(p, {header}.Concat(rows))
        Return p
    End Function

    <Fact>
    Public Sub ProductsAreImportedWithProgressAndCancel()
        Progress()
        Dim f = NewDataFolder()
        Sqlite(f, "VELVATIXRef.Mdb", "INSERT INTO Category VALUES('GRP1','Sub');INSERT INTO RefPart(OEM,Part,Status) VALUES('9300000000001','OLD','X');")
        Dim o As New Online.Online()
        Dim rows = Enumerable.Range(1, 1000).Select(Function(i) "S|93000000" & (i + 10000).ToString() & "|P" & i & "|Widget|GRP1|ACME|O|1.5|1|MFG|CAT|2.5").ToList()
        rows.Insert(0, "S|9300000000001|P1|Widget|GRP1|ACME|N|1.5|6|MFG|CAT|2.5")
        rows.AddRange({"S|9300000000002|P2|Widget|AAA1|ACME|N|1.5|1|MFG|CAT|2.5", ""})
        Dim fle = ImportFile(f, "MartStatus|OEM|Part|Desc|GroupCode|Brand|status|Cost|Qty|MfgCode|Cat|Price", rows)
        Assert.Equal("Success", o.ImportProducts(f & "\VELVATIXRef.Mdb", fle, False))
        Assert.Equal("P1|STK|1.5|2.5|6|AUTBRA|Sub|CAT", Sqlite(f, "VELVATIXRef.Mdb", "SELECT Part,Status,Cost,PriceA,PackSize,MfgCode,SubCategory,Category FROM RefPart WHERE OEM='9300000000001'"))
        Assert.Equal("1002|1000", Sqlite(f, "VELVATIXRef.Mdb", "SELECT COUNT(*),SUM(Status='ORD') FROM RefPart"))
        Assert.Equal("P2|", Sqlite(f, "VELVATIXRef.Mdb", "SELECT Part,SubCategory FROM RefPart WHERE OEM='9300000000002'"))
        Assert.Equal("1000", o.DisplayProgress("FileUpdate", True))
        Assert.Equal("-1", o.DisplayProgress("FileUpdate", False))
        Assert.Equal("", o.DisplayProgress("Other", False))
        Sqlite(f, "VELVATIXRef.Mdb", "DELETE FROM RefPart")
        Assert.Equal("Success", o.ImportProducts(f & "\VELVATIXRef.Mdb", fle, False))
        Assert.Equal("1000", Sqlite(f, "VELVATIXRef.Mdb", "SELECT COUNT(*) FROM RefPart"))
        Assert.Equal("0", o.DisplayProgress("FileUpdate", False))
    End Sub

    ' Into the database named, in a folder whose path has capitals: kept as it is, or first replaced by the template.
    <Fact>
    Public Sub DtsProductsAreImportedIntoTheDatabaseNamed()
        Dim f = Path.Combine(Path.GetTempPath(), "Data-" & Guid.NewGuid().ToString("N"))
        Directory.Move(NewDataFolder(), f)
        Dim fle = ImportFile(f, "OEM|Part|Desc|Brand|Cost|Price|Valu|Cat|Spare|MfgCode", {"9300000000001|P1|Widget|ACME|1.5|2.5|x|CAT|y|MFG", "123|P2|Short|ACME|1|1|x|CAT|y|MFG"})
        Dim o As New Online.Online()
        For Each createNew In {False, True}
            Sqlite(f, "VELVATIXRef.Mdb", "INSERT INTO RefPart(OEM,Part) VALUES('9300000000009','KEPT');")
            Assert.Equal("Success", o.ImportDTSProducts(f & "\VELVATIXRef.Mdb", fle, createNew))
            Assert.Equal(If(createNew, "", "KEPT" & vbLf) & "P1", Sqlite(f, "VELVATIXRef.Mdb", "SELECT Part FROM RefPart ORDER BY rowid"))
        Next
        Assert.Equal("9300000000001|P1|Widget|ACME|DTS|1.5|2.5|CAT|MFG", Sqlite(f, "VELVATIXRef.Mdb", "SELECT OEM,Part,Desc,Brand,Status,Cost,PriceA,Category,MfgCode FROM RefPart"))
        Dim hdr = "0|Part|BarCode|Desc|Status|Ord|Supp|Price|Disc|Cost|x|y|z"
        Assert.Equal(Dx(hdr & vbLf & "1|P1|9300000000001|Widget|DTS|1|1|2.50||1.50|||"), o.GetProductRefStatus(Dx(hdr & vbLf & "1||9300000000001|||1|1||||||"), "", "", f))
    End Sub

End Class

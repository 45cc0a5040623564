Imports System.Data
Imports System.IO
Imports Xunit

' Single-record edits (UpdateUID, AddCustomer/AddProduct/AddSupplier), DataSet and SQL updates
' (UpdateVELVATIXData, UpdateDS, UpdatePBSSQL) and the CSV export, on a fresh data folder.
Public Class RecordEditTests

    Private Shared Function Seed() As String
        Dim d = NewDataFolder()
        ' Products with UIDs 1 and 2, customer C1 and supplier S1 give the existing codes that the
        ' Add methods must refuse.
        Sqlite(d, "VELVATIX.Mdb", "insert into Product(UID,Part,Descr,Location,Price1) values(1,'A1','Widget','L1',10),(2,'B2','Gadget','L2',20);" &
                                  "insert into Customer(CustCode) values('C1'); insert into Supplier(SuppCode) values('S1');")
        Return d
    End Function

    Private Shared Function Products(d As String) As String
        ' Columns come back joined by "|" and rows by line feeds, which is the form the expected
        ' strings follow.
        Return Sqlite(d, "VELVATIX.Mdb", "select UID,Part,Descr,Location,Price1,Active from Product order by UID;")
    End Function

    ' Text trimmed, a Boolean from "true"/"-1", a number by Val; an unknown UID changes nothing.
    <Fact>
    Public Sub UpdateUIDSetsOneField()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        ' The surrounding spaces are trimmed, so Location reads B7.
        Assert.Equal("Success", o.UpdateUID("1", "VELVATIX.Mdb", "Product", d, "Location", " B7 "))
        Assert.Equal("Success", o.UpdateUID("1", "VELVATIX.Mdb", "Product", d, "Active", "-1"))
        ' Val reads 12.5 from "12.5x" and ignores the trailing text.
        Assert.Equal("Success", o.UpdateUID("2", "VELVATIX.Mdb", "Product", d, "Price1", "12.5x"))
        ' UID 9 matches no row, yet the answer is still Success.
        Assert.Equal("Success", o.UpdateUID("9", "VELVATIX.Mdb", "Product", d, "Location", "Z9"))
        ' An unknown field is the one case here that returns a "!" message.
        Assert.StartsWith("!", o.UpdateUID("1", "VELVATIX.Mdb", "Product", d, "Nope", "1"))
        ' A1 keeps its Price1 and B2 its Location; Active reads 0 where it was never set.
        Assert.Equal("1|A1|Widget|B7|10|-1" & vbLf & "2|B2|Gadget|L2|12.5|0", Products(d))
    End Sub

    <Fact>
    Public Sub AddCodesOnlyOnce()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        ' Each Add returns Success for a new code, and a "!" message naming the kind of code for
        ' one that already exists.
        Assert.Equal("Success", o.AddCustomer("C9", d, "VELVATIX.Mdb"))
        Assert.Equal("!Customer already exists...", o.AddCustomer("C1", d, "VELVATIX.Mdb"))
        Assert.Equal("Success", o.AddProduct("P9", d, "VELVATIX.Mdb"))
        Assert.Equal("!Part Number already exists...", o.AddProduct("A1", d, "VELVATIX.Mdb"))
        Assert.Equal("Success", o.AddSupplier("S9", d, "VELVATIX.Mdb"))
        Assert.Equal("!Supplier Code already exists...", o.AddSupplier("S1", d, "VELVATIX.Mdb"))
        ' The new product P9 takes UID 3, the next after the seeded 1 and 2.
        Assert.Equal("C1" & vbLf & "C9" & vbLf & "3|P9" & vbLf & "S1" & vbLf & "S9",
                     Sqlite(d, "VELVATIX.Mdb", "select CustCode from Customer; select UID,Part from Product where Part='P9'; select SuppCode from Supplier;"))
    End Sub

    ''' <summary>
    ''' Each string array is one row of UID, Descr, Location and Price1, in that order, in a table
    ''' named Product like the database table.
    ''' </summary>
    Private Shared Function Rows(ParamArray r As String()()) As DataSet
        Dim ds As New DataSet
        Dim t = ds.Tables.Add("Product")
        For Each c In {"UID", "Descr", "Location", "Price1"}
            t.Columns.Add(c)
        Next
        For Each x In r
            t.Rows.Add(x)
        Next
        Return ds
    End Function

    ' By UID: edited when found, added when not; blank text Null, text cut to the field's size.
    ' UpdateVELVATIXData leaves a blank number alone, UpdateDS writes Val of it.
    <Fact>
    Public Sub DataSetUpdatesUpsertByUID()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        ' UID 1 has a blank Descr, a blank Price1 and a 12-character Location; UID 0 matches no
        ' product.
        Assert.Equal("Success", o.UpdateVELVATIXData(Rows({"1", "", "ABCDEFGHIJKL", ""}, {"0", "New", "N1", "5"}), d & "\VELVATIX.Mdb"))
        Assert.Equal("Success", o.UpdateDS(Rows({"2", "Gizmo", "", ""}), d & "\VELVATIX.Mdb"))
        ' UID 1's Descr is Null, its Location is cut to 10 characters, and its Price1 stays 10.
        ' UID 0 became a new product with UID 3 and no Part. UID 2 got Gizmo, a Null Location and
        ' Val("") = 0 for Price1.
        Assert.Equal("1|A1||ABCDEFGHIJ|10|0" & vbLf & "2|B2|Gizmo||0|0" & vbLf & "3||New|N1|5|0", Products(d))
    End Sub

    ' A row that fails undoes the rows before it, and the next update still commits.
    <Fact>
    Public Sub DataSetUpdateFailureRollsBack()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        Dim bad = Rows({"1", "Changed", "", ""})
        ' The second row carries only a UID, and the extra Nope column has no field in Product, so
        ' the update cannot complete.
        bad.Tables(0).Rows.Add("2") : bad.Tables(0).Columns.Add("Nope")
        Assert.StartsWith("!", o.UpdateVELVATIXData(bad, d & "\VELVATIX.Mdb"))
        Assert.StartsWith("!", o.UpdateDS(bad, d & "\VELVATIX.Mdb"))
        ' This update still commits, so the failed calls left nothing open; its blank Price1 keeps
        ' 20.
        Assert.Equal("Success", o.UpdateVELVATIXData(Rows({"2", "Gizmo", "L2", ""}), d & "\VELVATIX.Mdb"))
        ' UID 1 still reads Widget, so the change made by the first row was undone.
        Assert.Equal("1|A1|Widget|L1|10|0" & vbLf & "2|B2|Gizmo|L2|20|0", Products(d))
    End Sub

    <Fact>
    Public Sub PBSSQLRunsTheStatement()
        Dim d = Seed()
        Dim o As New Global.Online.Online()
        ' Like 'A*' uses the * wildcard and here matches only A1.
        Assert.Equal("Success", o.UpdatePBSSQL("Update Product Set Location='D4' where Part Like 'A*'", d & "\VELVATIX.Mdb"))
        ' An unknown table gives a "!" message and changes nothing.
        Assert.StartsWith("!", o.UpdatePBSSQL("Update Nope Set x=1", d & "\VELVATIX.Mdb"))
        Assert.Equal("D4" & vbLf & "L2", Sqlite(d, "VELVATIX.Mdb", "select Location from Product order by UID;"))
    End Sub

    ' Every column is written; commas in the data become spaces; AppendYN adds to the file.
    <Fact>
    Public Sub CSVHasEveryColumn()
        Dim d = NewDataFolder()
        Dim o As New Global.Online.Online()
        ' The leading 0 and 1 cells are written as data, and "c,x" is written as "c x" so that it
        ' stays one CSV field.
        Assert.Equal("Success", o.CreateCSV("t.csv", d, Dx("0|a|b" & vbLf & "1|c,x|d"), False))
        ' With True the new row goes after the two already in t.csv.
        Assert.Equal("Success", o.CreateCSV("t.csv", d, Dx("2|e|f"), True))
        Assert.Equal({"0,a,b", "1,c x,d", "2,e,f"}, File.ReadAllLines(Path.Combine(d, "t.csv")))
    End Sub

End Class

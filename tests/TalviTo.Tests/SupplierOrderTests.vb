Imports Xunit

' Supplier order posting (UpdateSupplierOrder), as Online's dxUpdateSO runs it.
Public Class SupplierOrderTests

    Private Const Header As String = "UID|SuppCode|Name|Address3|PackSlip|OrderNo|DueDate|Message|SubTotal|Freight|GST|Total|Status|UserID"
    Private Const Lines As String = "RecordCount|Part|RefPart|Description|Status|Ord|Supp|RefPrice|Disc|Price|Total|UID"

    ''' <summary>
    ''' This helper is typed as UpdateSupplierOrder rather than late-bound. PostingUID lets the edit
    ''' pass 77.
    ''' </summary>
    Private Shared Function Post(folder As String, dx As String, postingUID As Double) As String
        Dim so As New TalviTo.UpdateSupplierOrder
        so.dbLocation = folder
        so.dxTransaction = dx
        so.PostingUID = postingUID
        so.ProcessTransaction()
        Return so.Status
    End Function

    <Fact>
    Public Sub NewOrderThenEdit()
        Dim f As String = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb",
            "UPDATE Info SET OrderNo=100, Recbatchno=41, VelvatixDate='2024-03-15 00:00:00', CsgnWH='WH', CsgnYN=0;" &
            "INSERT INTO Supplier(SuppCode,Name) VALUES('S1','Acme Supplies');" &
            "INSERT INTO Product(Part,TaxCode,AveCost,LastCost,SuppOrdQty,SuppOrdVal) VALUES('A1','G',4,4.5,1,5),('B2','F',8,8,0,0);")
        ' OrderNo 0 asks for a new number. The ^ in Message is stored as &.
        Dim order As String = Dx(Header & vbLf & "0|S1|Acme Supplies|VIC 3999|PS1|0|22/03/2024|Rush^Urgent|40.00|0|3.00|43.00|Open|USR" & vbLf & vbLf &
            Lines & vbLf & "1|A1|W-1|Widget|0|2|2|6||5.00|10.00|0" & vbLf & "2|B2|G-2|Gadget|0|3|3|12||10.00|30.00|0")
        Assert.Equal("Completed...", Post(f, order, 0))
        ' OrderNo goes from 100 to 101 and the batch from 41 to 42.
        Assert.Equal("101|42", Sqlite(f, "VELVATIX.Mdb", "SELECT OrderNo, Recbatchno FROM Info;"))
        ' The lines add onto what was already on order: A1 becomes 1+2=3 and 5+2×5=15, and B2
        ' becomes 0+3=3 and 0+3×10=30.
        Assert.Equal("A1|3.0|15" & vbLf & "B2|3.0|30", Sqlite(f, "VELVATIX.Mdb", "SELECT Part, SuppOrdQty, SuppOrdVal FROM Product ORDER BY Part;"))
        Assert.Equal("S1|101|A1|2.0" & vbLf & "S1|101|B2|3.0", Sqlite(f, "VELVATIX.Mdb", "SELECT SuppCode, OrderNumber, Part, QtyOrdered FROM SOInv ORDER BY Lne;"))
        Assert.Equal("SO101|SO|43|Rush&Urgent", Sqlite(f, "PBO.Mdb", "SELECT ID, TrnType, Total, Message FROM Pbstrans;"))
        Assert.Equal("SO101|A1|2.0" & vbLf & "SO101|B2|3.0", Sqlite(f, "PBO.Mdb", "SELECT ID, Part, Ord FROM Stktrans ORDER BY Lne;"))
        Assert.Equal("SO", Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))

        ' The edit names order 101 and keeps only A1, now 4, with line UID 1; B2 is dropped.
        Dim edit As String = Dx(Header & vbLf & "0|S1|Acme Supplies|VIC 3999|PS1|101|22/03/2024||20.00|0|2.00|22.00|Open|USR" & vbLf & vbLf &
            Lines & vbLf & "1|A1|W-1|Widget|0|4|4|6||5.00|20.00|1")
        Assert.Equal("Completed...", Post(f, edit, 77))
        ' The old lines come off before the new ones go on: A1 becomes 3−2+4=5 and 15−10+20=25,
        ' and B2 returns to 0.
        Assert.Equal("A1|5.0|25" & vbLf & "B2|0.0|0", Sqlite(f, "VELVATIX.Mdb", "SELECT Part, SuppOrdQty, SuppOrdVal FROM Product ORDER BY Part;"))
        Assert.Equal("A1|4.0", Sqlite(f, "PBO.Mdb", "SELECT Part, Supp FROM Stktrans;"))
        ' The edit keeps order number 101 and records PostingUID 77.
        Assert.Equal("101|77", Sqlite(f, "VELVATIX.Mdb", "SELECT OrderNo, CAST(LastPostingUID AS INTEGER) FROM Info, BusInfo;"))

        ' The Replace works on Dx's output, where fields are split by ~_, and swaps the supplier
        ' for the unknown ZZ.
        Assert.StartsWith("!Error-SupplierOrder Error - No Matching Supplier - ZZ", Post(f, order.Replace("0~_S1~_", "0~_ZZ~_"), 0))
        ' The refused order takes no number.
        Assert.Equal("101", Sqlite(f, "VELVATIX.Mdb", "SELECT OrderNo FROM Info;"))
    End Sub

End Class

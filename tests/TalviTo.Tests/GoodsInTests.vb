Imports Xunit

' Goods-in posting (UpdateGoodsin), DAO path, run as Online's dxUpdateGI runs it.
Public Class GoodsInTests

    ''' <summary>
    ''' Supplier S01's invoice INV552: subtotal 100 plus tax 10 gives 110. Each value sits at the
    ''' index of its column name in the first row, so the replacements below depend on this exact
    ''' layout.
    ''' </summary>
    Friend Const Header As String = "SuppCode|InvNo|OrderNo|DueDate|SubTotal|Freight|SalesTax|Total|NSCogs|BillTo|Name|Address1|Address2|EnterBy|GLCode|CsgnGI|CsgnList|CsgnFrom|DelDocket|Recall|KitMfg|GITfr|BackOrders|DontUpdateSupplier|UpdateCurrentCost|UID|UserID" & vbLf &
        "S01|INV552||15/03/2024|100.00|0|10.00|110.00|0||Acme Supplies|1 Main St|Sampletown|USR|||||0||0|0|1|0|0|0|USR"

    ''' <summary>
    ''' A100 receives 10 at 5.00 (Nett 50) and B200 receives 5 at 10.00 (Nett 50). The "^" in B200's
    ''' description comes back as "&amp;" once posted.
    ''' </summary>
    Friend Const Lines As String = "Part|Desc|Ord|Supp|PreTax|Nett|SalesTax|Freight|Price1|Price2|Price3|Price4|Price5|Price6|MU|SuppPart|PackSlip|PkSize|Reference|SerialNo|UID|StoredPart" & vbLf &
        "A100|Widget|0|10|5.00|50.00|5.00|0|9.95|8.95|7.95|0|0|0||W-1||||||A100" & vbLf &
        "B200|Gadget^Co|0|5|10.00|50.00|5.00|0|19.95|17.95|15.95|0|0|0||G-2||||||B200"

    ' A receipt against supplier order 77 with back orders on: A100 (10 on order, 4 of them open on SO77) comes in whole,
    ' B200 short (5 of 8); both lines are for job card 5, which job tracking marks received only where fully supplied.
    Friend Const OnOrder As String = "UPDATE VELVATIXInfo SET GIJCActiveTracking=-1; UPDATE Product SET SuppOrdQty=10 WHERE Part='A100';" &
        "INSERT INTO Stktrans (ID, Part, Ord, Supp, Price) VALUES ('SO77','A100',4,4,5),('JC5','A100',10,0,0),('JC5','B200',8,0,0);"
    ''' <summary>
    ''' This sets OrderNo 77, turns one trailing header flag from 1 to 0, gives Ord 10 and 8 to the
    ''' lines, and puts 5 in each line's PackSlip column, the job card the comment above refers to.
    ''' </summary>
    Friend Shared ReadOnly AgainstOrder As String = Dx(Header.Replace("INV552||", "INV552|77|").Replace("|0|0|1|0|0|0|USR", "|0|0|0|0|0|0|USR") & vbLf & vbLf &
        Lines.Replace("Widget|0|10|", "Widget|10|10|").Replace("Gadget^Co|0|5|", "Gadget^Co|8|5|").Replace("-1||", "-1|5|").Replace("-2||", "-2|5|"))

    Friend Shared Function Folder() As String
        Dim f As String = NewDataFolder()
        ' Recbatchno 41 is the number the next receipt takes. A100 starts at 20 in stock at cost
        ' 4, and B200 starts with none.
        Sqlite(f, "VELVATIX.Mdb",
            "UPDATE Info SET VelvatixDate='2024-03-15 00:00:00', Recbatchno=41, CsgnWH='WH';" &
            "INSERT INTO Supplier (SuppCode, Name) VALUES ('S01','Acme Supplies');" &
            "INSERT INTO Product (Part, Descr, InStkQty, AveCost, LastCost, Price1) VALUES ('A100','Widget',20,4,4,9.95),('B200','Gadget',0,0,0,19.95);")
        Return f
    End Function

    ''' <summary>
    ''' The properties are set before ProcessTransaction runs. The outcome is read only from Status,
    ''' where a leading "!" marks a failure.
    ''' </summary>
    Private Shared Function Post(folder As String, dx As String, postingUID As Double) As String
        Dim gi As New TalviTo.UpdateGoodsin
        gi.dbLocation = folder
        gi.dxTransaction = dx
        gi.PostingUID = postingUID
        gi.ProcessTransaction()
        Return gi.Status
    End Function

    <Fact>
    Public Sub GoodsInPostsStockSupplierAndRecord()
        Dim f As String = Folder()
        Dim status As String = Post(f, Dx(Header & vbLf & vbLf & Lines), 0)
        Assert.False(status.StartsWith("!"), status)
        ' The receipt takes batch 42, which also names its records GI42.
        Assert.Equal("42", Sqlite(f, "VELVATIX.Mdb", "SELECT Recbatchno FROM Info;"))
        Assert.Equal("30.0|5", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty, LastCost FROM Product WHERE Part='A100';"))
        ' The average cost is blended: (20*4 + 10*5) / 30 = 130 / 30 = 4.333, while LastCost takes
        ' the line's PreTax of 5.
        Assert.Equal("4.333", Sqlite(f, "VELVATIX.Mdb", "SELECT printf('%.3f', AveCost) FROM Product WHERE Part='A100';"))
        ' B200 had no stock, so its average cost becomes the received cost, 50 / 5 = 10.
        Assert.Equal("5.0|10", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty, AveCost FROM Product WHERE Part='B200';"))
        Assert.Equal("GI42|GI|A100|10.0" & vbLf & "GI42|GI|B200|5.0",
                     Sqlite(f, "VELVATIX.Mdb", "SELECT ID, TrnType, Part, Supp FROM Stktrans ORDER BY Lne;"))
        Assert.Equal("Gadget&Co", Sqlite(f, "VELVATIX.Mdb", "SELECT ""Desc"" FROM Stktrans WHERE Part='B200';"))
        Assert.Equal("GI42|110|110", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Total, Unpaid FROM Pbstrans;"))
        ' The reference is GI, the supplier code, "-" and the invoice number.
        Assert.Equal("GIS01-INV552|110", Sqlite(f, "VELVATIX.Mdb", "SELECT Reference, Amount FROM InvPmt;"))
        Assert.Equal("110", Sqlite(f, "VELVATIX.Mdb", "SELECT PurchVal FROM SuppGrph WHERE SuppCode='S01' AND Year=2024 AND Month=3;"))
        ' Product history records the quantity and the Nett value received.
        Assert.Equal("5.0|50", Sqlite(f, "VELVATIX.Mdb", "SELECT PurchQty, PurchVal FROM ProdGrph WHERE Part='B200';"))
        Dim posting As String = Sqlite(f, "VELVATIXPost.Mdb", "SELECT UID, TransactionType FROM PostData;")
        Assert.EndsWith("|GI", posting)
        ' With PostingUID 0 a PostData record is written, and its UID becomes
        ' BusInfo.LastPostingUID.
        Assert.Equal(posting.Split("|"c)(0), Sqlite(f, "VELVATIX.Mdb", "SELECT LastPostingUID FROM BusInfo;"))
    End Sub

    <Fact>
    Public Sub JobCardLineIsReceivedOnlyWhenFullySupplied()
        Dim f As String = Folder()
        Sqlite(f, "VELVATIX.Mdb", OnOrder)
        Assert.False(Post(f, AgainstOrder, 0).StartsWith("!"))
        ' A100 got all 10 it had on order and is marked R. B200 got only 5 of 8 and keeps an empty
        ' status.
        Assert.Equal("A100|R" & vbLf & "B200|", Sqlite(f, "VELVATIX.Mdb", "SELECT Part, Status FROM Stktrans WHERE ID='JC5' ORDER BY Part;"))
    End Sub

    <Fact>
    Public Sub GivenPostingUidIsStoredWithoutPostingRecord()
        Dim f As String = Folder()
        Assert.False(Post(f, Dx(Header & vbLf & vbLf & Lines), 77).StartsWith("!"))
        ' A non-zero PostingUID given by the caller is stored as LastPostingUID as it is.
        Assert.Equal("77", Sqlite(f, "VELVATIX.Mdb", "SELECT CAST(LastPostingUID AS INTEGER) FROM BusInfo;"))
    End Sub

    <Fact>
    Public Sub EmptyOrHeaderOnlyDxIsRefused()
        Dim f As String = Folder()
        ' An empty dx is refused with its own message, and a header without lines is refused with
        ' a "!" status.
        Assert.StartsWith("Empty dxTransaction", Post(f, "", 0))
        Assert.StartsWith("!", Post(f, Dx(Header), 0))
        ' Neither refusal uses up a batch number, so Recbatchno stays 41.
        Assert.Equal("41", Sqlite(f, "VELVATIX.Mdb", "SELECT Recbatchno FROM Info;"))
    End Sub

End Class

' Goods import posting (UpdateGoodsImport), as Online's dxUpdateGIM runs it.
Public Class GoodsImportTests

    <Fact>
    Public Sub GoodsImportPostsStockAndSupplier()
        Dim f As String = GoodsInTests.Folder()
        Dim gim As New TalviTo.UpdateGoodsImport
        gim.dbLocation = f
        ' FOB 100, Duty 10, AgentCost 5, Insurance 3 and Freight 2 sum to Total 120. The single
        ' line receives 10 of A100.
        gim.dxTransaction = Dx("SuppCode|Reference|OrderNo|DueDate|Total|FOBTotal|Duty|AgentCost|Insurance|Freight|ExRate|BillTo|Name|InvNo|EnterBy|CsgnList|CsgnGI|Recall|BackOrders" & vbLf &
            "S01|IMP9||15/03/2024|120|100|10|5|3|2|1||Acme Supplies|IMP9|USR|||||1" & vbLf & vbLf &
            "Part|Desc|Supp|Price|FOB|Duty|Nett|RePrice|OrderNo|Reference|SerialNo|UID|StoredPart" & vbLf &
            "A100|Widget|10|6|5|1|60|0||IMP9||0|A100")
        gim.PostingUID = 0
        gim.ProcessTransaction()
        ' Unlike goods-in, which is checked only for a missing "!", an import reports
        ' "Completed...".
        Assert.Equal("Completed...", gim.Status)
        Assert.Equal("42", Sqlite(f, "VELVATIX.Mdb", "SELECT Recbatchno FROM Info;"))
        Assert.Equal("30.0", Sqlite(f, "VELVATIX.Mdb", "SELECT InStkQty FROM Product WHERE Part='A100';"))
        ' The import posts as an ordinary GI record with batch 42, marked GIM in EnteredFrom.
        Assert.Equal("GI42|GI|GIM|10.0", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, TrnType, EnteredFrom, Supp FROM Stktrans;"))
        Assert.Equal("GI|GIM", Sqlite(f, "VELVATIX.Mdb", "SELECT TrnType, EnteredFrom FROM Pbstrans;"))
        ' FOBValMtd takes FOBTotal (100), not the landed Total (120).
        Assert.Equal("100", Sqlite(f, "VELVATIX.Mdb", "SELECT FOBValMtd FROM Supplier WHERE SuppCode='S01';"))
        Assert.Equal("GIM", Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))
    End Sub

End Class

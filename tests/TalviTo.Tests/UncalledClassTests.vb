Imports Xunit

' Zero invoice, discount and product update: public classes nothing in the system calls, run through
' their own public calls (dbLocation, dxTransaction, PostingUID; ProcessTransaction; Status).
Public Class UncalledClassTests

    ''' <summary>
    ''' The GLInfo accounts 4-100 and 5-100 become the GL codes of the customer and supplier
    ''' discount rows. TaxRateG 10 sets the tax split. Product and area rows share UIDs 1 and 2,
    ''' which the product update matches on.
    ''' </summary>
    Private Shared Function Folder() As String
        Dim f As String = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb",
            "UPDATE Info SET VelvatixDate='2024-03-20 00:00:00', Recbatchno=41, JrnlNo=10, CreditNo=500, ShiftNo=1;" &
            "UPDATE VELVATIXInfo SET TaxRateG=10;" &
            "UPDATE GLInfo SET DiscAllCtrl='4-100', DiscRecCtrl='5-100';" &
            "INSERT INTO Product (UID, Part, Descr, AveCost, Active) VALUES (1,'P1','Widget',5,0),(2,'P2','Gadget',2,0);" &
            "INSERT INTO ProdCsgn (UID, Part, Area, Location) VALUES (1,'P1','MAIN','A1'),(2,'P2','MAIN','A2');")
        Return f
    End Function

    Private Shared Function Run(job As Object, folder As String, dx As String) As String
        job.dbLocation = folder
        job.dxTransaction = dx
        job.PostingUID = 0
        job.ProcessTransaction()
        Return job.Status
    End Function

    <Fact>
    Public Sub ZeroInvoicePostsAPrepayJournal()
        Dim f As String = Folder()
        Dim status As String = Run(New TalviTo.UpdateZeroInvoice, f,
            Dx("CustCode|Name|Date|CsgnIE|SalesMan|VELVATIXUser" & vbLf & "C001|Acme|20/03/2024||JS|web" & vbLf & vbLf & "ID" & vbLf & "X1" & vbLf & "X2"))
        Assert.Equal("Completed...", status)
        ' Both counters advance: the batch from 41 to 42 and the journal from 10 to 11.
        Assert.Equal("42|11", Sqlite(f, "VELVATIX.Mdb", "SELECT Recbatchno, JrnlNo FROM Info;"))
        ' The row is JN followed by the batch number, with InvNo 42, JrnlNo 11, Reference Prepay
        ' and Total 0. Enteredfrom CR matches the PostData type.
        Assert.Equal("JN42|C001|42|11|JN|Prepay|0|JS|web|CR", Sqlite(f, "VELVATIX.Mdb",
            "SELECT ID, CustCode, InvNo, JrnlNo, TrnType, Reference, Total, SalesMan, UserID, Enteredfrom FROM Pbstrans;"))
        Assert.Equal("CR", Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))
    End Sub

    <Fact>
    Public Sub CustomerDiscountPostsACreditRow()
        Dim f As String = Folder()
        Sqlite(f, "VELVATIX.Mdb", "UPDATE BusInfo SET Prefix='INV';")   ' the prefix does not enter the credit number
        Dim status As String = Run(New TalviTo.UpdateDiscount, f,
            Dx("TransactionType|CustCode|Name|Discount|Date|CsgnIE|VELVATIXUser" & vbLf & "CR|C001|Acme|11|20/03/2024||web" & vbLf & vbLf & "ID" & vbLf & "X1"))
        Assert.Equal("Completed...", status)
        ' CreditNo goes from 500 to 501, giving IE501, and the batch becomes 42.
        Assert.Equal("501|42", Sqlite(f, "VELVATIX.Mdb", "SELECT CreditNo, Recbatchno FROM Info;"))
        ' The discount of 11 at 10% splits into GST 1 and SubTotal 10, all signed negative. GLCode
        ' comes from DiscAllCtrl, and the whole −11 is left Unpaid.
        Assert.Equal("IE501|C001|IE|4-100|-11|-1|-10|-11|42", Sqlite(f, "VELVATIX.Mdb",
            "SELECT ID, CustCode, TrnType, GLCode, Total, GST, SubTotal, Unpaid, BatchNo FROM Pbstrans;"))
        ' The stock line carries the tax-free −10.
        Assert.Equal("IE501|C001|Discount Allowed|-10", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Reference, Desc, Price FROM Stktrans;"))
        Assert.Equal("CR", Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))
    End Sub

    <Fact>
    Public Sub SupplierDiscountPostsAGoodsInRow()
        Dim f As String = Folder()
        Dim status As String = Run(New TalviTo.UpdateDiscount, f,
            Dx("TransactionType|SuppCode|Name|Discount|Date|CsgnGI|VELVATIXUser" & vbLf & "SP|S001|Widgets Ltd|22|20/03/2024||web" & vbLf & vbLf & "ID" & vbLf & "X1"))
        Assert.Equal("Completed...", status)
        ' A supplier discount leaves CreditNo at 500 and is named GI followed by the batch number,
        ' 42.
        Assert.Equal("500|42", Sqlite(f, "VELVATIX.Mdb", "SELECT CreditNo, Recbatchno FROM Info;"))
        ' The discount of 22 at 10% gives GST 2, with GLCode from DiscRecCtrl and InvNo Disc.
        Assert.Equal("GI42|S001|GI|Disc|5-100|-22|-2|SP|web", Sqlite(f, "VELVATIX.Mdb",
            "SELECT ID, SuppCode, TrnType, InvNo, GLCode, Total, GST, Enteredfrom, UserID FROM Pbstrans;"))
        ' The stock line carries the net −20.
        Assert.Equal("GI42|Discount Received|-20", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Desc, Price FROM Stktrans;"))
    End Sub

    <Fact>
    Public Sub ProductUpdateWritesProductAndAreaRowsByUid()
        Dim f As String = Folder()
        ' The first block updates Product rows and the second block updates ProdCsgn rows, each
        ' matched by UID.
        Dim status As String = Run(New TalviTo.UpdateProduct, f,
            Dx("UID|Descr|Active|AveCost|LPurDate" & vbLf & "2|New Name|True|7.5|15/03/2024" & vbLf & vbLf & "UID|Location" & vbLf & "1|Bin B"))
        Assert.Equal("Completed...", status)
        ' Only UID 2 changes: True is stored as -1 and 15/03/2024 as 2024-03-15. P1 keeps its
        ' empty LPurDate.
        Assert.Equal("P1|Widget|0|5|" & vbLf & "P2|New Name|-1|7.5|2024-03-15 00:00:00", Sqlite(f, "VELVATIX.Mdb", "SELECT Part, Descr, Active, AveCost, LPurDate FROM Product ORDER BY UID;"))
        ' Area UID 1 gets Bin B, and P2's location A2 is left as it was.
        Assert.Equal("P1|Bin B" & vbLf & "P2|A2", Sqlite(f, "VELVATIX.Mdb", "SELECT Part, Location FROM ProdCsgn ORDER BY UID;"))
    End Sub

End Class

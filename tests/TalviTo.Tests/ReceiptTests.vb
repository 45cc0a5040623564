Imports Xunit

' Customer receipt (UpdateCashOpen, dxUpdateCR) and supplier payment (UpdatePmtOpen, dxUpdateSP), DAO path,
' run as Online runs them. The first customer and supplier rows are not the ones paid, so a missing Seek shows.
Public Class ReceiptTests

    ''' <summary>
    ''' Info's date of 20/03/2024 falls between the due dates, so an invoice due 31/03 ages as
    ''' current and one due 29/02 as thirty days. The batch counter starts at 41, so the posting
    ''' takes 42. IE101 (110) and IE102 (55) belong to C001. GI201, GI202 and GI203 (220, 110 and
    ''' 50) belong to S001.
    ''' </summary>
    Private Shared Function Folder() As String
        Dim f As String = NewDataFolder()
        Sqlite(f, "VELVATIX.Mdb",
            "UPDATE Info SET VelvatixDate='2024-03-20 00:00:00', Recbatchno=41, PeriodNo=3, YearNo=2024, ShiftNo=1;" &
            "INSERT INTO Customer (CustCode, Name, Active) VALUES ('A000','First Ltd',-1),('C001','Acme Pty Ltd',-1);" &
            "INSERT INTO Supplier (SuppCode, Name) VALUES ('A000','First Supplies'),('S001','Widgets Ltd');" &
            "INSERT INTO Pbstrans (ID, CustCode, SuppCode, Total, GST, Paid, UnPaid, DueDate, InvNo) VALUES " &
            "('IE101','C001',NULL,110,10,0,110,'2024-03-31 00:00:00','101'),('IE102','C001',NULL,55,5,0,55,'2024-02-29 00:00:00','102')," &
            "('GI201',NULL,'S001',220,20,0,220,'2024-03-31 00:00:00','201'),('GI202',NULL,'S001',110,10,0,110,'2024-02-29 00:00:00','202')," &
            "('GI203',NULL,'S001',50,0,0,50,'2024-01-31 00:00:00','203');")
        Return f
    End Function

    ''' <summary>
    ''' The job is late-bound as Object, so one helper drives each posting class. The three
    ''' properties are set before ProcessTransaction, and Status is read only after it returns.
    ''' </summary>
    Private Shared Function Run(job As Object, folder As String, dx As String) As String
        job.dbLocation = folder
        job.dxTransaction = dx
        job.PostingUID = 0
        job.ProcessTransaction()
        Return job.Status
    End Function

    ''' <summary>
    ''' The blank line ends the header block, and the ID|Apply lines follow it. Received 150 is the
    ''' sum the receipt lines apply.
    ''' </summary>
    Private Const CrHeader As String = "CustCode|Name|Address1|Received|Discount|Reference|Date|PmtType|CsgnIE|BankAccount|Bank|Branch|Drawer|SPList" & vbLf &
        "C001|Acme Pty Ltd|1 High St|150|0|CHQ123|20/03/2024|8||1-1000|ANZ|City|Acme|" & vbLf & vbLf

    <Fact>
    Public Sub ReceiptPaysInvoicesAndAgesTheCustomer()
        Dim f As String = Folder()
        Dim status As String = Run(New TalviTo.UpdateCashOpen, f, Dx(CrHeader & "ID|Apply" & vbLf & "IE101|100" & vbLf & "IE102|50"))
        Assert.Equal("Completed...", status)
        Assert.Equal("42", Sqlite(f, "VELVATIX.Mdb", "SELECT Recbatchno FROM Info;"))
        ' Paid takes the applied amount and UnPaid keeps the rest: 110−100=10 and 55−50=5.
        Assert.Equal("IE101|100|10" & vbLf & "IE102|50|5", Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Paid, UnPaid FROM Pbstrans WHERE ID LIKE 'IE%' ORDER BY ID;"))
        ' The remainders age by due date: IE101's 10 is current and IE102's 5 is thirty days, for
        ' a total of 15. The A000 row stays at zero.
        Assert.Equal("A000|0|0|0|0" & vbLf & "C001|10|5|0|15",
                     Sqlite(f, "VELVATIX.Mdb", "SELECT CustCode, [Current], ThirtyDays, NinetyDays, Total FROM Customer ORDER BY CustCode;"))
        Assert.Equal("150|150|42", Sqlite(f, "VELVATIX.Mdb", "SELECT LastPdAmt, RecMtd, BatchNo FROM Customer WHERE CustCode='C001';"))
        Assert.Equal("150", Sqlite(f, "VELVATIX.Mdb", "SELECT RcptVal FROM CustGrph WHERE CustCode='C001' AND Year=2024 AND Month=3;"))
        ' There is one InvPmt row per applied invoice, referenced as CR followed by the cheque
        ' reference and stamped with batch 42.
        Assert.Equal("CRCHQ123|100|101|42" & vbLf & "CRCHQ123|50|102|42", Sqlite(f, "VELVATIX.Mdb", "SELECT Reference, Amount, Invno, Batch FROM InvPmt ORDER BY Amount DESC;"))
        ' The receipt row is CR followed by the new batch number. Apply0 holds the 100 put on the
        ' current invoice and Apply30 the 50 on the older one.
        Assert.Equal("CR|150|100|50|0", Sqlite(f, "VELVATIX.Mdb", "SELECT TrnType, Received, Apply0, Apply30, Apply90 FROM Pbstrans WHERE ID='CR42';"))
        Assert.Equal("CR", Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))
    End Sub

    <Fact>
    Public Sub ReceiptForAnUnknownInvoiceRollsBack()
        Dim f As String = Folder()
        Dim status As String = Run(New TalviTo.UpdateCashOpen, f, Dx(CrHeader & "ID|Apply" & vbLf & "IE101|100" & vbLf & "IE999|50"))
        ' IE101 is applied before IE999 fails, yet the batch counter stays at 41 and InvPmt stays
        ' empty, so the whole receipt is undone.
        Assert.Equal("!Error-InfoUpdate ID - IE999 Not Found.", status)
        Assert.Equal("41", Sqlite(f, "VELVATIX.Mdb", "SELECT Recbatchno FROM Info;"))
        Assert.Equal("0", Sqlite(f, "VELVATIX.Mdb", "SELECT COUNT(*) FROM InvPmt;"))
        ' The batch counter cannot be written (locked by another user): the receipt is refused, not posted under the old number.
        Sqlite(f, "VELVATIX.Mdb", "CREATE TRIGGER busy BEFORE UPDATE OF Recbatchno ON Info BEGIN SELECT RAISE(ABORT, 'locked'); END;")
        Assert.StartsWith("!Error-InfoUpdate ErrorUpdate", Run(New TalviTo.UpdateCashOpen, f, Dx(CrHeader & "ID|Apply" & vbLf & "IE101|100")))
        ' Even the IE101 line, which would otherwise post, leaves no InvPmt row when the counter
        ' update fails.
        Assert.Equal("0", Sqlite(f, "VELVATIX.Mdb", "SELECT COUNT(*) FROM InvPmt;"))
    End Sub

    <Fact>
    Public Sub PaymentPaysInvoicesAndAgesTheSupplier()
        Dim f As String = Folder()
        Dim text As String = Dx("SuppCode|Name|Received|Discount|Reference|Date|PmtType|CsgnIE|BankAccount|Note1|SPList" & vbLf &
            "S001|Widgets Ltd|300|0|EFT77|20/03/2024|7||1-1000|March payment|" & vbLf & vbLf &
            "ID|Apply" & vbLf & "GI201|200" & vbLf & "GI202|100" & vbLf & "GI203|0")
        Dim status As String = Run(New TalviTo.UpdatePmtOpen, f, text)
        Assert.Equal("Completed...", status)
        Assert.Equal("42", Sqlite(f, "VELVATIX.Mdb", "SELECT Recbatchno FROM Info;"))
        ' GI203, applied 0, keeps its 50 with no cheque number and PmtBatch 0. The paid invoices
        ' carry EFT77 and batch 42.
        Assert.Equal("GI201|200|20|EFT77|42" & vbLf & "GI202|100|10|EFT77|42" & vbLf & "GI203|0|50||0",
                     Sqlite(f, "VELVATIX.Mdb", "SELECT ID, Paid, UnPaid, ChequeNo, PmtBatch FROM Pbstrans WHERE ID LIKE 'GI%' ORDER BY ID;"))
        ' The remainders age by due date: 20 current, 10 thirty days and 50 sixty days (due
        ' 31/01), for a total of 80.
        Assert.Equal("A000|0|0|0|0" & vbLf & "S001|20|10|50|80",
                     Sqlite(f, "VELVATIX.Mdb", "SELECT SuppCode, [Current], ThirtyDays, SixtyDays, Total FROM Supplier ORDER BY SuppCode;"))
        Assert.Equal("EFT77|300|300", Sqlite(f, "VELVATIX.Mdb", "SELECT LastChqNo, LastPdAmt, PaidMtd FROM Supplier WHERE SuppCode='S001';"))
        Assert.Equal("300|-300", Sqlite(f, "VELVATIX.Mdb", "SELECT PaidVal, Balance FROM SuppGrph WHERE SuppCode='S001' AND Year=2024 AND Month=3;"))
        ' Three lines give only two InvPmt rows, because the zero-applied GI203 writes none;
        ' 200+100 gives 300.
        Assert.Equal("2|300", Sqlite(f, "VELVATIX.Mdb", "SELECT COUNT(*), SUM(Amount) FROM InvPmt WHERE Reference='SPEFT77';"))
        ' The payment row is keyed SP followed by the reference, yet its TrnType is CR. It applies
        ' 200 to current and 100 to thirty days.
        Assert.Equal("CR|200|100|42", Sqlite(f, "VELVATIX.Mdb", "SELECT TrnType, Apply0, Apply30, PmtBatch FROM Pbstrans WHERE ID='SPEFT77';"))
        Assert.Equal("SP", Sqlite(f, "VELVATIXPost.Mdb", "SELECT TransactionType FROM PostData;"))
    End Sub

End Class

' Posts a goods-in transaction's Total to supplier figures in one of two ways: SuppUpdateDAO seeks
' and edits records in the open recordsets Suppset, SGrphset, Infoset and GLInfoset, while
' SuppUpdateSQL builds Update and Insert statements run through VELVATIX.putD. Both add Total to
' the supplier's month-to-date and year-to-date purchases. They add it to one ageing bucket,
' chosen by comparing the due month with the current month, and to another bucket for the GL month
' when GL is enabled. They also add it to the SuppGrph row keyed by supplier, year and month. Both
' do nothing when NoGL or DontUpdateSupplier is set, and both report failure by returning False
' with VELVATIX.errorMessage holding the message.
Option Strict Off
Option Explicit On
Partial Public Class UpdateGoodsin
	
    ''' <summary>
    ''' DAO path. It adds the transaction Total to the supplier's purchases, to the ageing of the
    ''' supplier or its bill-to account (plus GL ageing when GLyn is set) and to the monthly
    ''' history. Returns False with VELVATIX.errorMessage set on failure. Records already saved stay
    ''' saved.
    ''' </summary>
    Function SuppUpdateDAO() As Boolean
        ' Each failed EditRec, AddNewRec or UpdateRec is turned into a thrown exception, so every
        ' failure ends in the single Catch below.
        Try

            Suppset.Seek("=", SupplierCode)
            
            ' When no supplier record matches SupplierCode, nothing is written and the function
            ' still returns True.
            If Not Suppset.NoMatch Then
                ' Either flag being set skips every update, and the function still returns True.
                If Suppset.Fields("NoGL").Value = False And DontUpdateSupplier = False Then

                    If VELVATIX.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                    ' Appending an empty string lets Val read a Null field as 0, and Val reads
                    ' only the leading numeric part of the Total text.
                    Suppset.Fields("PurValMtd").Value = Val(Suppset.Fields("PurValMtd").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    Suppset.Fields("PurValYtd").Value = Val(Suppset.Fields("PurValYtd").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    Suppset.Fields("LastModified").Value = VelvatixDate
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If VELVATIX.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)


                    ' Ageing is posted to the bill-to supplier when Billto is non-blank, otherwise
                    ' back to the same supplier, so Suppset is repositioned before the second
                    ' edit.
                    If Trim(Suppset.Fields("Billto").Value & "") > "" Then
                        Suppset.Seek("=", Suppset.Fields("Billto").Value & "")
                    Else
                        Suppset.Seek("=", SupplierCode)
                    End If
                    If VELVATIX.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)

                    ' Dates are read as text with the month at characters 4-5 and the year at
                    ' 7-10, then turned into a month count of year*12+month, so December of one
                    ' year and January of the next differ by exactly 1.
                    Dim DueMth As Long = Val(Mid$(VELVATIX.getO(velvatixO, 1, "DueDate"), 7, 4)) * 12 + Val(Mid$(VELVATIX.getO(velvatixO, 1, "DueDate"), 4, 2))
                    Dim VELVATIXMth As Long = Val(Mid$(VelvatixDate, 7, 4)) * 12 + Val(Mid$(VelvatixDate, 4, 2))
                    Dim App As String = "F"

                    ' Later checks override earlier ones. With a current month count of 100, a due
                    ' count of 100 gives C, 99 gives T, 98 gives S, 97 or less gives N, and 101 or
                    ' more stays F.
                    If DueMth = VELVATIXMth Then App = "C"
                    If DueMth = VELVATIXMth - 1 Then App = "T"
                    If DueMth = VELVATIXMth - 2 Then App = "S"
                    If DueMth <= VELVATIXMth - 3 Then App = "N"
                    If App = "C" Then Suppset.Fields("Current").Value = Val(Suppset.Fields("Current").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If App = "T" Then Suppset.Fields("ThirtyDays").Value = Val(Suppset.Fields("ThirtyDays").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If App = "S" Then Suppset.Fields("SixtyDays").Value = Val(Suppset.Fields("SixtyDays").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If App = "N" Then Suppset.Fields("NinetyDays").Value = Val(Suppset.Fields("NinetyDays").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If App = "F" Then Suppset.Fields("Future").Value = Val(Suppset.Fields("Future").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    ' Future postings are kept out of Total, so Total only grows with the four
                    ' aged buckets.
                    If App <> "F" Then Suppset.Fields("Total").Value = Val(Suppset.Fields("Total").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))

                    Suppset.Fields("LastModified").Value = VelvatixDate
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If VELVATIX.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)

                    ' The GL ageing repeats the same bucket choice against the month of
                    ' GLInfoset's GLDate instead of VelvatixDate, on the record Suppset is still
                    ' positioned on, in its own edit and update.
                    If Infoset.Fields("GLyn").Value = True Then
                        If VELVATIX.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                        Dim DueDate1 As String = VELVATIX.getO(velvatixO, 1, "DueDate")
                        DueMth = Val(Mid$(DueDate1, 7, 4)) * 12 + Val(Mid$(DueDate1, 4, 2))
                        ' GLDate is converted with CStr and sliced at the same character positions
                        ' as DueDate, so it relies on the same text layout.
                        VELVATIXMth = Val(Mid$(CStr(GLInfoset.Fields("GLDate").Value), 7, 4)) * 12 + Val(Mid$(CStr(GLInfoset.Fields("GLDate").Value), 4, 2))
                        App = "F"
                        If DueMth = VELVATIXMth Then App = "C"
                        If DueMth = VELVATIXMth - 1 Then App = "T"
                        If DueMth = VELVATIXMth - 2 Then App = "S"
                        If DueMth <= VELVATIXMth - 3 Then App = "N"
                        If App = "C" Then Suppset.Fields("GLCurrent").Value = Val(Suppset.Fields("GLCurrent").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                        If App = "T" Then Suppset.Fields("GL30Days").Value = Val(Suppset.Fields("GL30Days").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                        If App = "S" Then Suppset.Fields("GL60Days").Value = Val(Suppset.Fields("GL60Days").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                        If App = "N" Then Suppset.Fields("GL90Days").Value = Val(Suppset.Fields("GL90Days").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                        If App = "F" Then Suppset.Fields("GLInvFuture").Value = Val(Suppset.Fields("GLInvFuture").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                        If App <> "F" Then Suppset.Fields("GLTotal").Value = Val(Suppset.Fields("GLTotal").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))

                        If VELVATIX.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)

                    End If


                    ' Suppset is put back on the supplier itself after the bill-to edits, and the
                    ' monthly history is always keyed to SupplierCode, not the bill-to account.
                    Suppset.Seek("=", SupplierCode)
                    ' Yr and Mth are taken from the due date, not the transaction date, and are
                    ' written to fields shared with the rest of the class.
                    Yr = Val(Mid$(VELVATIX.getO(velvatixO, 1, "DueDate"), 7, 4))
                    Mth = Val(Mid$(VELVATIX.getO(velvatixO, 1, "DueDate"), 4, 2))
                    ' A missing supplier/year/month row is created with its key fields set, and
                    ' then both branches share the same PurchVal addition and update.
                    SGrphset.Seek("=", SupplierCode, Yr, Mth)
                    If Not SGrphset.NoMatch Then

                        If VELVATIX.EditRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                    Else
                        If VELVATIX.AddNewRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)
                        SGrphset.Fields("SuppCode").Value = SupplierCode
                        SGrphset.Fields("Year").Value = Yr
                        SGrphset.Fields("Month").Value = Mth
                    End If

                    SGrphset.Fields("PurchVal").Value = Val(SGrphset.Fields("PurchVal").Value & "") + Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If VELVATIX.UpdateRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & VELVATIX.errorMessage)




                End If
            End If

            Return True
        Catch EXC As Exception
            ' The exception text becomes the caller-visible error, prefixed with "Error
            ' SuppUpdate" when it came from a failed record call.
            VELVATIX.errorMessage = EXC.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' SQL path working from datasets loaded elsewhere: SupplierDS must hold the supplier at row 0,
    ''' and InfoDS, DueDateDT and VELVATIXDateDT must be set. An empty SupplierDS table makes the
    ''' row access throw, which the Catch turns into False.
    ''' </summary>
    Function SuppUpdateSQL() As Boolean
        Try
            Dim DueMth As Long
            Dim VELVATIXMth As Long
            Dim App As String

            If SupplierDS.Tables(0).Rows(0).Item("NoGL") = False And DontUpdateSupplier = False Then

                s = "Update Supplier Set"
                ' The Total goes into the statement text as the number Val returns, not as a
                ' parameter.
                s = s & " PurValMtd = PurValMtd + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                s = s & ",PurValYtd = PurValYtd + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                ' LastModified is written as text in day/abbreviated-month/year form.
                s = s & ",LastModified ='" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                s = s & ",BatchNo =" & recBatchNo
                ' Single quotes in the code are doubled so that the value stays inside the SQL
                ' string literal.
                s = s & " where SuppCode ='" & Replace(SupplierCode, "'", "''") & "'"
                VELVATIX.putD(s)

                Dim Billto As String


                If Trim(SupplierDS.Tables(0).Rows(0).Item("Billto") & "") > "" Then
                    Billto = Trim(SupplierDS.Tables(0).Rows(0).Item("Billto") & "")
                    ' Unlike the DAO path, the bill-to code is checked against Supplier, and the
                    ' posting falls back to SupplierCode when no such supplier exists.
                    If VELVATIX.getD("Select SuppCode, Billto from Supplier where SuppCode ='" & Replace(Billto, "'", "''") & "'").Tables(0).Rows.Count = 0 Then Billto = SupplierCode
                Else
                    Billto = SupplierCode
                End If

                ' Month counts come straight from the Date values instead of slicing text, with
                ' the same year*12+month scheme and bucket rules as the DAO path.
                DueMth = Year(DueDateDT) * 12 + Month(DueDateDT)
                VELVATIXMth = Year(VELVATIXDateDT) * 12 + Month(VELVATIXDateDT)

                App = "F"

                If DueMth = VELVATIXMth Then App = "C"
                If DueMth = VELVATIXMth - 1 Then App = "T"
                If DueMth = VELVATIXMth - 2 Then App = "S"
                If DueMth <= VELVATIXMth - 3 Then App = "N"
                ' The bucket clause opens the SET list without a leading comma, so every clause
                ' after it starts with a comma. Future again leaves Total unchanged.
                s = "Update Supplier Set"
                If App = "C" Then s = s & " [Current] = [Current] + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                If App = "T" Then s = s & " ThirtyDays = ThirtyDays + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                If App = "S" Then s = s & " SixtyDays = SixtyDays + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                If App = "N" Then s = s & " NinetyDays = NinetyDays + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                If App = "F" Then s = s & " Future = Future + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                If App <> "F" Then s = s & ",Total = Total + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))

                s = s & ",LastModified ='" & VELVATIXDateDT.ToString("dd/MMM/yyyy") & "'"
                s = s & ",BatchNo =" & recBatchNo

                ' GL ageing clauses are appended to the same statement, so a single UPDATE writes
                ' both the ordinary and the GL buckets of the bill-to supplier.
                If InfoDS.Tables(0).Rows(0).Item("GLYN") = True Then
                    DueMth = Year(DueDateDT) * 12 + Month(DueDateDT)
                    Dim d As New DataSet
                    ' Only the first GLInfo row is read, and an empty table throws into the Catch.
                    d = VELVATIX.getD("Select GLDate from GLInfo")
                    Dim GLDate As Date = d.Tables(0).Rows(0).Item("GLDate")
                    VELVATIXMth = Year(GLDate) * 12 + Month(GLDate)
                    App = "F"
                    If DueMth = VELVATIXMth Then App = "C"
                    If DueMth = VELVATIXMth - 1 Then App = "T"
                    If DueMth = VELVATIXMth - 2 Then App = "S"
                    If DueMth <= VELVATIXMth - 3 Then App = "N"
                    If App = "C" Then s = s & ",GLCurrent = GLCurrent + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If App = "T" Then s = s & ",GL30Days = GL30Days + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If App = "S" Then s = s & ",GL60Days = GL60Days + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If App = "N" Then s = s & ",GL90Days = GL90Days + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If App = "F" Then s = s & ",GLInvFuture = GLInvFuture + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                    If App <> "F" Then s = s & ",GLTotal = GLTotal + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))

                End If
                ' The ageing update targets Billto, while the purchase totals above went to
                ' SupplierCode.
                s = s & " where SuppCode ='" & Replace(Billto, "'", "''") & "'"
                VELVATIX.putD(s)

                ' History is bucketed by the due date's year and month.
                Yr = Year(DueDateDT)
                Mth = Month(DueDateDT)

                Dim d1 As New DataSet
                d1 = VELVATIX.getD("Select * from SuppGrph where SuppCode = '" & Replace(SupplierCode, "'", "''") & "' and Year = " & Yr & " and Month =  " & Mth)

                ' A bare key row is inserted when none exists, so the Update that follows always
                ' has a row to add PurchVal to.
                If d1.Tables(0).Rows.Count = 0 Then VELVATIX.putD("Insert into SuppGrph (SuppCode, Year, Month) Values ('" & Replace(SupplierCode, "'", "''") & "'," & Yr & "," & Mth & ")")


                s = "Update SuppGrph Set"
                s = s & " PurchVal = PurchVal + " & Val(VELVATIX.getO(velvatixO, 1, "Total"))
                s = s & " where SuppCode = '" & Replace(SupplierCode, "'", "''") & "' and Year = " & Yr & " and Month =  " & Mth
                VELVATIX.putD(s)


            End If
            ' Reached both after a full posting and when the flags skipped it.
            Return True
        Catch EXC As Exception
            VELVATIX.errorMessage = EXC.Message
            Return False
        End Try

    End Function


End Class

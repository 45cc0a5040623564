' Works out the next batch number and the next invoice, packing slip or quote number, and looks up
' a tax rate from a code letter. The counters come from one of two places. When CsgnIE is
' non-empty and the CsgnInvoiceNumbers flag in Businfoset is set, they come from the CsgnArea row
' found by seeking CsgnIE on the Area index. Otherwise they come from the Infoset record. Passing
' UpdateCounter as -1 writes the incremented counter back with EditRec and UpdateRec; any other
' value only previews the next number. Both numbering functions also set the class-level
' recBatchNo.
Imports DAO
Imports System.Math
Imports System.Data.OleDb
Partial Public Class UpdatePOS

    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        'function to increment Recbatchno
        'if update then editrec and perform update
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            Dim Areaset As Recordset
            Areaset = Pbsdb.OpenRecordset("CsgnArea")
            Areaset.Index = "Area"
            Areaset.Seek("=", CsgnIE)
            If Not Areaset.NoMatch Then
                ' A stored Batchno of 41 gives 42.
                recBatchNo = Val(Areaset.Fields("Batchno").Value) + 1
                ' Only -1 commits; any other value leaves the stored counter alone, so repeated
                ' previews return the same number.
                If UpdateCounter = -1 Then
                    VELVATIX.EditRec(Areaset)
                    Areaset.Fields("Batchno").Value = recBatchNo
                    VELVATIX.UpdateRec(Areaset)
                End If
            Else
                ' With no matching area row the result is 0 and nothing is written.
                recBatchNo = 0
            End If
            Areaset.Close()
        Else
            ' A stored Recbatchno of 7 returns 8, and is saved as 8 only when UpdateCounter is -1.
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value) + 1
            If UpdateCounter = -1 Then
                VELVATIX.EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                VELVATIX.UpdateRec(Infoset)
            End If
        End If
        Return CLng(recBatchNo)
    End Function

    ''' <summary>
    ''' QOI picks the counter: "I", "O" or "Q"; any other letter leaves NewNo at 0.
    ''' </summary>
    Public Function NextNumberSeries(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        'function to increment Number Serie
        'if update then editrec and perform update, modify area batchno calculation as necessary
        Dim NewNo As Double
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            Dim Areaset As Recordset
            Areaset = Pbsdb.OpenTable("CsgnArea")
            Areaset.Index = "Area"
            Areaset.Seek("=", CsgnIE)
            If Not Areaset.NoMatch Then
                ' The stored field is incremented first and then read back, so the returned number
                ' equals the saved one.
                If UpdateCounter = -1 Then
                    VELVATIX.EditRec(Areaset)
                    If QOI = "I" Then
                        ' Appending "" turns a Null field into an empty string, which Val reads as
                        ' 0, so the first number issued is 1.
                        Areaset.Fields("InvoiceNo").Value = Val(Areaset.Fields("InvoiceNo").Value & "") + 1
                        NewNo = Val(Areaset.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "O" Then
                        Areaset.Fields("PackSlipNo").Value = Val(Areaset.Fields("PackSlipNo").Value & "") + 1
                        NewNo = Val(Areaset.Fields("PackSlipNo").Value & "")
                    End If
                    If QOI = "Q" Then
                        Areaset.Fields("QuoteNo").Value = Val(Areaset.Fields("QuoteNo").Value & "") + 1
                        NewNo = Val(Areaset.Fields("QuoteNo").Value & "")
                    End If
                    ' A committed document number also advances the area batch counter, and one
                    ' UpdateRec saves both changes.
                    recBatchNo = Val(Areaset.Fields("Batchno").Value) + 1
                    Areaset.Fields("Batchno").Value = recBatchNo
                    VELVATIX.UpdateRec(Areaset)
                Else
                    ' A preview gives stored+1 without editing, which matches a later committing
                    ' call only if no other commit happens in between.
                    If QOI = "I" Then
                        NewNo = Val(Areaset.Fields("InvoiceNo").Value & "") + 1
                    End If
                    If QOI = "O" Then
                        NewNo = Val(Areaset.Fields("PackSlipNo").Value & "") + 1
                    End If
                    If QOI = "Q" Then
                        NewNo = Val(Areaset.Fields("QuoteNo").Value & "") + 1
                    End If
                End If
            Else
                ' With no area row the result is the prefix followed by "0".
                NewNo = 0
            End If
            Areaset.Close()
        Else
            If UpdateCounter = -1 Then
                VELVATIX.EditRec(Infoset)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    NewNo = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "O" Then
                    Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    NewNo = Val(Infoset.Fields("PackSlipNo").Value & "")
                End If
                If QOI = "Q" Then
                    Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                    NewNo = Val(Infoset.Fields("QuoteNo").Value & "")
                End If
                ' Recbatchno is advanced in the same edit as the document counter.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value) + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                VELVATIX.UpdateRec(Infoset)
            Else
                If QOI = "I" Then
                    NewNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                End If
                If QOI = "O" Then
                    NewNo = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                End If
                If QOI = "Q" Then
                    NewNo = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                End If
            End If
        End If
        ' Str adds a leading space to non-negative numbers and Trim strips it, so prefix "INV" and
        ' NewNo 1005 give "INV1005".
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(NewNo))
    End Function
    '************************************************************************************************************
    Public Function Taxpc(ByVal Cde As String) As String
        ' A code other than the upper-case letters A to H leaves TaxCode at 0, and the result is
        ' "0".
        Dim TaxCode As Single
        If Cde = "A" Then TaxCode = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then TaxCode = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then TaxCode = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then TaxCode = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then TaxCode = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then TaxCode = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then TaxCode = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then TaxCode = Val(Pbsinfoset.Fields("TaxRateH").Value)
        ' A TaxRateB value of 12.5 returns "12.5".
        Return (CStr(TaxCode))
    End Function
#Region "  Events "
    ''' <summary>
    ''' Signature for handlers that receive a single status text value.
    ''' </summary>
    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)
#End Region
End Class

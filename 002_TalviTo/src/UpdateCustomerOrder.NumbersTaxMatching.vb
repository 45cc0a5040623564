' Builds the next pack-slip or quote number, looks up tax percentages by letter code, and matches
' stock-transaction UIDs onto the order lines held in stkO. Each operation comes in two forms: one
' reads and writes DAO recordsets (Infoset, Businfoset, Pbsinfoset, Pbodb), and the other runs SQL
' text through VELVATIX.getD and putD. The number methods read CsgnList and CsgnFrom and write the
' shared recBatchNo field, which callers read afterwards. The matching methods overwrite the UID
' column of every stkO row from index 1 up, so they should run after stkO has been filled with the
' order's lines.
Imports System.Data.SqlClient

Partial Public Class UpdateCustomerOrder

#Region "NextNumberSeries"

    ''' <summary>
    ''' Returns the prefix followed by the next number for QOI "O" (pack slip) or "Q" (quote). With
    ''' UpdateCounter -1 the counter is incremented and saved; with any other value the stored
    ''' number plus one is only previewed and nothing is written. Any other QOI leaves the number at
    ''' 0. In the -1 case, though, the batch counter still rises.
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String ' UpdateCounter = 0 or OK else (-1) 
        ' QOI = O,Q,I
        Dim NewPackSlip As Double
        ' Consignment numbering applies only when a consignment list is set and the business flag
        ' CsgnInvoiceNumbers is on; otherwise the global counters in Infoset are used.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            Dim CsgnAreaset As DAO.Recordset = Pbsdb.OpenTable("CsgnArea")
            ' CsgnFrom takes priority over CsgnList as the area key for the seek.
            CsgnAreaset.Index = "Area" : If CsgnFrom > "" Then CsgnAreaset.Seek("=", CsgnFrom) Else CsgnAreaset.Seek("=", CsgnList)
            If Not CsgnAreaset.NoMatch Then
                If UpdateCounter = -1 Then
                    VELVATIX.EditRec(CsgnAreaset)
                    ' For example, a stored PackSlipNo of 41 is saved as 42, and 42 becomes the
                    ' number returned; the trailing & "" lets a null field count as 0.
                    If QOI = "O" Then CsgnAreaset.Fields("PackSlipNo").Value = Val(CsgnAreaset.Fields("PackSlipNo").Value & "") + 1 : NewPackSlip = Val(CsgnAreaset.Fields("PackSlipNo").Value & "")
                    If QOI = "Q" Then CsgnAreaset.Fields("QuoteNo").Value = Val(CsgnAreaset.Fields("QuoteNo").Value & "") + 1 : NewPackSlip = Val(CsgnAreaset.Fields("QuoteNo").Value & "")
                    ' recBatchNo takes the area's new Batchno, so the caller sees the same value
                    ' that was stored.
                    recBatchNo = Val(CsgnAreaset.Fields("Batchno").Value) + 1 : CsgnAreaset.Fields("Batchno").Value = recBatchNo
                    VELVATIX.UpdateRec(CsgnAreaset)
                Else
                    ' In preview mode the record is never put into edit, so repeated previews
                    ' return the same number.
                    If QOI = "O" Then NewPackSlip = Val(CsgnAreaset.Fields("PackSlipNo").Value & "") + 1
                    If QOI = "Q" Then NewPackSlip = Val(CsgnAreaset.Fields("QuoteNo").Value & "") + 1
                End If
            Else
                ' An area with no CsgnArea row yields number 0, so only the prefix and "0" are
                ' returned.
                NewPackSlip = 0
            End If
            CsgnAreaset.Close()
        Else
            ' On the global path the batch counter lives in the Recbatchno field of Infoset rather
            ' than in Batchno.
            If UpdateCounter = -1 Then
                VELVATIX.EditRec(Infoset)
                If QOI = "O" Then Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1 : NewPackSlip = Val(Infoset.Fields("PackSlipNo").Value & "")
                If QOI = "Q" Then Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1 : NewPackSlip = Val(Infoset.Fields("QuoteNo").Value & "")
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1 : Infoset.Fields("Recbatchno").Value = recBatchNo
                VELVATIX.UpdateRec(Infoset)
            Else
                If QOI = "O" Then NewPackSlip = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                If QOI = "Q" Then NewPackSlip = Val(Infoset.Fields("QuoteNo").Value & "") + 1
            End If
        End If

        ' Str gives a leading space for positive numbers, and Trim removes it; a prefix of "P"
        ' with number 42 returns "P42".
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(NewPackSlip))
    End Function

    Public Function NextNumberSeriesSQL(ByVal QOI As String, ByVal UpdateCounter As Integer) As String ' UpdateCounter = 0 or OK else (-1) 
        ' QOI = O,Q,I
        Dim NewPackSlip As Double
        ' Unlike the DAO form, this reads CsgnFrom again from row 1 of velvatixO on each call
        ' before choosing the area.
        CsgnFrom = VELVATIX.getO(velvatixO, 1, "CsgnFrom")
        Dim sSQL As String
        Dim CsgnAreaDS As DataSet = New DataSet
        If CsgnList > "" And BusinfoDS.Tables(0).Rows(0)("CsgnInvoiceNumbers") <> False Then
            If CsgnFrom > "" Then sSQL = CsgnFrom Else sSQL = CsgnList
            ' Single quotes are doubled because the area value is placed inside quoted SQL
            ' literals in every following query.
            sSQL = Replace(sSQL, "'", "''")

            CsgnAreaDS = VELVATIX.getD("Select * from CsgnArea where Area = '" & sSQL & "'")
            If CsgnAreaDS.Tables(0).Rows.Count > 0 Then
                If UpdateCounter = -1 Then
                    ' The counter and BatchNo are raised by the script when it runs; the stored values
                    ' read now are the ones before, so the numbers given are those plus one.
                    If QOI = "O" Then VELVATIX.putD("Update CsgnArea set PackSlipNo=PackSlipNo + 1,BatchNo=BatchNo + 1 where Area = '" & sSQL & "'") : NewPackSlip = Val(VELVATIX.getD("Select PackSlipNo from CsgnArea where Area = '" & sSQL & "'").Tables(0).Rows(0)("PackSlipNo")) + 1
                    If QOI = "Q" Then VELVATIX.putD("Update CsgnArea set QuoteNo=QuoteNo + 1,BatchNo=BatchNo + 1 where Area = '" & sSQL & "'") : NewPackSlip = Val(VELVATIX.getD("Select QuoteNo from CsgnArea where Area = '" & sSQL & "'").Tables(0).Rows(0)("QuoteNo")) + 1
                    ' recBatchNo is the BatchNo read back after the update, with one added.
                    recBatchNo = Val(VELVATIX.getD("Select BatchNo from CsgnArea where Area = '" & sSQL & "'").Tables(0).Rows(0)("BatchNo")) + 1
                Else
                    If QOI = "O" Then NewPackSlip = Val(VELVATIX.getD("Select PackSlipNo from CsgnArea where Area = '" & sSQL & "'").Tables(0).Rows(0)("PackSlipNo")) + 1
                    If QOI = "Q" Then NewPackSlip = Val(VELVATIX.getD("Select QuoteNo from CsgnArea where Area = '" & sSQL & "'").Tables(0).Rows(0)("QuoteNo")) + 1
                End If
            Else
                ' As in the DAO form, a missing area row gives number 0.
                NewPackSlip = 0
            End If
        Else
            If UpdateCounter = -1 Then
                ' These Info updates have no WHERE clause, so every row of Info has its counters
                ' raised.
                If QOI = "O" Then VELVATIX.putD("Update Info set PackSlipNo=PackSlipNo + 1,RecBatchNo=RecBatchNo + 1") : NewPackSlip = Val(VELVATIX.getD("Select PackSlipNo from Info").Tables(0).Rows(0)("PackSlipNo")) + 1
                If QOI = "Q" Then VELVATIX.putD("Update Info set QuoteNo=QuoteNo + 1,RecBatchNo=RecBatchNo + 1") : NewPackSlip = Val(VELVATIX.getD("Select QuoteNo from Info").Tables(0).Rows(0)("QuoteNo")) + 1
                recBatchNo = Val(VELVATIX.getD("Select RecBatchNo from Info").Tables(0).Rows(0)("RecBatchNo")) + 1
            Else
                If QOI = "O" Then NewPackSlip = Val(VELVATIX.getD("Select PackSlipNo from Info").Tables(0).Rows(0)("PackSlipNo")) + 1
                If QOI = "Q" Then NewPackSlip = Val(VELVATIX.getD("Select QuoteNo from Info").Tables(0).Rows(0)("QuoteNo")) + 1
            End If
        End If

        ' The prefix is read from BusInfo on each call, not from a cached DataSet.
        Return Trim(VELVATIX.getD("Select Prefix from BusInfo").Tables(0).Rows(0)("Prefix") & "") & Trim(Str(NewPackSlip))
    End Function

#End Region

#Region "TaxPC"

    ''' <summary>
    ''' Maps tax codes "A" to "H" to the TaxRateA to TaxRateH fields of Pbsinfoset; any other code
    ''' returns 0. The Single result is returned as a String.
    ''' </summary>
    Public Function TaxpcDAO(ByVal Cde As String) As String
        Dim TaxPC As Single = 0
        If Cde = "A" Then TaxPC = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then TaxPC = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then TaxPC = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then TaxPC = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then TaxPC = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then TaxPC = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then TaxPC = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then TaxPC = Val(Pbsinfoset.Fields("TaxRateH").Value)

        Return TaxPC
    End Function

    Public Function TaxPCSQL(ByVal Cde As String) As String
        Dim TaxPC As Single = 0
        ' Appending "" turns a null cell into an empty string, which Val reads as 0.
        If Cde = "A" Then TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateA") & "")
        If Cde = "B" Then TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateB") & "")
        If Cde = "C" Then TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateC") & "")
        If Cde = "D" Then TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateD") & "")
        If Cde = "E" Then TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateE") & "")
        If Cde = "F" Then TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateF") & "")
        If Cde = "G" Then TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateG") & "")
        If Cde = "H" Then TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateH") & "")

        Return TaxPC
    End Function

#End Region

#Region "Matching Orders"

    Public Function MatchOrdersDAO(ByVal ID As String) As Boolean

        '' MATCHING ORDERS - UID MATCHING

        Dim n As Integer
        Dim Myset As DAO.Recordset
        Dim MyString As String

        Try

            ' Back-order documents are reported as matched without any UID being reset or
            ' assigned.
            If Trim(VELVATIX.getO(velvatixO, 1, "PackSlip")) = "BackOrder" Then Return True

            ' Every line from index 1 up is reset to UID 0 first, so the 0 test below marks lines
            ' that are still free.
            For n = 1 To stkO.Length - 1 : VELVATIX.putO(stkO, n, "UID", "0") : Next

            ' get the stktrans - for this document
            MyString = "SELECT * FROM stktrans WHERE ID = '" & Replace(ID, "'", "''") & "' order by lne asc"
            Myset = Pbodb.CreateDynaset(MyString)
            If Myset.RecordCount > 0 Then
                Myset.MoveFirst()
                While Not Myset.EOF
                    For n = 1 To stkO.Length - 1
                        ' Each transaction goes to the first free line with the same part. With
                        ' two lines for part X and transactions of UIDs 15 and 16 in lne order,
                        ' the first line gets 15 and the second gets 16.
                        If Trim(VELVATIX.getO(stkO, n, "StoredPart")) = Trim(Myset.Fields("Part").Value & "") And Val(VELVATIX.getO(stkO, n, "UID")) = 0 Then
                            ' A transaction whose UID is 0 leaves the line looking free, so a
                            ' later transaction of the same part can still claim it.
                            VELVATIX.putO(stkO, n, "UID", Trim(Val(Myset.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next
                    Myset.MoveNext()
                End While
            End If
            Myset.Close()

            Return True
        Catch ex As Exception
            ' Failures are reported through VELVATIX.errorMessage and a False result, not by
            ' throwing.
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same greedy matching as MatchOrdersDAO, but with no back-order early return, so stkO UIDs
    ''' are always reset here.
    ''' </summary>
    Public Function MatchOrdersSQL(ByVal ID As String) As Boolean
        '' MATCHING ORDERS - UID MATCHING

        Dim n, k As Integer
        Dim MyDS As DataSet
        Dim MyString As String

        Try
            MyDS = New DataSet

            For n = 1 To stkO.Length - 1 : VELVATIX.putO(stkO, n, "UID", "0") : Next

            ' get the stktrans - for this document
            MyString = "SELECT * FROM stktrans WHERE ID = '" & Replace(ID, "'", "''") & "' order by lne asc"
            MyDS = VELVATIX.getD(MyString)
            If MyDS.Tables(0).Rows.Count > 0 Then
                For k = 0 To MyDS.Tables(0).Rows.Count - 1
                    For n = 1 To stkO.Length - 1
                        ' Rows are visited in lne order because of the ORDER BY, which makes the
                        ' first-free-line assignment repeatable.
                        If Trim(VELVATIX.getO(stkO, n, "StoredPart")) = Trim(MyDS.Tables(0).Rows(k)("Part")) And Val(VELVATIX.getO(stkO, n, "UID")) = 0 Then
                            VELVATIX.putO(stkO, n, "UID", Val(MyDS.Tables(0).Rows(k)("UID")))
                            Exit For
                        End If
                    Next
                Next
            End If

            Return True
        Catch ex As Exception
            VELVATIX.errorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Declares the handler signature for anything that passes along a status text value.
    ''' </summary>
    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

End Class

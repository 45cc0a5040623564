' Handles the stock side of goods-in transfers and supplier order changes, and every function
' returns True on success or False with the exception text left in errorMessage. CsgnTfrUpdateSQL
' walks the stkO lines against the header in velvatixO. For each line it moves stock out of the
' TRNST consignment area into CsgnList, reworks weighted average costs, updates Product, and
' re-points the matching Pbstrans and Stktrans rows. SOReduceDAO and SOReduceSQL make the same
' order-quantity reduction, one through positioned DAO recordsets and one through SQL statements.
' AveVehiclesCostDAO sets every single-unit vehicle of one make and model to their shared average
' cost.
Partial Public Class UpdateGoodsin
  ''' <summary>
  ''' Doubles single quotes so a value can sit inside a '...' SQL literal, e.g. O'Brien becomes
  ''' O''Brien; appending "" turns Nothing into an empty string first.
  ''' </summary>
  Private Function EscSqlLiteral(ByVal value As String) As String
    Return Replace(value & "", "'", "''")
  End Function
#Region " CsgnTfr "
  Private Function CsgnTfrUpdateSQL() As Boolean
    Dim VelvatixTransDS As DataSet
    Dim Apcost As Double
    Dim Csgnfr As Single
    Dim FreightCost As Double
    Dim TotalCost As Double
    Dim FromQty As Double
    Dim AvcCostDiv As Single
    Dim AvcCostDivIn As Double
    Dim AvcCostDivUp As Single
    Dim CsgnTot As Double
    Dim SQL As String
    Dim Updated As Boolean
    Dim i As Integer
    Dim PartSide As String
    Dim ToQty As Single
    Dim j As Integer
    Dim stkQty As Single
    Dim ProdDS As DataSet
    Dim CsgnDS As DataSet
    Dim CsgnTo As String
    Dim CsgnDSTo As DataSet
    Try
      VelvatixTransDS = New DataSet
      SQL = "Select * from pbstrans where CustCode = '" & EscSqlLiteral(Trim(CsgnList)) & "' and (ID LIKE 'CG*' and Area='" & EscSqlLiteral(CsgnFrom) & "' and ToArea='TRNST' and InvNo='" & EscSqlLiteral(Trim(getO(velvatixO, 1, "InvNo"))) & "') order by Duedate desc"
      ' Looks up the header transaction whose ID is CG followed by the trimmed invoice number for
      ' this customer; only whether a row exists is used.
      SQL = "Select * from Pbstrans where ID='CG" & EscSqlLiteral(Trim(getO(velvatixO, 1, "InvNo"))) & "' and CustCode = '" & EscSqlLiteral(Trim(CsgnList)) & "'"
      VelvatixTransDS = getD(SQL)
      If VelvatixTransDS.Tables(0).Rows.Count > 0 Then
        ' Re-points this invoice's CG transactions from CsgnFrom that still show TRNST so they
        ' show the destination area CsgnList.
        SQL = "Update Pbstrans set ToArea ='" & EscSqlLiteral(CsgnList) & "' where CustCode = '" & EscSqlLiteral(Trim(CsgnList)) & "' and (ID LIKE 'CG*' and Area='" & EscSqlLiteral(CsgnFrom) & "' and ToArea='TRNST' and InvNo='" & EscSqlLiteral(Trim(getO(velvatixO, 1, "InvNo"))) & "')"
        putD(SQL)
      End If

      Apcost = 0
      ' j stays 1, so updateLcnSQL below receives the supplied quantity unchanged.
      j = 1
      'Calc cost for stkO()
      For i = 1 To stkO.Length - 1
        Updated = False
        ' Lines whose part is empty or only spaces do not sort above Space(20) and are skipped.
        If getO(stkO, i, "Part") > Space(20) Then
          ProdDS = New DataSet
          PartSide = Trim(getO(stkO, i, "Part"))
          ProdDS = getD("Select Part,InStkQty,AveCost,Location from Product where Part ='" & EscSqlLiteral(PartSide) & "'")
          ' A part missing from Product is skipped entirely: no consignment, product or Stktrans
          ' changes are made for it.
          If ProdDS.Tables(0).Rows.Count > 0 Then
            ' Supp is the quantity moved and PreTax the unit cost that feeds the averages below.
            Csgnfr = Val(getO(stkO, i, "Supp"))
            FromQty = Val(getO(stkO, i, "PreTax"))
            ' Apportions header freight by line value, per unit: Freight 50, SubTotal 1000, Nett
            ' 200, Supp 4 gives 50*200/1000/4 = 2.5. The positive checks keep both divisors
            ' non-zero.
            If BusinfoDS.Tables(0).Rows(0).Item("BranchTransferFreight") = True And (Val(getO(velvatixO, 1, "Freight")) > 0 And Val(getO(velvatixO, 1, "SubTotal")) > 0 And Val(getO(stkO, i, "Supp")) > 0) Then
              FreightCost = Val(getO(velvatixO, 1, "Freight")) * Val(getO(stkO, i, "Nett")) / Val(getO(velvatixO, 1, "SubTotal")) / Val(getO(stkO, i, "Supp"))
            Else
              FreightCost = 0
            End If

            'ProdCsgn To Calc
            CsgnDS = New DataSet
            CsgnDS = getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost,Location from ProdCsgn where Part ='" & EscSqlLiteral(PartSide) & "' and Area ='TRNST'")
            ' The transit row is created when missing so the update and the row read below have
            ' something to act on.
            If CsgnDS.Tables(0).Rows.Count = 0 Then
              putD("Insert Into ProdCsgn (Part, Area) Values ('" & EscSqlLiteral(PartSide) & "','" & "TRNST" & "')")
              CsgnDS = getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost,Location from ProdCsgn where Part ='" & EscSqlLiteral(PartSide) & "' and Area ='TRNST'")
            End If
            'update prodCsgn From Qty
            c = "Update ProdCsgn Set"
            ' Takes the moved quantity out of transit and recalculates InStkVal in the same
            ' statement.
            c = c & " InStkQty = InStkQty -" & Val(getO(stkO, i, "Supp"))
            c = c & ",InStkVal = InStkQty * AveCost"
            c = c & " where Part ='" & EscSqlLiteral(PartSide) & "' and Area ='" & "TRNST" & "'"
            putD(c)
            ' Taken from the transit row as read before the update above.
            AvcCostDiv = Val(CsgnDS.Tables(0).Rows(0).Item("InStkQty") & "") - Val(getO(stkO, i, "Supp"))
            AvcCostDivUp = Val(CsgnDS.Tables(0).Rows(0).Item("InStkQty") & "") - Val(getO(stkO, i, "Supp"))

            'Destination Averager

            CsgnTo = CsgnList

            CsgnDSTo = New DataSet
            ' Fetches the destination consignment row, creating it below when missing, before its
            ' quantity and cost are read.
            CsgnDSTo = getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost from ProdCsgn where Part ='" & EscSqlLiteral(PartSide) & "' and Area ='" & EscSqlLiteral(CsgnTo) & "'")
            If CsgnDSTo.Tables(0).Rows.Count = 0 Then
              putD("Insert Into ProdCsgn (Part, Area) Values ('" & EscSqlLiteral(PartSide) & "','" & EscSqlLiteral(CsgnTo) & "')")
              CsgnDSTo = getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost from ProdCsgn where Part ='" & EscSqlLiteral(PartSide) & "' and Area ='" & EscSqlLiteral(CsgnTo) & "'")
            End If

            ' AvcCostDivIn and CsgnTot hold the destination quantity and average cost from before
            ' this transfer.
            AvcCostDivIn = Val(CsgnDSTo.Tables(0).Rows(0).Item("InStkQty") & "")

            CsgnTot = Val(CsgnDSTo.Tables(0).Rows(0).Item("AveCost") & "")


            AvcCostDiv = Val(CsgnDS.Tables(0).Rows(0).Item("InStkQty") & "") + Val(getO(stkO, i, "Supp"))
            ' ToQty is the destination's on-hand quantity after the transfer; it is written to
            ' Stktrans WHQty further down.
            ToQty = Val(CsgnDSTo.Tables(0).Rows(0).Item("InStkQty") & "") + Val(getO(stkO, i, "Supp"))

            c = "Update ProdCsgn Set"
            c = c & " InStkQty = InStkQty +" & Val(getO(stkO, i, "Supp"))

            ' Cost fields change only for a positive quantity; otherwise only InStkQty and
            ' InStkVal change.
            If Csgnfr > 0 Then
              c = c & ",LastCost =" & (FromQty + FreightCost)
              TotalCost = Val(CsgnDSTo.Tables(0).Rows(0).Item("InStkQty") & "") + Val(getO(stkO, i, "Supp"))

              ' An empty, zero-cost or sub-1 destination takes the incoming unit cost. Otherwise
              ' the costs are weighted: 10 on hand at 5.00 plus 4 at 7 + 2.5 freight gives (50 +
              ' 38) / 14 ≈ 6.29.
              If CsgnTot = 0 Or AvcCostDivIn < 1 Or TotalCost < 1 Then
                c = c & ",AveCost =" & (FromQty + FreightCost)
              Else
                c = c & ",AveCost =" & ((AvcCostDivIn * CsgnTot) + (Csgnfr * (FromQty + FreightCost))) / TotalCost
              End If
            End If
            c = c & ",InStkVal = InStkQty * AveCost"
            c = c & " where Part ='" & EscSqlLiteral(PartSide) & "' and Area ='" & EscSqlLiteral(CsgnTo) & "'"

            putD(c)

            'Stock Loc Enabling
            If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True AndAlso BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
              putD("Update ProdCsgn Set Location = 'TBA' where Part ='" & EscSqlLiteral(PartSide) & "' and Area ='" & EscSqlLiteral(CsgnTo) & "' and Location<'0'")
              putD("Update Product Set Location = 'TBA' where Part ='" & EscSqlLiteral(PartSide) & "' and Location<'0'")
              ' Delivery to the warehouse area CsgnWH uses the product's location; any other area
              ' uses the transit row's location.
              If CsgnTo = CsgnWH Then
                rc = updateLcnSQL(PartSide, CsgnTo, Trim(ProdDS.Tables(0).Rows(0).Item("Location") & ""), (Val(getO(stkO, i, "Supp")) * j))
              Else
                rc = updateLcnSQL(PartSide, CsgnTo, Trim(CsgnDS.Tables(0).Rows(0).Item("Location") & ""), (Val(getO(stkO, i, "Supp")) * j))
              End If
            End If

            'Update WH Table
            s = "Update Product Set"
            ' Product InStkQty is set to the SQL expression addCsgnSQL builds for this part.
            s = s & " InStkQty =" & addCsgnSQL(PartSide)

            stkQty = Val(ProdDS.Tables(0).Rows(0).Item("InStkQty") & "")
            ' The product's own average cost is reworked only when freight applies. Example: 6 on
            ' hand at 8.00 plus 4 at 9.5 gives (48 + 38) / 10 = 8.6.
            If FreightCost > 0 Then
              AvcCostDivUp = Val(ProdDS.Tables(0).Rows(0).Item("InStkQty") & "") + Csgnfr
              TotalCost = Val(ProdDS.Tables(0).Rows(0).Item("AveCost") & "")
              If TotalCost = 0 Or stkQty < 1 Or AvcCostDivUp < 1 Then
                s = s & ",AveCost =" & (FromQty + FreightCost)
              Else
                s = s & ",AveCost =" & ((stkQty * TotalCost) + (Csgnfr * (FromQty + FreightCost))) / AvcCostDivUp
              End If
            End If
            s = s & " where Part ='" & EscSqlLiteral(PartSide) & "'"
            putD(s)

            ' Re-points this invoice's CG stock transactions from transit to CsgnList.
            s = "Update Stktrans Set"
            s = s & " TOArea ='" & EscSqlLiteral(CsgnList) & "'"
            s = s & " where Reference = '" & EscSqlLiteral(Trim(CsgnList)) & "' and (ID LIKE 'CG*' and FromArea='" & EscSqlLiteral(CsgnFrom) & "' and ToArea='TRNST' and InvNo='" & EscSqlLiteral(Trim(getO(velvatixO, 1, "InvNo"))) & "')"
            putD(s)
            ' Re-points the CT line for this part and records the destination quantity after the
            ' transfer.
            s = "Update Stktrans Set"
            s = s & " TOArea ='" & EscSqlLiteral(CsgnList) & "'"
            s = s & ",WHQty =" & ToQty                             ' From in WHQty field for the Csgn Qty on hand
            s = s & " where Reference = '" & EscSqlLiteral(Trim(CsgnList)) & "' and (ID LIKE 'CT*' and FromArea='" & EscSqlLiteral(CsgnFrom) & "' and ToArea='TRNST' and InvNo='" & EscSqlLiteral(Trim(getO(velvatixO, 1, "InvNo"))) & "' and Part='" & EscSqlLiteral(PartSide) & "')"
            putD(s)
          End If
        End If
      Next
      ' Any exception stops the loop part way. Statements already run by putD stay applied, and
      ' the caller gets False with errorMessage set.
      Return True
    Catch e As Exception
      errorMessage = e.Message
      Return False
    End Try

  End Function
#End Region
#Region " SOReduce "
  ''' <summary>
  ''' An unknown UID returns True with nothing changed. Prodset is edited where it already stands,
  ''' so the caller must have it positioned on the order's part.
  ''' </summary>
  Private Function SOReduceDAO(ByVal UID As Double, ByVal ReduceQty As Single) As Boolean
    Try
      Dim PostoArea As String
      PostoArea = CsgnList
      StkOrderSet.Seek("=", UID)
      If StkOrderSet.NoMatch = False Then
        If EditRec(StkOrderSet) = False Then Throw New Exception("Error SOReduce " & errorMessage)
        ' Caps the reduction at the ordered quantity so Ord cannot go negative: Ord 5 and
        ' ReduceQty 8 leave Ord 0 and Nett 0.
        If ReduceQty > Val(StkOrderSet.Fields("Ord").Value & "") Then ReduceQty = Val(StkOrderSet.Fields("Ord").Value & "")
        StkOrderSet.Fields("Ord").Value = Val(StkOrderSet.Fields("Ord").Value & "") - ReduceQty
        StkOrderSet.Fields("Nett").Value = Val(StkOrderSet.Fields("Ord").Value & "") * Val(StkOrderSet.Fields("Price").Value & "")
        StkOrderSet.Fields("Supp").Value = Val(StkOrderSet.Fields("Ord").Value & "")
        If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error SOReduce " & errorMessage)
        If EditRec(Prodset) = False Then Throw New Exception("Error SOReduce " & errorMessage)
        Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - ReduceQty
        Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
        If UpdateRec(Prodset) = False Then Throw New Exception("Error SOReduce " & errorMessage)
        If CsgnYN = True Then
          ' The consignment row is found by part and CsgnList. Its SuppOrdVal is priced with the
          ' product's LastCost.
          CsgnSet.Seek("=", Trim(StkOrderSet.Fields("Part").Value & ""), PostoArea)
          If CsgnSet.NoMatch = False Then
            If EditRec(CsgnSet) = False Then Throw New Exception("Error SOReduce " & errorMessage)
            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - ReduceQty
            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error SOReduce " & errorMessage)
          End If
        End If
      End If
      Return True
    Catch e As Exception
      errorMessage = e.Message
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Mirrors SOReduceDAO in SQL, except that an unknown UID throws and returns False.
  ''' </summary>
  Private Function SOReduceSQL(ByVal UID As Double, ByVal ReduceQty As Single) As Boolean
    Try
      Dim PostoArea As String
      PostoArea = CsgnList
      Dim SelS As String
      Dim SelDS As New DataSet
      SelS = "Select Part,Ord,Supp,Price,Nett from Stktrans where UID = " & UID
      SelDS = getD(SelS)
      If SelDS.Tables(0).Rows.Count = 0 Then Throw New Exception("UID not found " & UID)
      ' Caps the reduction at Ord, as in the DAO version; the capped value also feeds the product
      ' and consignment updates.
      If ReduceQty > Val(SelDS.Tables(0).Rows(0).Item("Ord") & "") Then ReduceQty = Val(SelDS.Tables(0).Rows(0).Item("Ord") & "")
      s = "Update Stktrans Set"
      s = s & " Ord = Ord -" & ReduceQty
      ' Nett comes from the Ord value read above, e.g. Ord 5 reduced by 2 at Price 10 gives 30.
      s = s & ",Nett =" & ((Val(SelDS.Tables(0).Rows(0).Item("Ord") & "") - ReduceQty) * Val(SelDS.Tables(0).Rows(0).Item("Price") & ""))
      s = s & ",Supp = Ord "
      s = s & "where UID =" & UID
      putD(s)
      s = "Update Product Set"
      s = s & " SuppOrdQty = SuppOrdQty -" & ReduceQty
      s = s & ",SuppOrdVal = SuppOrdQty * LastCost"
      s = s & " where Part ='" & EscSqlLiteral(Trim(SelDS.Tables(0).Rows(0).Item("Part") & "")) & "'"
      putD(s)
      ' Unlike the DAO version, ProdCsgn values SuppOrdQty with its own LastCost.
      If CsgnYN = True Then
        c = "Update ProdCsgn Set"
        c = c & " SuppOrdQty = SuppOrdQty -" & ReduceQty
        c = c & ",SuppOrdVal = SuppOrdQty * LastCost"
        c = c & " where Part ='" & EscSqlLiteral(Trim(SelDS.Tables(0).Rows(0).Item("Part") & "")) & "' and Area ='" & EscSqlLiteral(PostoArea) & "'"
        putD(c)
      End If
      Return True
    Catch e As Exception
      errorMessage = e.Message
      Return False
    End Try
  End Function
#End Region
#Region " Ave Vehicle Costs "
  ''' <summary>
  ''' Works only when the vehicle for this stock ID has both a make and a model; otherwise it
  ''' returns True without changes.
  ''' </summary>
  Private Function AveVehiclesCostDAO(ByVal Part As String) As Boolean
    Dim MakeStr As String
    Dim ModelStr As String
    Dim AveCostTotal As Double
    Dim AveCostCount As Integer
    Dim s As String
    Dim OrdSet As DAO.Recordset = Nothing
    Try
      s = "Select * from Vehicle where StockID ='" & EscSqlLiteral(Part) & "'"
      OrdSet = Pbsdb.OpenRecordset(s)
      If OrdSet.RecordCount > 0 Then
        MakeStr = Trim(OrdSet.Fields("Make").Value & "")
        ModelStr = Trim(OrdSet.Fields("Model").Value & "")
        AveCostTotal = 0
        AveCostCount = 0
        If MakeStr > "" And ModelStr > "" Then
          ' Gathers every vehicle of the same make and model that has a stock ID sorting above
          ' '0'.
          s = "Select * from Vehicle where Make='" & EscSqlLiteral(MakeStr) & "' and Model='" & EscSqlLiteral(ModelStr) & "' and StockID >'0' Order By Rego"
          OrdSet.Close()
          OrdSet = Nothing
          OrdSet = Pbsdb.OpenRecordset(s)
          If OrdSet.RecordCount > 0 Then
            OrdSet.MoveFirst()
            ' First pass sums AveCost over products with exactly one unit in stock; other
            ' quantities are ignored.
            Do While OrdSet.EOF = False
              Prodset.Seek("=", OrdSet.Fields("StockID").Value & "")
              If Prodset.NoMatch = False Then
                If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                  AveCostTotal += (Val(Prodset.Fields("AveCost").Value & "") * Val(Prodset.Fields("InStkQty").Value & ""))
                  AveCostCount += 1
                End If
              End If
              OrdSet.MoveNext()
            Loop
            ' Needs at least two qualifying vehicles. Costs of 10000, 12000 and 14000 give each
            ' vehicle 12000.
            If AveCostTotal > 0 And AveCostCount > 1 Then
              OrdSet.MoveFirst()
              Do While OrdSet.EOF = False
                Prodset.Seek("=", OrdSet.Fields("StockID").Value & "")
                If Prodset.NoMatch = False Then
                  If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                    If EditRec(Prodset) = False Then Throw New Exception("Error AveVehicleCosts " & errorMessage)
                    Prodset.Fields("AveCost").Value = AveCostTotal / AveCostCount
                    If UpdateRec(Prodset) = False Then Throw New Exception("Error AveVehicleCosts " & errorMessage)
                  End If
                End If
                OrdSet.MoveNext()
              Loop
            End If
          End If
        End If
      End If
      Return True
    Catch e As Exception
      errorMessage = e.Message
      Return False
    Finally
      ' Closes whichever recordset is open last, including after an error.
      If OrdSet IsNot Nothing Then OrdSet.Close()
    End Try
  End Function
#End Region
End Class

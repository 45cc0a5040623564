Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Drawing.Printing
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Math


Partial Public Class Online
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Records where a part is kept within an area and, when BusInfo.SyncLocationQty is on, makes
    ''' the counted total the part's stock and logs a stocktake transaction. The caller sends a new
    ''' barcode, location and description, plus dx. In dx, lines are split by the "~|" marker and
    ''' fields by "~_", one line per location giving its new and previous location and quantity.
    ''' Product details are saved first; each location line then updates or moves its ProdLcn row
    ''' while the new quantities are summed into the total that replaces ProdCsgn or Product stock.
    ''' The result is "Success", or "!" followed by the error message.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateProdLcnDX(ByVal db As String, ByVal dx As String, ByVal prt As String, ByVal descr As String, ByVal barcode As String, ByVal lcn As String, ByVal area As String) As String
        Dim DE As New DAO.DBEngine
        Dim rsInfo As DAO.Recordset
        Dim rsProdLcn As DAO.Recordset
        Dim rsProdCsgn As DAO.Recordset
        Dim rsVELVATIXInfo As DAO.Recordset
        Dim rsBusInfo As DAO.Recordset
        Dim rsProduct As DAO.Recordset
        Dim rsStkTrans As DAO.Recordset

        Dim iDb As Integer

        iDb = 0

        Dim intLines As Integer
        Dim prevPart As String = ""
        Dim strLocation As String
        Dim dblInStkQty As Single
        Dim prevLocation As Object
        Dim dblPrevLoc As Object
        Dim DB5 As DAO.Database
        Dim lngWHQty As Single = 0
        Dim lngNewQty As Single
        Dim dblWHQty As Single
        Dim area_in As String

        ' A "^" in dx stands for "&" and is restored before anything else.
        dx = dx.Replace("^", "&")
        ' The database is opened for writing, and it and all recordsets are opened before the Try.
        ' A bad path or password therefore raises a fault to the caller instead of returning "!"
        ' text.
        DB5 = DE.OpenDatabase(db, False, False, ";pwd=" & dbPwd)

        rsInfo = DB5.OpenRecordset("Info")
        rsVELVATIXInfo = DB5.OpenRecordset("VELVATIXInfo")
        rsBusInfo = DB5.OpenRecordset("BusInfo")
        rsProduct = DB5.OpenRecordset("Product")
        rsProdCsgn = DB5.OpenRecordset("ProdCsgn")
        rsStkTrans = DB5.OpenRecordset("Stktrans")
        rsProdLcn = DB5.OpenRecordset("ProdLcn")

        rsProduct.Index = "Part"
        rsProdCsgn.Index = "Part"
        rsProdLcn.Index = "Part"

        Try
            iDb = -1

            Dim c149 As String = Chr(149)
            Dim c151 As String = Chr(151)
            Dim c155 As String = Chr(155)

            ' The escapes are replaced in this order so that a doubled "~~" is consumed before
            ' "~_" or "~|" can claim its second tilde. For example, "a~~_b" becomes "a", Chr(149),
            ' "_b" and is not split.
            dx = dx.Replace("~~", c149)
            dx = dx.Replace("~_", c151)
            dx = dx.Replace("~|", c155)
            Dim aryTest() As String = dx.Split(Chr(155))

            Dim strBuffer As String
            Dim aryBuffer() As String
            Dim ctr, upp As Integer
            Dim aryReturn() As String
            strBuffer = aryTest(0)
            aryBuffer = strBuffer.Split(Chr(151))
            upp = 0
            upp = aryBuffer.GetUpperBound(0)
            ReDim aryReturn(upp)
            ctr = 0
            For ctr = 0 To upp
                aryReturn(ctr) = aryBuffer(ctr)
            Next

            intLines = aryTest.GetUpperBound(0)

            area_in = area

            ''start part!!

            rsProduct.Seek("=", prt)
            ' Only non-blank values overwrite BarCode, Location and Descr, so a blank argument
            ' keeps the stored value. An unknown part throws before any location is written.
            If rsProduct.NoMatch = False Then
                EditRec(rsProduct)

                If Trim(barcode) > "" Then
                    rsProduct.Fields("BarCode").Value = Trim(barcode)
                End If

                If Trim(lcn) > "" Then
                    rsProduct.Fields("Location").Value = Trim(lcn)
                End If

                If Trim(descr) > "" Then
                    rsProduct.Fields("Descr").Value = Trim(descr)
                End If

                UpdateRec(rsProduct)

            Else
                Throw New System.Exception("Part Not Found :" & prt)
            End If

            Dim x As Integer
            dblWHQty = 0
            lngNewQty = 0
            For x = 1 To intLines
                Dim strBuf As String = aryTest(x)
                Dim aryBuf() As String = strBuf.Split(Chr(151))
                ' A line with fewer than two fields ends the loop. Other lines are read at indexes
                ' 1 to 4, with index 0 ignored, so each needs at least five fields.
                If aryBuf.Length < 2 Then
                    Exit For
                End If
                prevPart = prt
                strLocation = Trim(aryBuf(1))
                dblInStkQty = Val(aryBuf(2))
                prevLocation = Trim(aryBuf(3))
                dblPrevLoc = Val(aryBuf(4))

                dblWHQty = dblWHQty + dblInStkQty
                lngNewQty = lngNewQty + dblPrevLoc

                ' A moved location deletes its old ProdLcn row: "B2" qty 5 with previous "A1" qty
                ' 5 removes the A1 row and writes B2.
                If strLocation <> prevLocation And prevLocation > "" Then
                    rsProdLcn.Seek("=", prevPart, area_in, prevLocation)
                    If rsProdLcn.NoMatch = False Then DeleteRec(rsProdLcn)
                End If

                If strLocation <> "" Then
                    rsProdLcn.Seek("=", prt, area_in, strLocation)

                    ' With no area, a second Seek also finds rows stored with a Null CsgnArea.
                    If rsProdLcn.NoMatch And area_in = "" Then
                        rsProdLcn.Seek("=", prt, System.DBNull.Value, strLocation)
                    End If

                    If rsProdLcn.NoMatch Then
                        AddNewRec(rsProdLcn)
                        rsProdLcn.Fields("Part").Value = prt
                        rsProdLcn.Fields("CsgnArea").Value = area_in
                    Else
                        EditRec(rsProdLcn)
                    End If

                    rsProdLcn.Fields("Location").Value = strLocation
                    rsProdLcn.Fields("InstkQty").Value = dblInStkQty
                    ' LastUpdated gets Info's VelvatixDate only when the location or the quantity
                    ' changed, so "A1" 5 with previous "A1" 5 keeps its old date.
                    If strLocation <> prevLocation Or Val(dblPrevLoc) <> Val(dblInStkQty) Then
                        rsProdLcn.Fields("LastUpdated").Value = rsInfo.Fields("VelvatixDate").Value
                    End If

                    UpdateRec(rsProdLcn)
                End If 'strLocation != ""
            Next

            ' As an Integer, the old quantity is rounded to a whole number before it is compared
            ' with dblWHQty.
            Dim lngInStkQtyOld As Integer
            ' Auto Generate STOCKTAKE Transaction only if SyncLocationQty is true in BusInfo
            If rsBusInfo.Fields("SyncLocationQty").Value = True Then
                ' With an area, the counted total becomes that area's ProdCsgn stock, and the
                ' product's InStkQty is then taken from addCsgn.
                If area_in > "" Then
                    rsProdCsgn.Seek("=", prt, area_in)
                    If Not rsProdCsgn.NoMatch Then
                        If EditRec(rsProdCsgn) = False Then Throw New System.Exception("Locking Error-Edit" & rsProdCsgn.Name)
                    Else
                        If AddNewRec(rsProdCsgn) = False Then Throw New System.Exception("Locking Error-AddNew" & rsProdCsgn.Name)
                        rsProdCsgn.Fields("Part").Value = prt
                        rsProdCsgn.Fields("Area").Value = area_in
                    End If
                    lngInStkQtyOld = Val(rsProdCsgn.Fields("InStkQty").Value & "")
                    rsProdCsgn.Fields("InStkQty").Value = dblWHQty
                    If UpdateRec(rsProdCsgn) = False Then Throw New System.Exception("Locking Error-UpdateRec" & rsProdCsgn.Name)

                    rsProduct.Seek("=", prt)
                    If Not rsProduct.NoMatch Then
                        EditRec(rsProduct)
                        rsProduct.Fields("InStkQty").Value = addCsgn(prt, DB5)
                        ' Free stock is stock less customer and job orders, each valued at
                        ' AveCost: InStkQty 10, CustOrdQty 3, JCOrdQty 2 and AveCost 4 give
                        ' LocalQty 5, LocalVal 20 and InStkVal 40.
                        rsProduct.Fields("LocalQty").Value = Val(rsProduct.Fields("InStkqty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("JCOrdQty").Value & "")
                        rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("LocalQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                        rsProduct.Fields("InStkVal").Value = Val(rsProduct.Fields("Instkqty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                        rsProduct.Fields("STUpdated").Value = rsInfo.Fields("VelvatixDate").Value
                        rsProduct.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
                        rsProduct.Fields("BatchNo").Value = rsInfo.Fields("RecBatchNo").Value
                        If UpdateRec(rsProduct) = False Then Throw New System.Exception("Locking Error-UpdateRec" & rsProduct.Name)
                    End If
                Else 'area_in > ""
                    ' Without an area, the total is written straight to the product's InStkQty,
                    ' with the old value read just before it is replaced.
                    rsProduct.Seek("=", prt)
                    If Not rsProduct.NoMatch Then
                        If EditRec(rsProduct) = False Then Throw New System.Exception("Locking Error-Edit" & rsProduct.Name)
                        rsProduct.Fields("LocalQty").Value = dblWHQty - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("JCOrdQty").Value & "")
                        lngInStkQtyOld = Val(rsProduct.Fields("InStkQty").Value & "")
                        rsProduct.Fields("InStkQty").Value = dblWHQty
                        rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("LocalQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                        rsProduct.Fields("InStkVal").Value = Val(rsProduct.Fields("InStkQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                        rsProduct.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
                        rsProduct.Fields("BatchNo").Value = rsInfo.Fields("RecBatchNo").Value
                        If UpdateRec(rsProduct) = False Then Throw New System.Exception("Locking Error-UpdateRec" & rsProduct.Name)
                    End If
                End If
                ' Auto generate STOCKTAKE transaction
                If dblWHQty <> lngInStkQtyOld Then
                    'adding stock take transactions
                    If AddNewRec(rsStkTrans) = False Then Throw New System.Exception("Locking Error-AddNew" & rsStkTrans.Name)
                    ' Supp holds the change, positive or negative: counting 12 against 10 held
                    ' gives Supp 2 and Nett 2 × AveCost. When GLSalesYN is set, Reference becomes
                    ' "STOCKTAKE+" and GLStatus is also set.
                    rsStkTrans.Fields("TrnType").Value = "ST"
                    rsStkTrans.Fields("ID").Value = "ST"
                    rsStkTrans.Fields("Reference").Value = "STOCKTAKE"
                    If rsVELVATIXInfo.Fields("GLSalesYN").Value = True Then
                        rsStkTrans.Fields("Reference").Value = "STOCKTAKE+"
                        rsStkTrans.Fields("GLStatus").Value = "VELVATIX"
                    End If
                    rsStkTrans.Fields("Desc").Value = rsProduct.Fields("Descr").Value & ""
                    ' DueDate is today's server date written as dd/MMM/yyyy text, not Info's
                    ' VelvatixDate.
                    rsStkTrans.Fields("DueDate").Value = Format(Now.Date, "dd/MMM/yyyy")
                    rsStkTrans.Fields("Part").Value = prt
                    rsStkTrans.Fields("Supp").Value = dblWHQty - lngInStkQtyOld
                    rsStkTrans.Fields("Price").Value = Val(rsProduct.Fields("AveCost").Value & "")
                    rsStkTrans.Fields("Nett").Value = Val(rsProduct.Fields("AveCost").Value & "") * Val(rsStkTrans.Fields("Supp").Value & "")
                    rsStkTrans.Fields("InStkQty").Value = rsProduct.Fields("InStkQty").Value
                    rsStkTrans.Fields("WHQty").Value = dblWHQty
                    rsStkTrans.Fields("FromArea").Value = area_in
                    rsStkTrans.Fields("EnteredFrom").Value = "PDA"
                    rsStkTrans.Fields("BatchNo").Value = Val(rsInfo.Fields("RecBatchNo").Value & "")
                    If UpdateRec(rsStkTrans) = False Then Throw New System.Exception("Locking Error-Update" & rsStkTrans.Name)
                End If
            End If


            ' Each record was saved when it was edited, with no enclosing transaction, so a
            ' failure partway leaves the earlier saves in place.
            rsProduct.Close()
            rsProdCsgn.Close()
            rsProdLcn.Close()
            rsInfo.Close()
            rsBusInfo.Close()
            rsVELVATIXInfo.Close()
            DB5.Close()

            Return Trim("Success")
        Catch ex As Exception
            DB5.Close()

            Return "!" & ex.Message
        End Try

    End Function


End Class

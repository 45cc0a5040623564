Imports System.Web.Services

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Takes a DataSet whose first table lists order rows by Barcode, Part and Ord, and fills each
    ''' row's description, reference price, customer price, discount and stock figures from the
    ''' VELVATIX database for the given customer. Failures are reported only through DataSetName,
    ''' which then starts with "!".
    ''' </summary>
    <WebMethod()> _
    Public Function GetProductStatusDS(ByVal ds As DataSet, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As DataSet
        Dim dbPbo As DAO.Database
        Dim dbVelvatix As DAO.Database

        Dim FSA As DAO.Recordset
        Dim FocusWH As String
        Dim HasCsgn As Boolean
        Dim FCA As DAO.Recordset
        Dim FCA2 As DAO.Recordset

        Dim CustCD As DAO.Recordset
        Dim PInfo As DAO.Recordset
        Dim VELVATIXInfo As DAO.Recordset

        Dim StrSearch As String
        Dim Part As String, barcode As String
        Dim SortOrder As String
        Dim ordNo As Integer
        Dim brxEngine As DAO.DBEngine

        Dim RTotalRec As Integer

        Try
            brxEngine = New DAO.DBEngine

            Dim LocPrice As Double

            Dim ProdGroup As String

            FocusWH = ""

            ' The location is normalised as in GetProductRefStatus: "./" means relative to the
            ' application base directory, a dotted name without backslashes becomes a path, and
            ' empty means c:\pbsvb.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            dbVelvatix = brxEngine.OpenDatabase(DBLocation + "\VELVATIX.Mdb", False, True, ";pwd=" + dbPwd)
            dbPbo = brxEngine.OpenDatabase(DBLocation + "\PBO.Mdb", False, True, ";pwd=" + dbPwd)

            PInfo = dbVelvatix.OpenRecordset("Select * From Info")
            VELVATIXInfo = dbVelvatix.OpenRecordset("Select * From VELVATIXInfo")

            CustCD = dbVelvatix.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")

            FSA = dbVelvatix.OpenRecordset("Product")
            FSA.Index = "BarCode"

            FCA = dbVelvatix.OpenRecordset("ProdCsgn")
            FCA.Index = "Part"

            ' The warehouse comes from the Info consignment setting unless WHArea holds more than
            ' one character after trimming, so a single-character WHArea is ignored.
            FocusWH = Trim(PInfo!CsgnWH & "")
            If Len(Trim(WHArea)) > 1 Then FocusWH = WHArea
            HasCsgn = Trim(PInfo!CsgnYN)

            ' An unknown customer returns the input rows untouched, with only DataSetName set to
            ' the marker.
            If CustCD.RecordCount = 0 Then
                PInfo.Close()
                CustCD.Close()
                FSA.Close()
                dbVelvatix.Close()
                dbPbo.Close()

                ds.DataSetName = "!CustomerNotFound"
                Return ds
            End If

            ' Get related CustPrce based on CustCode
            SortOrder = "ASC"
            StrSearch = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(CustCD!Custcode & ""), "'", "''") & "'"
            ' When the customer prices as another customer, that customer's rows are added, and
            ' the sort direction is chosen so they come first: CustCode "B1" with PriceAs "A1"
            ' sorts ascending to put A1 first, and CustCode "A1" with PriceAs "B1" sorts
            ' descending to put B1 first.
            If Trim(CustCD!PriceAs & "") > "" Then
                If Trim(CustCD!PriceAs & "") > Trim(CustCD!Custcode & "") Then
                    SortOrder = "DESC"
                Else
                    SortOrder = "ASC"
                End If
                StrSearch = StrSearch & " or CustCode = '" & Replace(CustCD!PriceAs & "", "'", "''") & "'"
            End If
            StrSearch = StrSearch & " ORDER BY CustCode " & SortOrder & " , [Group] ASC, QtyPrice ASC"

            FCA2 = dbVelvatix.OpenRecordset(StrSearch)
            ' The total row count decides below whether this one price list serves every row or is
            ' reopened for each product.
            RTotalRec = FCA2.RecordCount

            For j As Integer = 0 To ds.Tables(0).Rows.Count - 1
                Dim brecFind As Boolean
                brecFind = False

                ' Barcode, Part and Ord must exist in the first table; a missing column or null
                ' value throws, and the whole call then reports the error through DataSetName.
                barcode = Trim(ds.Tables(0).Rows(j).Item("Barcode"))
                Part = Trim(ds.Tables(0).Rows(j).Item("Part"))
                ordNo = Val(ds.Tables(0).Rows(j).Item("Ord"))

                'Find the product by barcode, falling back to the part number
                If barcode > "" Then
                    ' The index is set again on every row because the part fallback leaves FSA on
                    ' the Part index.
                    FSA.Index = "Barcode"
                    FSA.Seek("=", barcode)
                    If FSA.NoMatch = True Then
                        If Part > "" Then
                            FSA.Index = "Part"
                            FSA.Seek("=", Part)
                        End If
                    End If
                    If FSA.NoMatch = False Then brecFind = True
                Else
                    If Part > "" Then
                        FSA.Index = "Part"
                        FSA.Seek("=", Part)
                        If FSA.NoMatch = False Then brecFind = True
                    End If
                End If

                If brecFind = False Then
                    ' An unmatched row only gets the Not Found description; its price and stock
                    ' columns stay as supplied.
                    ds.Tables(0).Rows(j).Item("Description") = "Not Found"
                Else
                    ds.Tables(0).Rows(j).Item("Part") = fnPad(FSA!Part & "")
                    ds.Tables(0).Rows(j).Item("Description") = fnPad(FSA!Descr & "")

                    ds.Tables(0).Rows(j).Item("RefPrice") = Format(Val(FSA!Price1 & ""), "#####0.00")
                    ds.Tables(0).Rows(j).Item("Disc") = ""

                    ' With more than 20 price rows, the list is reopened for each product and
                    ' narrowed to rows for its price group or its own part number, where the group
                    ' is the product's price level, preferred supplier or group code depending on
                    ' the Info and VELVATIXInfo settings.
                    If RTotalRec > 20 Then
                        FCA2.Close()
                        If PInfo!PriceLvl = True Then
                            ProdGroup = Trim(FSA!PriceLvl & "")
                        Else
                            If VELVATIXInfo!PriceBySupplier = True Then
                                ProdGroup = Trim(FSA!PrefSupp & "")
                            Else
                                ProdGroup = Trim(FSA!GrpCode & "")
                            End If
                        End If
                        SortOrder = "ASC"

                        StrSearch = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(CustCD!Custcode & ""), "'", "''") & "'"
                        StrSearch = StrSearch & " and ([Group]='" & Replace(ProdGroup, "'", "''") & "' or Part = '" & Replace(FSA!Part & "", "'", "''") & "')"
                        If Trim(CustCD!PriceAs & "") > "" Then
                            If Trim(CustCD!PriceAs & "") > Trim(CustCD!Custcode & "") Then
                                SortOrder = "DESC"
                            Else
                                SortOrder = "ASC"
                            End If
                            StrSearch = StrSearch & " or CustCode = '" & Replace(CustCD!PriceAs & "", "'", "''") & "'"
                        End If
                        StrSearch = StrSearch & " ORDER BY CustCode " & SortOrder & " , [Group] ASC, QtyPrice ASC"
                        FCA2 = dbVelvatix.OpenRecordset(StrSearch)
                    End If

                    ordNo = Val(ds.Tables(0).Rows(j).Item("Ord"))
                    CRefPrice = Val(FSA!Price1 & "")

                    'PRICE: Base
                    LocPrice = Val(FSA!Price1 & "") 'after calculation proceed as LocPrice
                    ' CustomerDisc is cleared before the pricing calls and copied into Disc
                    ' afterwards, so whatever CalcPrice or SpecPrice leave in it becomes the row's
                    ' discount.
                    CustomerDisc = ""

                    LocPrice = CalcPrice(CustCD!PriceLvl & "", LocPrice, PInfo, FSA, CustCD, VELVATIXInfo, FCA2)
                    ' SpecPrice starts from the price CalcPrice returned and also receives the
                    ' row's Ord value.
                    LocPrice = SpecPrice(CustCD!PriceLvl & "", LocPrice, PInfo, FSA, CustCD, VELVATIXInfo, FCA2, ordNo)

                    ' A customer rebate lowers the price unless the product's price level is N,
                    ' for example 50 with a rebate of 10 gives 45.
                    If Val(CustCD!Rebate & "") <> 0 And Trim(FSA!PriceLvl & "") <> "N" Then
                        LocPrice = LocPrice * (100 - Val(CustCD!Rebate & "")) / 100
                        LocPrice = Rounding(LocPrice, 0.01)
                    End If
                    ' A markup applies only for price level N or Y, so a Y product gets the rebate
                    ' and then the markup: 45 with a markup of 20 gives 54.
                    If Val(FSA!Markup & "") <> 0 And (Trim(FSA!PriceLvl & "") = "N" Or Trim(FSA!PriceLvl & "") = "Y") Then
                        LocPrice = LocPrice * (100 + Val(FSA!Markup & "")) / 100
                        LocPrice = Rounding(LocPrice, 0.01)
                    End If

                    ds.Tables(0).Rows(j).Item("Price") = Format(LocPrice, "#####0.00")
                    ds.Tables(0).Rows(j).Item("InStkQty") = Format(Val(FSA!InStkQty & ""), "#####0")
                    ' Available subtracts customer-ordered and back-ordered quantities from stock,
                    ' for example 20 − 5 − 3 gives 12.
                    ds.Tables(0).Rows(j).Item("Available") = Val(FSA!InStkQty & "") - Val(FSA!CustOrdQty & "") - Val(FSA!BkOrdQty & "")
                    ds.Tables(0).Rows(j).Item("Disc") = CustomerDisc

                    ' With consignment on and one warehouse chosen, stock comes from that
                    ' warehouse's ProdCsgn row, keyed on part and warehouse, while order
                    ' quantities still come from the product master; with no row for the
                    ' warehouse, both figures show 0.
                    If HasCsgn = True And FocusWH > "" And UCase(FocusWH) <> "ALL" Then
                        FCA.Seek("=", FSA!Part & "", FocusWH)
                        If FCA.NoMatch = False Then
                            ds.Tables(0).Rows(j).Item("InStkQty") = Val(FCA!Instkqty & "")
                            ds.Tables(0).Rows(j).Item("Available") = Val(FCA!InStkQty & "") - Val(FSA!CustOrdQty & "") - Val(FSA!BkOrdQty & "")
                        Else
                            ds.Tables(0).Rows(j).Item("InStkQty") = 0
                            ds.Tables(0).Rows(j).Item("Available") = 0
                        End If
                    End If

                End If
            Next

            PInfo.Close()
            VELVATIXInfo.Close()
            CustCD.Close()
            FSA.Close()
            FCA2.Close()

            dbVelvatix.Close()
            dbPbo.Close()

            Return ds
        Catch ex As Exception
            ' The error text is cut to its first 49 characters after the "!" prefix.
            ds.DataSetName = "!" & Mid(ex.Message, 1, 49)

            Return ds
        End Try
    End Function

End Class

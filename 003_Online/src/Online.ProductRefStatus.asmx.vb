Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports System.Xml.Serialization
Imports System.IO
Imports System.Math
Imports System.Web.Mail
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports TalviTo.GMT
Imports M4US


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Takes an order string whose lines are separated by "~|" and fields by "~_", looks up each
    ''' line's part in the RefPart table and returns the same string with description, status,
    ''' price, cost and quantities filled in; any exception returns "! " followed by its message
    ''' instead.
    ''' </summary>
    <WebMethod()> Public Function GetProductRefStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As String

        Dim QuotePrice As Double
        Dim dbRef As DAO.Database
        Dim dbOrders As DAO.Database
        Dim rs As DAO.Recordset
        Dim rsTemp As DAO.Recordset
        Dim pFound As Boolean
        Dim ii As Integer
        Dim I0 As Object = 0
        Dim I1 As Object = 1
        Dim I2 As Object = 2
        Dim I3 As Object = 3
        Dim I4 As Object = 4
        Dim I5 As Object = 5
        Dim I6 As Object = 6
        Dim I7 As Object = 7
        Dim I8 As Object = 8
        Dim I9 As Object = 9
        Dim I10 As Object = 10
        Dim I11 As Object = 11
        Dim I12 As Object = 12
        Dim dBel As New DAO.DBEngine
        Dim Rest As String
        Dim dbSale As DAO.Database
        Dim dtCust As DataTable = New DataTable
        Dim dsTemp As DataSet = New DataSet
        Dim pPart() As String
        Dim pArr() As String
        Dim pIgnore As Boolean
        Dim Part As String
        Dim BoxQty As String
        Dim ItemTotal As String
        Dim Sc As Integer
        Dim rStream As StreamReader
        Dim rOrder As String


        Try

            ' An empty dx is replaced by the contents of the order file when it exists; if dx is
            ' Nothing and the file is missing, the Replace below throws and the caller gets the "!
            ' " error string.
            If String.IsNullOrEmpty(dx) AndAlso File.Exists("c:\ab_order.txt") Then
                rStream = File.OpenText("c:\ab_order.txt")
                rOrder = rStream.ReadToEnd()
                dx = rOrder
                rStream.Close()
            End If
            dx = dx.Replace(vbCr, "")
            dx = dx.Replace(vbLf, "")

            ' A location starting with "./" is made relative to the application's base directory,
            ' for example "./data/x" becomes the base directory followed by "data\x".
            If Left$(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A nonblank name with no backslash is read as dotted segments, so "data.sub" becomes
            ' "data\sub", while a name with no dot, such as "data", becomes "\data".
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Each database is opened shared and read-only with the same password, and the Finally
            ' block closes whichever ones were opened.
            dbRef = dBel.OpenDatabase(DBLocation & "\VELVATIXRef.Mdb", False, True, ";pwd=" & dbPwd)
            dbSale = dBel.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            dbOrders = dBel.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)

            ' The BarCode index lets Seek find a RefPart row by barcode inside the loop.
            rs = dbRef.OpenRecordset("RefPart")
            rs.Index = "BarCode"


            QuotePrice = 0
            Rest = Chr(149)
            ItemTotal = Chr(151)
            BoxQty = Chr(155)
            ' The two-character separators become single characters so Split can break on them;
            ' they are turned back into "~_" and "~|" when the result is rebuilt.
            dx = dx.Replace("~~", Rest)
            dx = dx.Replace("~_", ItemTotal)
            dx = dx.Replace("~|", BoxQty)

            ' Element 0 is a header and is skipped by the loop; in each later line, fields 1 and 2
            ' hold the part and a possible barcode, and reading field 2 throws if a line has fewer
            ' than three fields.
            pArr = dx.Split(BoxQty)
            For Sc = 1 To pArr.GetUpperBound(0)
                pPart = pArr(Sc).Split(ItemTotal)
                Part = pPart(I1)
                Rest = Trim(pPart(I2))

                pIgnore = False
                ' Field 2 counts as a barcode only when it is 10 to 13 characters long and every
                ' character is a digit; the loop stops at the first other character.
                If Len(Rest) >= 10 And Len(Rest) <= 13 Then
                    pFound = True
                    For ii = 1 To Len(Rest)

                        If Mid$(Rest, ii, 1) >= "0" And Mid$(Rest, ii, 1) <= "9" Then
                            pFound = True

                        Else
                            pFound = False


                            Exit For
                        End If
                    Next ii
                    If pFound = True Then
                        ' A barcode match fills part, description, price, cost and status and sets
                        ' pIgnore so the part-number lookup is skipped; writing field 12 throws if
                        ' the line has fewer than 13 fields.
                        rs.Seek("=", Rest)
                        If rs.NoMatch = False Then
                            pIgnore = True
                            pPart(I1) = fnPad(rs.Fields("Part").Value & "")
                            pPart(I3) = fnPad(rs.Fields("Desc").Value & "")
                            pPart(I7) = Format(Val(rs.Fields("PriceA").Value & ""), "#####0.00")
                            pPart(I12) = ""

                            Dim NoOfQty As Integer
                            Dim PackSize As Double
                            NoOfQty = Val(pPart(I5))
                            PackSize = Val(rs.Fields("PackSize").Value & "")
                            ' The quantity is rounded up to a whole number of packs, for example 7
                            ' with a pack size of 6 gives 12, and fields 5 and 6 both take it; an
                            ' exact multiple is left as is.
                            If PackSize > 1 Then
                                If Int(NoOfQty / PackSize) <> (NoOfQty / PackSize) Then
                                    NoOfQty = ((Int(NoOfQty / PackSize) + 1) * PackSize)
                                    pPart(I5) = CStr(NoOfQty)
                                    pPart(I6) = CStr(NoOfQty)
                                End If
                            End If

                            ' CRefPrice and CustomerDisc are class-level fields, so these values
                            ' are left there after the line is handled.
                            CRefPrice = Val(rs.Fields("PriceA").Value & "")
                            Dim pCost As Double
                            pCost = Val(rs.Fields("Cost").Value & "")
                            CustomerDisc = ""
                            pPart(I9) = Format(pCost, "#####0.00")
                            pPart(I4) = Trim(rs.Fields("Status").Value & "")
                        End If
                    End If
                End If

                If pIgnore = False Then
                    ' Without a barcode match the part number is searched, ignoring rows with
                    ' status DTS; MoveLast makes RecordCount the full count, and only exactly one
                    ' row is accepted, so no row and several rows both end as not found.
                    rsTemp = dbRef.OpenRecordset("Select * from RefPart where Part ='" & Part.Replace("'", "''") & "' and (Status<>'DTS')")
                    If rsTemp.RecordCount > 0 Then
                        rsTemp.MoveLast()
                        If rsTemp.RecordCount = 1 Then
                            pPart(I1) = fnPad(rsTemp.Fields("Part").Value & "")
                            ' Unlike the barcode path, this path also writes the stored barcode
                            ' back into field 2.
                            pPart(I2) = fnPad(rsTemp.Fields("BarCode").Value & "")
                            pPart(I3) = fnPad(rsTemp.Fields("Desc").Value & "")
                            pPart(I7) = Format(Val(rsTemp.Fields("PriceA").Value & ""), "#####0.00")
                            pPart(I12) = ""

                            Dim NoOfQty As Integer
                            Dim PackSize As Double
                            NoOfQty = Val(pPart(I5))
                            PackSize = Val(rsTemp.Fields("PackSize").Value & "")
                            If PackSize > 1 Then
                                If Int(NoOfQty / PackSize) <> (NoOfQty / PackSize) Then
                                    NoOfQty = ((Int(NoOfQty / PackSize) + 1) * PackSize)
                                    pPart(I5) = CStr(NoOfQty)
                                    pPart(I6) = CStr(NoOfQty)
                                End If
                            End If

                            CRefPrice = Val(rsTemp.Fields("PriceA").Value & "")
                            Dim pCost As Double
                            pCost = Val(rsTemp.Fields("Cost").Value & "")
                            CustomerDisc = ""
                            pPart(I9) = Format(pCost, "#####0.00")
                            pPart(I4) = Trim(rsTemp.Fields("Status").Value & "")
                            pIgnore = True
                        End If
                    End If
                    rsTemp.Close()

                    ' An unmatched line keeps its other fields and gets the marker description and
                    ' status X.
                    If pIgnore = False Then
                        pPart(I3) = "***Not Found"
                        pPart(I4) = "X"
                    End If
                End If

                ' Each line is rejoined with "~_"; the header was never split, so its field
                ' separators are restored separately before all lines are joined with "~|".
                pArr(Sc) = String.Join("~_", pPart)
            Next
            pArr(0) = pArr(0).Replace(ItemTotal, "~_")
            dx = String.Join("~|", pArr)

            rs.Close()

            Return dx

        Catch ex As Exception
            Return "! " & ex.Message
        Finally
            If dbRef IsNot Nothing Then dbRef.Close()
            If dbSale IsNot Nothing Then dbSale.Close()
            If dbOrders IsNot Nothing Then dbOrders.Close()
        End Try


    End Function

End Class

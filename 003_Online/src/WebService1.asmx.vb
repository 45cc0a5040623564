Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Reads a pipe-delimited text file and inserts or updates one RefPart row per line, keyed by
    ''' OEM, filling SubCategory from the Category table. Every 1000 counted lines it reports
    ''' progress through UpdateProgress, which can end the loop early. It returns "Success", or "!"
    ''' followed by the error message.
    ''' </summary>
    <WebMethod()> _
    Public Function ImportProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean)
        Dim MfgCode As String
        Dim Desc As String
        Dim OEM As String
        Dim Part As String
        Dim MartBrand As String
        Dim dbsAcs As DAO.DBEngine = New DAO.DBEngine
        Dim Cat As String
        Dim GroupCode As String
        Dim db1, db2, db3 As DAO.Database
        Dim rs1, rs2, rs3 As DAO.Recordset
        Dim f As Long
        Dim MartStatus As String
        Dim tmp As String
        Dim msg As String
        Dim tmp1 As String
        Dim OEMNew As Integer
        Dim OEMCols(11) As String
        Dim col As String
        Dim InPriceBalance, InQtyBalance As Single
        Dim Qty As Single
        Dim InPrice As Single
        Dim InCost, InQty, InValue As Single
        Dim RecCount As Long
        Dim QtyCount, OrdCount As Long
        Dim src As IO.StreamReader
        Dim XML, status, Path As String
        Dim f1 As Long
        Try
            src = IO.File.OpenText(fle)
            f1 = 0
            OrdCount = 0
            QtyCount = 0

            Dim dbName As String = UCase(db)

            Dim pipeDb As String = dbName.Replace("VELVATIX", "PBZ")
            db1 = dbsAcs.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
            rs1 = db1.OpenRecordset("RefPart")
            ' Seek only works on a table-type recordset with an Index set, so each recordset picks
            ' the index its lookups below rely on.
            rs1.Index = "OEM"

            rs2 = db1.OpenRecordset("Category")
            rs2.Index = "GroupCode"

            ' The first line is read and discarded as a header row.
            col = src.ReadLine
            Do
                col = src.ReadLine
                If col Is Nothing Then Exit Do
                Dim s As String = col
                Dim CR As Char = "|"
                OEMCols = s.Split(CR)
                ' Lines with fewer than 12 fields are skipped before RecCount is incremented, so
                ' they do not count toward progress.
                If OEMCols.Length < 12 Then Continue Do
                MartStatus = OEMCols(0).ToString.Replace("""", "")
                OEM = OEMCols(1).ToString.Replace("""", "")
                Part = OEMCols(2).ToString.Replace("""", "")
                Desc = OEMCols(3).ToString.Replace("""", "")
                GroupCode = OEMCols(4).ToString.Replace("""", "")
                MartBrand = OEMCols(5).ToString.Replace("""", "")
                status = OEMCols(6).ToString.Replace("""", "")
                ' Val reads the leading number from the text, so "12.50" gives 12.5 and
                ' non-numeric text gives 0.
                InCost = Val(OEMCols(7).ToString.Replace("""", ""))
                InQty = Val(OEMCols(8).ToString.Replace("""", ""))
                MfgCode = OEMCols(9).ToString.Replace("""", "")
                Cat = OEMCols(10).ToString.Replace("""", "")
                InPrice = Val(OEMCols(11).ToString.Replace("""", ""))

                ' Only OEM codes longer than 9 characters are written, but shorter ones still
                ' count toward RecCount.
                If Len(OEM) > 9 Then

                    rs1.Seek("=", OEM)

                    ' When no row has this OEM, a new row is added; otherwise the existing row is
                    ' edited.
                    If rs1.NoMatch = True Then
                        rs1.AddNew()

                    Else
                        rs1.Edit()
                    End If

                    rs1.Fields("OEM").Value = OEM
                    ' An empty string sorts below ".", so blank columns leave the field untouched
                    ' on an edited row. Mid truncates to the column's defined size: a 30-character
                    ' description in a 25-character field keeps its first 25.
                    If OEM > "." Then
                        rs1.Fields("BarCode").Value = Mid(OEM, 1, rs1.Fields("BarCode").Size)
                    End If
                    If Part > "." Then
                        rs1.Fields("Part").Value = Mid(Part, 1, rs1.Fields("Part").Size)
                    End If
                    If Desc > "." Then
                        rs1.Fields("Desc").Value = Mid(Desc, 1, rs1.Fields("Desc").Size)
                    End If
                    If MartBrand > "." Then
                        rs1.Fields("Brand").Value = Mid(MartBrand, 1, rs1.Fields("Brand").Size)
                    End If
                    ' "N" maps to STK and "O" maps to ORD. Any other status leaves the Status
                    ' field as it was and only increments f1.
                    If status = "N" Then
                        QtyCount = QtyCount + 1
                        rs1.Fields("Status").Value = "STK"

                    ElseIf status = "O" Then
                        rs1.Fields("Status").Value = "ORD"
                        OrdCount = OrdCount + 1
                    Else
                        f1 = f1 + 1
                    End If
                    rs1.Fields("Cost").Value = InCost
                    rs1.Fields("PriceA").Value = InPrice
                    ' PackSize is written only when the quantity exceeds 1. For example, 6 is
                    ' stored as "6".
                    If InQty > 1 Then
                        rs1.Fields("PackSize").Value = Mid(Trim(InQty.ToString), 1, rs1.Fields("PackSize").Size)
                    End If


                    If Cat > "." Then
                        rs1.Fields("Category").Value = Mid(Cat, 1, rs1.Fields("Category").Size)
                    End If
                    rs1.Fields("MfgCode").Value = "AUTBRA"
                    ' Seek ">=" lands on the first key at or after the four-character prefix. The
                    ' StartsWith test then confirms a real prefix match. For example, "BRKP01"
                    ' seeks "BRKP" and accepts "BRKP10" but rejects "BRKQ00".
                    rs2.Seek(">=", Mid(GroupCode, 1, 4))
                    If rs2.NoMatch = False AndAlso UCase(rs2.Fields("GroupCode").Value & "").StartsWith(UCase(Mid(GroupCode, 1, 4))) Then
                        If rs2.Fields("SubCategoryName").Value > "." Then
                            rs1.Fields("SubCategory").Value = rs2.Fields("SubCategoryName").Value
                        End If
                    Else
                        tmp = "1"
                    End If
                    ' Update commits the pending AddNew or Edit. Without it, the change would be
                    ' lost at the next Seek.
                    rs1.Update()

                End If
                RecCount += 1
                If RecCount Mod 1000 = 0 Then
                    ' A False result means a cancel was requested. The loop ends early, but the
                    ' method still closes everything and returns "Success".
                    If UpdateProgress("FileUpdate", RecCount) = False Then Exit Do
                End If

            Loop


            rs1.Close()
            rs2.Close()
            db1.Close()


            Return "Success"

        Catch ex As Exception
            ' Closes whatever was opened before the failure. The "!" prefix marks the result as an
            ' error, as DisplayProgress also does.
            CloseQuietly(rs1, rs2, db1)
            Return "!" & ex.Message
        Finally
            CloseQuietly(src)
        End Try

    End Function

    ''' <summary>
    ''' Writes ProgressCount for the FileUpdate row in Progress.mdb, creating the row if it is
    ''' missing. A stored value of -1 means DisplayProgress requested a cancel: the value is reset
    ''' to 0 and False is returned. Any exception returns True, so a progress failure never stops
    ''' the import.
    ''' </summary>
    Private Function UpdateProgress(ByVal TaskID As String, ByVal ProgressCount As Single) As Boolean
        Dim dbsAcs As DAO.DBEngine = New DAO.DBEngine
        Dim dbCommand As DAO.Database
        Dim rsCommand As DAO.Recordset
        dbCommand = dbsAcs.OpenDatabase(AppDomain.CurrentDomain.BaseDirectory & "Progress.mdb", False, False, ";pwd=" & dbPwd)
        rsCommand = dbCommand.OpenRecordset("Status")
        rsCommand.Index = "TaskID"
        rsCommand.Seek("=", "FileUpdate")
        Try

            If rsCommand.NoMatch = False Then
                ' Appending "" turns a Null field into an empty string before it is compared with
                ' the -1 cancel marker.
                If LCase(rsCommand.Fields("ProgressCount").Value & "") = -1 Then
                    EditRec(rsCommand)
                    rsCommand.Fields("ProgressCount").Value = 0
                    UpdateRec(rsCommand)
                    Return False

                Else
                    EditRec(rsCommand)
                End If

            Else
                AddNewRec(rsCommand)
                rsCommand.Fields("TaskID").Value = TaskID
            End If

            ' This line is reached for both edited and newly added rows.
            rsCommand.Fields("ProgressCount").Value = ProgressCount
            UpdateRec(rsCommand)

            Return True
        Catch wException As Exception
            Return True
        Finally
            CloseQuietly(rsCommand, dbCommand)
        End Try

    End Function

    ''' <summary>
    ''' Calls Close late-bound on each non-Nothing argument and ignores its exceptions, so one
    ''' failed close does not prevent the rest.
    ''' </summary>
    Private Sub CloseQuietly(ByVal ParamArray objs() As Object)
        For Each obj As Object In objs
            Try
                If obj IsNot Nothing Then obj.Close()
            Catch
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Returns the trimmed ProgressCount for TaskID, "" when no row exists, or "!" plus the message
    ''' on error. With CancelTask set, it writes -1, which UpdateProgress detects at its next
    ''' 1000-line checkpoint.
    ''' </summary>
    <WebMethod()> _
    Public Function DisplayProgress(ByVal TaskID As String, ByVal CancelTask As Boolean)
        Dim dbsAcs As DAO.DBEngine = New DAO.DBEngine
        Dim dbCommand As DAO.Database
        Dim rsCommand As DAO.Recordset
        Dim count As String
        dbCommand = dbsAcs.OpenDatabase(AppDomain.CurrentDomain.BaseDirectory & "Progress.mdb", False, False, ";pwd=" & dbPwd)
        rsCommand = dbCommand.OpenRecordset("Status")
        rsCommand.Index = "TaskID"
        rsCommand.Seek("=", TaskID)
        Try
            If rsCommand.NoMatch = False Then
                ' The count is read before any cancel is written, so the caller gets the last
                ' progress value rather than -1.
                count = Trim(rsCommand.Fields("ProgressCount").Value & "")
                If CancelTask Then
                    EditRec(rsCommand)
                    rsCommand.Fields("ProgressCount").Value = -1
                    UpdateRec(rsCommand)
                End If
            Else
                count = ""
            End If
        Catch wException As Exception
            rsCommand.Close()
            dbCommand.Close()
            Return "!" & wException.Message

        End Try
        rsCommand.Close()
        dbCommand.Close()

        Return count
    End Function

End Class

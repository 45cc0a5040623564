Imports System.Data.SqlClient
Imports System.Data
Imports System.IO
Imports System.Net.Mail


Public Module VELVATIX

    ' PEACH QUICK STOCK VELVATIX SYSTEM
    '    MODULE     ....   VELVATIX Module
    '    PURPOSE    ....
    '                 Module for storing variables and subroutines required for the VELVATIX
    '                 APPLICATION
    ' -----------------------------------------------------------------------------------
    Public errorMessage As String

    Public conn As SqlConnection        ' SQL Server Database object
    Public selCmd As SqlCommand         ' SQL Server Select Command Object
    Public updCmd As SqlCommand         ' SQL Server Update Statement
    Public da As SqlDataAdapter         ' SQL Server Select Data Adapter

    Public w As StreamWriter            ' Diagnostic/Error Text File

    ''' <summary>
    ''' These separators split a text table into tables, columns and rows. Chr above 127 maps
    ''' through the system ANSI code page, so both ends must build them the same way.
    ''' </summary>
    Public splitTables As String = Microsoft.VisualBasic.Chr(149)       ' Value 149
    Public splitColumns As String = Microsoft.VisualBasic.Chr(151)      ' Value 151
    Public splitRows As String = Microsoft.VisualBasic.Chr(155)         ' Value 155

    Sub Qrec(ByVal tbl As DAO.Recordset, ByVal fld As String, ByVal SrchFor As String, ByVal qty As Double)
        ' This function is designed to add a Quantity to a record field 
        tbl.Fields(fld).Value = Val(tbl.Fields(fld).Value & "") + qty

    End Sub

    Public Function UpdateRec(ByVal tbl As DAO.Recordset)
        Dim k As Integer
        Dim Retries As Integer = 0
        UpdateRec = True        ' Assume that the Update Works
        errorMessage = ""
        Do
            Try
                tbl.Update(1, False)     ' Page no 7 of Access 2000
                ' Record Locking .... See Barden Page 509
                Exit Do
            Catch ex As Exception
                ' Retries starts at 0, so there are five attempts in all: the first plus four
                ' retries, with a wait before each retry. Only the last failure's message is kept.
                If Retries <= 3 Then        ' We try four times
                    Delay()
                    Retries = Retries + 1
                Else
                    errorMessage = ex.Message
                    UpdateRec = False
                    Exit Do
                End If
            End Try

        Loop
    End Function

    Function AddNewRec(ByVal tbl As DAO.Recordset)
        Dim Retries As Integer = 0
        AddNewRec = True        ' Assume that the Update Works
        errorMessage = ""
        Do
            Try
                tbl.AddNew()     ' Page no 7 of Access 2000
                ' Record Locking .... See Barden Page 509
                Exit Do
            Catch ex As Exception
                If Retries <= 3 Then        ' We try four times
                    Delay()
                    Retries = Retries + 1
                Else
                    errorMessage = ex.Message
                    AddNewRec = False
                    Exit Do
                End If
            End Try
        Loop
    End Function

    Function EditRec(ByVal tbl As DAO.Recordset)
        Dim Retries As Integer = 0
        EditRec = True        ' Assume that the Update Works
        errorMessage = ""
        Do
            Try
                tbl.Edit()      ' Put the record in Edit status prior to performing the update
                ' Record Locking .... See Barden Page 509
                Exit Do
            Catch ex As Exception
                If Retries <= 3 Then        ' We try four times
                    Delay()
                    Retries = Retries + 1
                Else
                    errorMessage = ex.Message
                    EditRec = False
                    Exit Do
                End If
            End Try
        Loop
    End Function

    Function DeleteRec(ByVal tbl As DAO.Recordset)
        Dim Retries As Integer = 0
        DeleteRec = True        ' Assume that the Update Works
        errorMessage = ""
        Do
            Try
                tbl.Delete()      ' Delete the current record
                ' Record Locking .... See Barden Page 509
                Exit Do
            Catch ex As Exception
                If Retries <= 3 Then        ' We try four times
                    Delay()
                    Retries = Retries + 1
                Else
                    errorMessage = ex.Message
                    DeleteRec = False
                    Exit Do
                End If
            End Try

        Loop
    End Function

    Private Sub Delay()
        ' Delay for One second
        Dim dt As Double
        Dim t As Integer
        ' CInt rounds to the nearest second, so the wait lasts between about 0.5 and 1.5 seconds.
        ' The loop keeps the thread busy for the whole wait.
        t = CInt(Now.TimeOfDay.TotalSeconds)
        Do
            dt = t
        Loop Until Math.Abs(Now.TimeOfDay.TotalSeconds - dt) >= 1         ' This will take one second 

    End Sub

    Private Sub CloseQuietly(ByVal o As Object)
        ' Close a DAO object, ignoring one that is missing or already closed
        Try
            If Not o Is Nothing Then o.Close()
        Catch
        End Try
    End Sub

    Public Function getO(ByVal tbl() As String, ByVal rw As Integer, ByVal fld As String) As String

        ' Retreive the current value of parameter fld from Table 1
        Dim i As Integer = 0
        Dim Flds() As String
        Dim Dta() As String
        fld = LCase(fld)
        ' Row 0 is the header row of column names, matched case-insensitively, and the first match
        ' wins. A missing column returns "", the same as an empty value.
        Dim Field() As String = (LCase(tbl(0)).Split(splitColumns))

        For i = 0 To Field.Length - 1
            If Field(i) = fld Then
                Dta = tbl(rw).Split(splitColumns)
                getO = Dta(i)       ' Function returns value
                Exit Function
            End If
        Next
        getO = ""       ' Not found so assume null

    End Function

    Public Function putO(ByVal tbl() As String, ByVal rw As Integer, ByVal fld As String, ByVal Value As String) As Boolean
        ' Update the value of parameter fld to the string in Value
        Dim i As Integer = 0
        Dim Flds() As String
        Dim Dta() As String

        fld = LCase(fld)
        Dim Field() As String = (LCase(tbl(0)).Split(splitColumns))

        For i = 0 To Field.Length - 1
            If Field(i) = fld Then
                Dta = tbl(rw).Split(splitColumns)
                Dta(i) = Value
                ' Arrays are reference types, so the caller's row is changed even though tbl is
                ' passed ByVal. Value must not contain the column separator, or it would add
                ' columns to the row.
                tbl(rw) = String.Join(splitColumns, Dta)
                putO = True         ' Value found
                Exit Function
            End If
        Next
        putO = False       ' Not found so assume write failed

    End Function

    Public Sub Qtrn(ByVal tbl As DAO.Recordset, ByVal fld As String, ByVal Tvalue As String)
        ' Type 10 is the DAO text type. The value is cut to the field size before trimming, so
        ' with Size 5 "  abcdef" is stored as "abc". A blank value is stored as Null.
        If tbl.Fields(fld).Type = 10 Then ' The length Edit
            If Trim(Tvalue) > "" Then       ' Only Store when there is something there
                tbl.Fields(fld).Value = Trim(Left(Tvalue, tbl.Fields(fld).Size))
            Else
                tbl.Fields(fld).Value = DBNull.Value
            End If
        Else                                ' If the field has not been defined to be 
            tbl.Fields(fld).Value = Tvalue  ' limited intentionally 
        End If
    End Sub

    Public Function Rounding(ByVal temp As Double, ByVal RoundTo As Single) As Double
        ' Function Rounds the dtaTotal variable
        ' This function digitizes the total to the nearest penny.
        Dim t As Double
        Dim sign As Integer = 1            ' Determine Sign
        ' Amounts beyond plus or minus 9,999,999 are returned unrounded.
        If temp > 9999999 Or temp < -9999999 Then
            Return temp
        End If
        t = temp

        If temp < 0 Then
            sign = -1
        End If
        temp = Math.Abs(temp)                       ' Get Absolute Value
        ' RoundTo is compared exactly as a Single, so callers must pass one of these literal step
        ' values.
        If RoundTo = 0.01F Then
            ' Halves round away from zero because the sign is put back afterwards. For example,
            ' 2.346 gives Int(235.1) / 100 = 2.35, and -2.346 gives -2.35.
            temp = Int((temp + 0.005) * 100) / 100 * sign
        End If
        If RoundTo = 0.05F Then
            ' For example, 2.33 gives Int(2.355 * 20) = Int(47.1) = 47, and 47 / 20 = 2.35.
            temp = Int((temp + 0.025) * 20) / 20 * sign
        End If

        If RoundTo = 0.055F Then
            ' Rounds up to the next 0.05 step rather than to the nearest. For example, 2.31 gives
            ' Int(46.2 + 0.99) = 47, and 47 / 20 = 2.35.
            temp = Int((temp * 20) + 0.99) / 20 * sign
        End If

        If RoundTo = 0.1F Then
            ' For example, 2.34 gives Int(2.39 * 10) = 23, so the result is 2.3.
            temp = Int((temp + 0.05) * 10) / 10 * sign
        End If

        Return temp

    End Function

    Function StorePostingData(ByVal dbLocation As String, ByVal dbPwd As String, ByVal dx As String, ByVal TransactionType As String) As Boolean

        ' Create the Database Objects
        Dim DBEngine As DAO.DBEngine
        Dim Pbsdb As DAO.Database
        Dim postdb As DAO.Database

        Dim Businfoset As DAO.Recordset
        Dim Datafset As DAO.Recordset
        Dim P As Double         ' Posting Register number

        Try
            DBEngine = New DAO.DBEngine

            ' A missing posting database is created by copying the empty PBZPost.Mdb template, so
            ' that template must exist in dbLocation.
            If Not System.IO.File.Exists(dbLocation & "\VELVATIXPost.Mdb") Then
                ' Perform Code to create the Database and all table structures, Indexes and
                ' data/ Easiest is to copy the Empty Schema file to the destination file ...
                FileSystem.FileCopy(dbLocation & "\PBZPost.Mdb", dbLocation & "\VELVATIXPost.Mdb")
            End If


            ' Open the databases ....

            postdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIXPost.Mdb", False, False, ";pwd=" & dbPwd)
            Datafset = postdb.OpenRecordset("PostData")     ' This is the data file 

            Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            Businfoset = Pbsdb.OpenRecordset("BusInfo")     ' This is the Control Information file

            ' Add the data to this database 
            If Not AddNewRec(Datafset) Then Throw New Exception(errorMessage) ' Add a posting record
            ' Next, the posting date
            Datafset.Fields("PostingDate").Value = Now.Date.ToString("dd/MMM/yyyy")
            Datafset.Fields("PostingData").Value = dx ' Post the posting data
            Datafset.Fields("TransactionType").Value = TransactionType
            ' UID is read after AddNew and before Update. This is the number written to BusInfo as
            ' LastPostingUID, so the read must stay ahead of the BusInfo edit.
            P = Datafset.Fields("UID").Value
            If Not UpdateRec(Datafset) Then Throw New Exception(errorMessage)

            ' We modify the Businfoset here

            Businfoset.MoveFirst()
            If Not EditRec(Businfoset) Then Throw New Exception(errorMessage)
            Businfoset.Fields("LastPostingUID").Value = P
            If Not UpdateRec(Businfoset) Then Throw New Exception(errorMessage)


            ' Close the Database 
            Datafset.Close()
            postdb.Close()

            Businfoset.Close()
            Pbsdb.Close()

            StorePostingData = True
        Catch ex As Exception
            errorMessage = ex.Message
            StorePostingData = False
            CloseQuietly(Datafset)
            CloseQuietly(postdb)
            CloseQuietly(Businfoset)
            CloseQuietly(Pbsdb)

        End Try


    End Function

    Function OpenConnection() As Boolean

        ' Function Opens a SQL Server Connection object if one does not exist
        '  Output ... OpenConnection ..... True if Success, False is Not.
        ' ----------------------------------------------------------------------

        Try
            ' Only the first line is used as the connection string. The path is taken from the
            ' root of the current drive.
            Dim s As StreamReader = File.OpenText("\pbsvb\SQLServer.txt")
            Dim i As Integer = 0
            Dim constring As String = s.ReadLine
            s.Close()

            ' Every call creates and opens a new connection and assigns it to conn.
            conn = New SqlConnection(constring)
            conn.Open()
            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False

        End Try

    End Function

    Function CloseConnection() As Boolean

        ' Function Closes the SQL Server Connection object if it is open
        '  Output ... CloseConnection ..... True if Success, False is Not.

        Try
            If Not IsNothing(conn) = True Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End If
            ' Also returns True when no connection was ever created.
            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False

        End Try

    End Function

    Public Function getD(ByVal sql As String) As DataSet
        ' Retreives a SQL based DATASET
        selCmd = New SqlCommand(sql, conn)
        selCmd.CommandTimeout = 30
        da = New SqlDataAdapter
        da.SelectCommand = selCmd

        Dim ds As New DataSet

        Try
            da.Fill(ds, "Items")

            ds.DataSetName = "VELVATIXData"
            Return ds

        Catch ex As Exception
            ' Errors are not thrown. Callers detect them by a DataSetName that starts with "!"
            ' followed by up to 100 characters of the message.
            ds.DataSetName = "!" & Mid(ex.Message, 1, 100)

            Return (ds)
        End Try

    End Function

    Public Function putD(ByVal sql As String) As Boolean
        Try

            ' Text containing "update" or "delete" anywhere, case-insensitive and even inside a
            ' name, must also contain "where", unless it contains "info". For example, "DELETE
            ' FROM Stock" is refused, while "UPDATE BusInfo SET x=1" is queued.
            If (((InStr(LCase(sql), "update") > 0) Or (InStr(LCase(sql), "delete") > 0)) And (InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0)) Then
                ' If not an update to the Info table make this error contition are
                ' Used to reduce the probability of inadvertantly updating a record
                ' when a WHERE condition is omitted inadvertantly.
                Throw New Exception("Where statement missing in Update Command ...")
            End If

            ' Write the command to the file for processing later ...

            w.WriteLine(sql & ";")
            Return (True)

        Catch ex As Exception
            ' A refused or failed write returns False without setting errorMessage.
            Return (False)

        End Try

    End Function

    Public Function UpdateD(ByVal sql) As Integer
        ' Procedure performs the Update and Response Commands
        ' for the SQL Server Database

        Try

            updCmd = New SqlCommand(sql, conn)
            ' Returns 0 both on error and when no rows match. Only the error case sets
            ' errorMessage.
            Dim k As Integer = updCmd.ExecuteNonQuery()
            Return k

        Catch ex As Exception

            errorMessage = ex.Message
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Totals InStkQty for the part across its consignment areas, leaving out areas that match the
    ''' Like pattern. Returns 0 when there are none. Shared by UpdateGoodsin and UpdateInvoice.
    ''' </summary>
    Public Function addCsgnDAO(ByVal Pbsdb As DAO.Database, ByVal CGPart As String) As Single
        Dim CGDS As DAO.Recordset
        CGDS = Pbsdb.CreateSnapshot("Select * from ProdCsgn where Part='" & Replace(CGPart, "'", "''") & "' and Area Not Like '*%*' ")
        Dim CGqtyA As Single = 0
        addCsgnDAO = 0
        If CGDS.RecordCount > 0 Then
            CGDS.MoveFirst()
            Do While CGDS.EOF = False
                addCsgnDAO = addCsgnDAO + Val(CGDS("InStkQty").Value & "")
                CGDS.MoveNext()
            Loop
        End If
    End Function
    Public Function updateLcnDAO(ByVal Pbsdb As DAO.Database, ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        Try
            ' A blank location means the stock is not tracked by location, so this counts as
            ' success and nothing is written.
            If Trim(lcn) = "" Then
                Return True
            End If
            Dim LcnSet As DAO.Recordset
            LcnSet = Pbsdb.OpenRecordset("ProdLcn")
            LcnSet.Index = "Part"
            ' The "Part" index is sought on three values: part, area and location. A new row
            ' starts with no quantity, so Val of the empty field gives 0 and the row ends up equal
            ' to qty.
            LcnSet.Seek("=", Part, Area, lcn)
            If LcnSet.NoMatch = False Then
                VELVATIX.EditRec(LcnSet)
            Else
                VELVATIX.AddNewRec(LcnSet)
                LcnSet("Part").Value = Part
                LcnSet("CsgnArea").Value = Area
                LcnSet("Location").Value = lcn
            End If
            ' qty may be negative to take stock out of the location.
            LcnSet("InStkQty").Value = Val(LcnSet("InStkQty").Value & "") + qty
            LcnSet("LastUpdated").Value = Now
            VELVATIX.UpdateRec(LcnSet)
            Return True
        Catch EX As Exception
            VELVATIX.errorMessage = EX.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Totals InStkQty for the part across its consignment areas, leaving out areas that match the
    ''' Like pattern. Shared by UpdateGoodsin and UpdateInvoice (SQL Server path).
    ''' </summary>
    Public Function addCsgnSQL(ByVal CGPart As String) As Single
        Dim DS As New DataSet
        DS = VELVATIX.getD("Select InStkQty from ProdCsgn  where Part='" & Replace(CGPart, "'", "''") & "' and Area Not Like '*%*'")
        Dim CGqtyA As Single = 0
        addCsgnSQL = 0
        If DS.Tables(0).Rows.Count > 0 Then
            For CGIdx As Integer = 0 To DS.Tables(0).Rows.Count - 1
                addCsgnSQL = addCsgnSQL + DS.Tables(0).Rows(CGIdx)("InStkQty")
            Next CGIdx
        End If
    End Function
    ''' <summary>
    ''' Queues the change of qty in the ProdLcn row of part, area and location (inserted first when
    ''' missing). Shared by UpdateGoodsin and UpdateInvoice (SQL Server path).
    ''' </summary>
    Public Function updateLcnSQL(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        Try
            If Trim(lcn) = "" Then
                Return True
            End If

            ' A missing location row is inserted first so that the update below always finds a row
            ' to change.
            If VELVATIX.getD("Select * from ProdLcn where Part ='" & Replace(Part, "'", "''") & "' and CsgnArea ='" & Replace(Area, "'", "''") & "' and Location = '" & Replace(lcn, "'", "''") & "'").Tables(0).Rows.Count = 0 Then
                Call VELVATIX.putD("Insert into ProdLcn (Part, CsgnArea, Location) Values ('" & Replace(Part, "'", "''") & "','" & Replace(Area, "'", "''") & "','" & Replace(lcn, "'", "''") & "')")
            End If
            If qty < 0 Then
                ' The text of a negative qty already carries its minus sign, so "InStkQty  -5"
                ' subtracts 5 without a separate operator.
                Call VELVATIX.putD("Update ProdLcn Set InStkQty = InStkQty  " & qty & ",LastUpdated='" & Now.Date.ToString("dd/MMM/yyyy") & "' where Part ='" & Replace(Part, "'", "''") & "' and CsgnArea ='" & Replace(Area, "'", "''") & "' and Location = '" & Replace(lcn, "'", "''") & "'")
            Else
                Call VELVATIX.putD("Update ProdLcn Set InStkQty = InStkQty + " & qty & ",LastUpdated='" & Now.Date.ToString("dd/MMM/yyyy") & "'where Part ='" & Replace(Part, "'", "''") & "' and CsgnArea ='" & Replace(Area, "'", "''") & "' and Location = '" & Replace(lcn, "'", "''") & "'")
            End If
            Return True
        Catch EX As Exception
            VELVATIX.errorMessage = EX.Message
            Return False
        End Try
    End Function

End Module

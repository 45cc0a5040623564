Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Diagnostics
Imports System.Data.SqlClient


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Ignores ds and sets SalValMtd and PftValMtd to 0 on every Customer row in one SQL Server
    ''' transaction. It returns the elapsed milliseconds and the affected row count, or "!" and the
    ''' message when a SqlException is raised.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateSQLDS(ByVal ds As String, ByVal strCon As String) As String
        Dim connetionString As String
        ' An empty strCon falls back to the "UpdateSQLDS" entry among the configured connection
        ' strings.
        If strCon = "" Then connetionString = ConfigurationManager.ConnectionStrings("UpdateSQLDS").ConnectionString Else connetionString = strCon
        Using cnn As SqlConnection = New SqlConnection(connetionString)
            cnn.Open()
            Dim rowcount As Integer
            Dim sql As String
            Dim rowCnt As Integer
            Dim cmd As SqlCommand = cnn.CreateCommand()

            ' Start a local transaction.
            Dim sqlTran As SqlTransaction = cnn.BeginTransaction("SampleTransaction")

            ' Enlist a command in the current transaction.
            cmd.Connection = cnn
            ' SqlClient requires a command on a connection that has a pending local transaction to
            ' carry that transaction, or ExecuteNonQuery throws.
            cmd.Transaction = sqlTran

            Dim stopWatch = New Stopwatch()
            stopWatch.Start()

            Try
                ' The loop runs once, so rowcount holds the rows that single UPDATE touched.
                For rowCnt = 1 To 1

                    sql = "Update Customer Set SalValMtd =0,PftValMtd=0"
                    cmd.CommandText = sql
                    rowcount = cmd.ExecuteNonQuery()

                Next
                sqlTran.Commit()

            Catch sqx As SqlException
                ' Rolling back leaves every customer's totals as they were when the update fails.
                sqlTran.Rollback()
                Return "!" & sqx.Message
            Finally
                ' Finally closes the connection on both paths, so the code after the Try only
                ' reads the stopwatch and rowcount.
                cnn.Close()
            End Try

            stopWatch.Stop()
            ' Str gives a positive number a leading space, so a result reads like "Success ms=12
            ' Rows= 340".
            Return "Success ms=" & stopWatch.ElapsedMilliseconds & " Rows=" & Str(rowcount)
        End Using

    End Function


    ''' <summary>
    ''' Opens the Access database at db with dbPwd and writes UID into the first Businfo row. It
    ''' returns "Success", or "!" and the message after CloseQuietly releases whatever was opened.
    ''' </summary>
    Private Function UpdatePostingUID(ByVal UID As Double, ByVal db As String) As String
        Dim tblbinf As DAO.Recordset = Nothing
        Dim Dbs As DAO.Database = Nothing
        Try
            Dim wrkspce As DAO.DBEngine
            wrkspce = New DAO.DBEngineClass
            Dim i As Integer
            i = 0
            Dbs = wrkspce.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
            tblbinf = Dbs.OpenRecordset("Businfo")
            tblbinf.MoveFirst()
            EditRec(tblbinf)
            tblbinf.Fields("UID").Value = UID
            UpdateRec(tblbinf)
            tblbinf.Close()
            Dbs.Close()
            Return "Success"
        Catch ex As Exception
            CloseQuietly(tblbinf, Dbs)
            Return "!" & ex.Message
        End Try

    End Function

End Class

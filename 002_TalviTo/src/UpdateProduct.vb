''' <summary>
''' Applies a delimited transaction string to records in a password-protected DAO database, and
''' reports progress through the Status property and its StatusChanged event. Callers set dbLocation
''' and dxTransaction, then call ProcessTransaction. ProcessTransaction unescapes the text into
''' tables, rows and columns, and hands each table block to UpdateData through the shared dataO
''' field. UpdateData opens the database, seeks the record on its UID index and writes each column
''' converted by field type. Errors are caught and shown as a Status starting with "!" rather than
''' thrown.
''' </summary>
Public Class UpdateProduct
    Public Event StatusChanged(ByVal value As String)
    Private _dbLocation, _dxTransaction, _Status As String
    Private _PostingUID As Double
    Private dataO() As String
    Private dbPwd As String = "<db-password>"
    Private dbOpen As Boolean = False
    Private DBEngine As DAO.DBEngine
    Private Pbsdb As DAO.Database
    Private ps As DAO.Recordset

    Public Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set(value As String)
            _dbLocation = value
        End Set
    End Property
    Public Property dxTransaction As String
        Get
            Return _dxTransaction
        End Get
        Set(value As String)
            _dxTransaction = value
        End Set
    End Property
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            ' The event fires before _Status is assigned, so a handler that reads Status still
            ' sees the previous value; setting the same text again raises nothing.
            If Not value = _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Public Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(value As Double)
            _PostingUID = value
        End Set
    End Property

    Public Sub New()
        ' Initialize DAO.
        DBEngine = New DAO.DBEngine
    End Sub

    Public Sub ProcessTransaction()
        Dim sa() As String, s As String
        Try
            s = _dxTransaction
            If s > "" Then
                ' Marker pairs are rewritten to the split delimiters before any splitting, and "^"
                ' becomes "&".
                s = s.Replace("^", "&")
                s = s.Replace("~~", splitTables)
                s = s.Replace("~_", splitColumns)
                s = s.Replace("~|", splitRows)
                sa = s.Split(splitTables)
                ' Each table block needs a header row of field names plus at least one value row,
                ' so a block with only one row is skipped.
                dataO = sa(0).Split(splitRows)
                If dataO.Length > 1 Then
                    UpdateData("Product")
                End If
                ' The second block targets ProdCsgn; if the text has no second block, this index
                ' throws and the outer catch reports it.
                dataO = sa(1).Split(splitRows)
                If dataO.Length > 1 Then
                    UpdateData("ProdCsgn")
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub
    Private Sub UpdateData(ByVal tbl As String)
        Dim c As Double, fields() As String, values() As String, i As Int32, f, v As String
        Status = "Updating ..."
        ' The database is opened again for each table and closed on both the success and error
        ' paths below.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        ps = Pbsdb.OpenRecordset(tbl)
        ps.Index = "UID"
        fields = LCase(dataO(0)).Split(splitColumns)
        values = dataO(1).Split(splitColumns)
        If fields.Length >= 2 Then
            ' The first value is the UID key, and Val takes its leading number, so "42abc" seeks
            ' 42. Only the first value row, dataO(1), is applied.
            c = Val(values(0))
            Try
                ps.Seek("=", c)
                ' When no record matches, nothing is written, but Status still ends as
                ' "Completed...".
                If Not ps.NoMatch Then
                    EditRec(ps)
                    ' The loop starts at 1 so the key column is not rewritten; field names were
                    ' lowercased above.
                    For i = 1 To values.Length - 1
                        f = fields(i)
                        v = values(i)
                        If ps.Fields(f).Type = DAO.DataTypeEnum.dbBoolean Then
                            ' Only "True", "true" or "-1" set True.
                            If v = "True" Or v = "true" Or v = "-1" Then
                                ps.Fields(f).Value = True
                            Else
                                ps.Fields(f).Value = False
                            End If
                        Else
                            ' DAO number type codes, below dbDate (8), take Val; for example,
                            ' "12.5x" is stored as 12.5. A date is stored from its text.
                            If ps.Fields(f).Type < 8 Then
                                ps.Fields(f).Value = Val(v)
                            Else
                                ps.Fields(f).Value = Trim(v)
                            End If
                        End If
                    Next
                    UpdateRec(ps)
                End If
                ps.Close()
                Pbsdb.Close()
                Status = "Completed..."
            Catch ex As Exception
                ps.Close()
                Pbsdb.Close()
                Status = "!" & ex.Message
            End Try
        End If
    End Sub
End Class

Imports System.IO            ' Used to open and close text files
Imports System.Net.Mail

''' <summary>
''' Holds the paths, transaction text and DAO objects for one posting run. Callers follow progress
''' through Status and StatusChanged rather than a return value.
''' </summary>
Public Class Initialise

    ' ------------------------------------------------------------------------------------ '
    ' Public Declaration Section '
    ' -------------------------- '

    ' The dbLocation variable allows for the selectable branch and also the main database
    ' as well as the Web table (in the case of the Web ... selection)
    ' It should contain the full path but no slashes
    ' ie:   C:\ISA
    Property dbLocation As String


    ' The dxTransaction variable contains the transaction sent by the 
    ' main application for processing
    ' ie  PSNX00go 
    Property dxTransaction As String

    ' Status variable contains the current status
    Public Event StatusChanged(ByVal value As String)

    Private _Status As String
    ''' <summary>
    ''' The event is raised before the field is stored, so a handler that reads Status still sees
    ''' the old value and must use its argument. Setting the same text again raises nothing.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property

    Property PostingUID As Double

    ' ------------------------------------------------------------------------------------ '
    ' Private Declaration Section '
    ' --------------------------- '

    Private velvatixO() As String
    Private stkO() As String

    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    Private dbPwd As String = "YOUR_DB_PASSWORD"
    Private dbOpen As Boolean = False

    Private DBEngine As New DAO.DBEngine

    ' Each database requires its own seperate database object. 
    Private Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database

    ' A recordset is of type Table, Query or Snapshot. We generally normally
    ' open the information as a table. Using NoRecords recordset as is well
    ' a table recordset has the advantage of allowing keys to be used.


    Dim Infoset As DAO.Recordset            ' Used to read/update Info record
    Dim Pbsinfoset As DAO.Recordset
    Dim Businfoset As DAO.Recordset

    Dim InvPmtSet As DAO.Recordset          ' Creates Invoice Payment Type
    Dim CustSet As DAO.Recordset            ' Creates Customer Transactions
    Dim CashSet As DAO.Recordset            ' Used to record cashbook transactions
    Dim VelvatixSet As DAO.Recordset             ' Used to read/update Stock table
    Dim CGrphSet As DAO.Recordset
    Dim DBBeginTrans As Integer

    ' Variables for this Class
    Dim Mth As Integer
    Dim Yr As Integer
    Dim VelvatixDate As String
    Dim CsgnWH As String
    Dim CsgnIE As String
    Dim CsgnList As String
    Dim VELVATIXUser As String
    Dim CsgnYN As Boolean
    Dim recBatchNo As Double
    Dim InvoiceNo As Double

    ''' <summary>
    ''' Any exception is caught here and reported only through Status, never thrown to the caller.
    ''' </summary>
    Public Sub ProcessTransaction()

        Try
            Status = "Initialising ..."

        Catch ex As Exception
            ' A leading "!" marks the status as an error, the same convention getD uses for its
            ' DataSetName.
            Status = "!" + ex.Message

        End Try

    End Sub

End Class

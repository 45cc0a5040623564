' Saves a string as one text line to a given file, overwriting it, as a private helper for the
' Online web service class.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.Reporting.WebForms
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services.WebService
Imports System.Data.OleDb
Imports System.IO
Imports System.Security.Cryptography
Imports System.Math
Imports SmsService
Imports System.Web.Script.Services


Partial Public Class Online
    Inherits System.Web.Services.WebService

    Private Sub StoreOrder(ByVal ds As String, ByVal FleName As String)
        ' Any exception is caught and ignored, so the caller gets no sign that the write failed.
        Try
            Dim ut As IO.StreamWriter
            ut = New IO.StreamWriter(FleName)
            ut.WriteLine(ds)
            ut.Close()
        Catch
        End Try
    End Sub

End Class

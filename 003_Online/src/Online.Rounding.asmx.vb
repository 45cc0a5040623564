' Rounds a value half-up to the nearest 0.01 or 0.05; any other RoundTo returns it unchanged.
Option Strict Off
Option Explicit On
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient

Partial Public Class Online
    Inherits System.Web.Services.WebService


#Region " PRIVATE Functions "

    Private Function Rounding(ByVal Temp As Double, ByVal RoundTo As Double) As Double
        Dim NSales As Double
        NSales = Temp

        If RoundTo = 0.01 Then
            NSales = Int((Temp + 0.005) * 100) / 100
        End If

        If RoundTo = 0.05 Then
            ' Multiplying by 20 counts steps of 0.05, e.g. 2.37 gives (2.37+0.025)*20=47.9, Int
            ' makes 47, and 47/20=2.35.
            NSales = Int((Temp + 0.025) * 20) / 20
        End If

        Rounding = NSales
    End Function

#End Region


End Class

''' <summary>
''' Holds stock quantities for one part in one area: a total and a consignment figure as Doubles,
''' plus Part and Area strings. Each value is exposed through a plain property with no validation,
''' so Nothing strings and negative or fractional quantities are stored as given.
''' </summary>
Public Class ProductQty
    Private _TotalStkQty As Double
    Private _CsgnStkQty As Double
    Private _Part As String
    Private _Area As String
    Public Property Part() As String
        Get
            Return _Part
        End Get
        Set(ByVal val As String)
            _Part = val
        End Set
    End Property
    Public Property Area() As String
        Get
            Return _Area
        End Get
        Set(ByVal val As String)
            _Area = val
        End Set
    End Property
    Public Property TotalStkQty() As Double
        Get
            Return _TotalStkQty
        End Get
        Set(ByVal val As Double)
            _TotalStkQty = val
        End Set
    End Property
    Public Property CsgnStkQty() As Double
        Get
            Return _CsgnStkQty
        End Get
        Set(ByVal val As Double)
            _CsgnStkQty = val
        End Set
    End Property
End Class

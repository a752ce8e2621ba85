''' <summary>
''' Holds a mutable name and string value pair, both starting as empty strings; the two-argument
''' constructor sets both at once.
''' </summary>
Public Class clsVersion
    Private _Name As String = ""
    Private _Value As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal Name As String, ByVal Value As String)
        _Name = Name
        _Value = Value
    End Sub

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property

End Class

''' <summary>
''' Holds a country's short and long forms as two independent strings, stored and returned as given
''' with no checks.
''' </summary>
Public Class Country
    Private _CountryShort As String
    Public Property CountryShort() As String
        Get
            Return _CountryShort
        End Get
        Set(ByVal value As String)
            _CountryShort = value
        End Set
    End Property

    Private _CountryLong As String
    Public Property CountryLong() As String
        Get
            Return _CountryLong
        End Get
        Set(ByVal value As String)
            _CountryLong = value
        End Set
    End Property

End Class

''' <summary>
''' Holds a group key and a group name as two plain strings, with no checks and no link between
''' them.
''' </summary>
Public Class Group
    Private _GroupKey As String
    Public Property GroupKey() As String
        Get
            Return _GroupKey
        End Get
        Set(ByVal value As String)
            _GroupKey = value
        End Set
    End Property

    Private _GroupName As String
    Public Property GroupName() As String
        Get
            Return _GroupName
        End Get
        Set(ByVal value As String)
            _GroupName = value
        End Set
    End Property
End Class

''' <summary>
''' A group whose points share a camera type and a speed, as the speed-camera exports write them.
''' SortCam starts as None and Speed as 0.
''' </summary>
Public Class POIGroup
    Inherits Group

    Private _SortCam As CamTypes
    Public Property SortCam() As CamTypes
        Get
            Return _SortCam
        End Get
        Set(ByVal value As CamTypes)
            _SortCam = value
        End Set
    End Property

    Private _Speed As Integer
    Public Property Speed() As Integer
        Get
            Return _Speed
        End Get
        Set(ByVal value As Integer)
            _Speed = value
        End Set
    End Property
End Class

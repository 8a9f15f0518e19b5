''' <summary>
''' Collects POIs while widening a bounding box. The -500/500 starting extremes lie outside the
''' degree range, so the first added POI sets all four edges and later ones only push them out. Size
''' starts at 21 and grows by 15 plus twice the description length for each POI, e.g. 'Cafe' adds
''' 23. Replacing pois through its setter leaves the box and Size as they were.
''' </summary>
Public Class Quad

    Private _poilist As New List(Of POI)
    Public Property pois() As List(Of POI)
        Get
            Return _poilist
        End Get
        Set(ByVal value As List(Of POI))
            _poilist = value
        End Set
    End Property

    Private _MaxX As Double = -500
    Public Property MaxX() As Double
        Get
            Return _MaxX

        End Get
        Set(ByVal value As Double)
            _MaxX = value
        End Set
    End Property
    Private _MinX As Double = 500
    Public Property MinX() As Double
        Get
            Return _MinX

        End Get
        Set(ByVal value As Double)
            _MinX = value
        End Set
    End Property
    Private _MaxY As Double = -500
    Public Property MaxY() As Double
        Get
            Return _MaxY

        End Get
        Set(ByVal value As Double)
            _MaxY = value
        End Set
    End Property
    Private _MinY As Double = 500
    Public Property MinY() As Double
        Get
            Return _MinY

        End Get
        Set(ByVal value As Double)
            _MinY = value
        End Set
    End Property
    Private _size As Long = 21
    Public ReadOnly Property Size() As Long
        Get
            Return _size
        End Get

    End Property
    Public Sub AddPOIToQuad(ByVal p As POI)
        If p.Longitude > MaxX Then MaxX = p.Longitude
        If p.Latitude > MaxY Then MaxY = p.Latitude
        If p.Longitude < MinX Then MinX = p.Longitude
        If p.Latitude < MinY Then MinY = p.Latitude

        pois.Add(p)
        _size += 13 + p.Description.Count * 2 + 2
    End Sub
End Class

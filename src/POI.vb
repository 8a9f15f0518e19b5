''' <summary>
''' Holds one point of interest: longitude and latitude as Doubles, two Short angles, a string Guid
''' that the importers fill with a sequential key, and free-text fields for description, address,
''' contact details and group. Properties store values as given, with no range or format checks.
''' Both constructors set the angles to 0, and the second also sets longitude, latitude and
''' description. Description and AddInfo start as empty strings while the other strings start as
''' Nothing. CreateTS starts at DateTime.MinValue and Status starts at unchanged.
''' </summary>
Public Class POI
    Public Sub New()
        Me.Angle = 0
        Me.Angle2 = 0
    End Sub
    Public Sub New(ByVal lng As Double, ByVal lat As Double, ByVal description As String)
        Me.Angle = 0
        Me.Angle2 = 0
        _longitude = lng
        _latitude = lat
        _description = description
    End Sub

    Private _guid As String
    Public Property Guid() As String
        Get
            Return _guid
        End Get
        Set(ByVal value As String)
            _guid = value
        End Set
    End Property

    Private _longitude As Double
    Public Property Longitude() As Double
        Get
            Return _longitude
        End Get
        Set(ByVal value As Double)
            _longitude = value
        End Set
    End Property

    Private _latitude As Double
    Public Property Latitude() As Double
        Get
            Return _latitude
        End Get
        Set(ByVal value As Double)
            _latitude = value
        End Set
    End Property

    Private _Angle As Short
    Public Property Angle() As Short
        Get
            Return _Angle
        End Get
        Set(ByVal value As Short)
            _Angle = value
        End Set
    End Property

    Private _Angle2 As Short
    Public Property Angle2() As Short
        Get
            Return _Angle2
        End Get
        Set(ByVal value As Short)
            _Angle2 = value
        End Set
    End Property

    Private _description As String = ""
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Private _address As String
    Public Property Address() As String
        Get
            Return _address
        End Get
        Set(ByVal value As String)
            _address = value
        End Set
    End Property

    Private _zipcode As String
    Public Property Zipcode() As String
        Get
            Return _zipcode
        End Get
        Set(ByVal value As String)
            _zipcode = value
        End Set
    End Property

    Private _country As String
    Public Property Country() As String
        Get
            Return _country
        End Get
        Set(ByVal value As String)
            _country = value
        End Set
    End Property

    Private _city As String
    Public Property City() As String
        Get
            Return _city
        End Get
        Set(ByVal value As String)
            _city = value
        End Set
    End Property

    Private _phonenumber As String
    Public Property PhoneNumber() As String
        Get
            Return _phonenumber
        End Get
        Set(ByVal value As String)
            _phonenumber = value
        End Set
    End Property

    Private _email As String
    Public Property EMail() As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property

    Private _addinfo As String = ""
    Public Property AddInfo() As String
        Get
            Return _addinfo
        End Get
        Set(ByVal value As String)
            _addinfo = value
        End Set
    End Property

    Private _groupid As String
    Public Property GroupId() As String
        Get
            Return _groupid
        End Get
        Set(ByVal value As String)
            _groupid = value
        End Set
    End Property

    Private _createts As DateTime = DateTime.MinValue
    Public Property CreateTS() As DateTime
        Get
            Return _createts
        End Get
        Set(ByVal value As DateTime)
            _createts = value
        End Set
    End Property

    Private _status As PoiItemStatus = PoiItemStatus.unchanged
    Public Property Status() As PoiItemStatus
        Get
            Return _status
        End Get
        Set(ByVal value As PoiItemStatus)
            _status = value
        End Set
    End Property

    Private _sysReceived As Boolean = False
End Class

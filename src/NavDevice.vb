' Abstract base for navigation devices. Subclasses fill the protected identity fields (brand,
' name, version, serial, map path) and implement the device lifecycle, and callers read those
' fields through read-only properties. Start, CopyFiles and Complete form the transfer sequence,
' and Ping refreshes the Connected flag. Where a subclass keeps a connection opened in Start,
' CopyFiles depends on Start having run first. Progress goes to a UI callback through
' DoNotifyProgress, and the XmlIgnore attributes keep the delegate, the synchronizer and
' runtime-only state out of XML serialization.
Option Explicit On
Option Strict On

Public MustInherit Class NavDevice
    Protected _brand As String
    Protected _type As String
    Protected _deviceName As String
    Protected _deviceType As String
    Protected _SWVersion As String
    Protected _serialNumber As String
    Protected _uniqueId As String
    Protected _userLanguage As String
    Protected _mapPath As String
    ''' <summary>
    ''' Starts at -1, which FreeSpace returns unless a subclass assigns it.
    ''' </summary>
    Protected _freespace As Int64 = -1
    ''' <summary>
    ''' Defaults to True, so Connected reports a device as present until its Ping override runs and
    ''' clears it.
    ''' </summary>
    Protected _Connected As Boolean = True
    Protected _driveLetter As String
    Protected _resultCopyFiles As String = ""
    Protected _valueInfoList As New Dictionary(Of String, String)

    <System.Xml.Serialization.XmlIgnore()> Public OnNotifyProgess As ReportProgress
    <System.Xml.Serialization.XmlIgnore()> Public SynchronizingObject As System.ComponentModel.ISynchronizeInvoke

    ''' <summary>
    ''' Marshals the callback through SynchronizingObject.Invoke so it runs on that object's thread;
    ''' SynchronizingObject must be set whenever OnNotifyProgess is, or this call throws
    ''' NullReferenceException.
    ''' </summary>
    Protected Sub DoNotifyProgress(ByVal PercentComplete As Integer)
        If Not (OnNotifyProgess Is Nothing) Then
            Me.SynchronizingObject.Invoke(Me.OnNotifyProgess, New Object() {PercentComplete})
        End If
    End Sub

    <System.Xml.Serialization.XmlIgnore()> Public ReadOnly Property ValueInfoList() As Dictionary(Of String, String)
        Get
            Return Me._valueInfoList
        End Get
    End Property

    Public Property DriveLetter() As String
        Get
            Return _driveLetter
        End Get
        Set(ByVal Value As String)
            _driveLetter = Value
        End Set
    End Property

    Public ReadOnly Property DeviceName() As String
        Get
            Return _deviceName
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String
        Get
            Return _serialNumber
        End Get
    End Property

    Public ReadOnly Property SWVersion() As String
        Get
            Return _SWVersion
        End Get
    End Property

    Public ReadOnly Property Brand() As String
        Get
            Return _brand
        End Get
    End Property

    ''' <summary>
    ''' Returns _deviceType, not _type; the TomTom constructor fills it from DeviceVersionHW.
    ''' </summary>
    Public ReadOnly Property Type() As String
        Get
            Return _deviceType
        End Get
    End Property

    Public Property InstallPath() As String
        Get
            Return _mapPath
        End Get
        Set(ByVal Value As String)
            _mapPath = Value
        End Set
    End Property

    Private _OneGroup As Boolean

    Public Property OneGroup() As Boolean
        Get
            Return Me._OneGroup
        End Get
        Set(ByVal Value As Boolean)
            Me._OneGroup = Value
        End Set
    End Property

    Private _ScannedOn As POIConnect.ScanTypes

    Public Property ScannedOn() As POIConnect.ScanTypes
        Get
            Return _ScannedOn
        End Get
        Set(ByVal Value As POIConnect.ScanTypes)
            _ScannedOn = Value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing device name concatenates as empty, giving for example "TomTom - ".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _brand & " - " & _deviceName
    End Function

    Public MustOverride Function Start() As Boolean
    Public MustOverride Function CopyFiles(ByVal pois As POICollection) As Boolean
    Public MustOverride Function Complete() As Boolean

    <System.Xml.Serialization.XmlIgnore()> Public ReadOnly Property FreeSpace() As Int64
        Get
            Return _freespace
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> Public ReadOnly Property Connected() As Boolean
        Get
            Return _Connected
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> Public ReadOnly Property ResultCopyFiles() As String
        Get
            Return _resultCopyFiles
        End Get
    End Property

    Public MustOverride Sub Ping()

    <System.Xml.Serialization.XmlIgnore()> Public Property GroupInfo() As POIGroup = Nothing

End Class

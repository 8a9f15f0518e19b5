Option Explicit On
Option Strict On

''' <summary>
''' Mirrors one point record of the navigator's binary database. Pack and Unpack take coordinates
''' from Lon/Lat and text from Name/Description; the i_ fields hold the raw record values.
''' </summary>
Public Class MIOPOI
    Public Enum OriginType
        Natural = 0
        iGO = 1
        KML = 2
        GPX = 3
        CSV = 4
    End Enum

    Const DEFAULT_WPOILABEL_ICON As Integer = 0
    Const DEFAULT_WPOILABEL_ZOOM As Integer = 4096
    Const FLAG_WPOI_DELETED_NOSYNC As Integer = 2
    Const FLAG_WPOI_NOTSYNCRONIZED As Integer = 8
    Const UPOILABEL_VERSION As Byte = 1

    Public Name As String = ""
    Public Description As String = ""
    Public Origin As OriginType = OriginType.Natural
    Public OriginalXML As Xml.XmlElement
    Public Lon As Double = 0
    Public Lat As Double = 0
    Public Alt As Integer = 0
    Public ID As Guid = Guid.NewGuid() ' Identificativo univoco dell'oggetto
    Public DeletedFlag As Boolean = False

    ' MIO specific
    Public i_pSize As Integer = 0
    Public i_Version As Byte = UPOILABEL_VERSION
    ''' <summary>
    ''' Rnd returns values in [0,1), so after CInt rounding this is 0 to 32768.
    ''' </summary>
    Public i_GUI As Integer = CInt(Rnd() * 32768) 'Integer
    Public i_timestamp As Integer = 0
    Public i_idx As Integer = -1
    Public i_idx_db As Integer = 0
    Public i_idx_group As Integer = -1
    Public i_fVisible As Byte = 1
    Public i_flag As Integer = FLAG_WPOI_NOTSYNCRONIZED
    Public i_xpos As Integer = 0
    Public i_ypos As Integer = 0
    Public i_Zoom As Integer = DEFAULT_WPOILABEL_ZOOM
    Public i_Icon As Integer = DEFAULT_WPOILABEL_ICON
    Public i_lLabel As Byte = 0
    Public i_Label As String = ""
    Public i_lParams As Byte = 0
    Public i_Params As String = ""

    ''' <summary>
    ''' Copies every field, including ID, so the clone keeps the same ID. OriginalXML is the same
    ''' element object, not a copy.
    ''' </summary>
    Function Clone() As MIOPOI
        Dim newPOI As MIOPOI = New MIOPOI

        newPOI.ID = Me.ID
        newPOI.Name = Me.Name
        newPOI.Description = Me.Description
        newPOI.Lon = Me.Lon
        newPOI.Lat = Me.Lat
        newPOI.Alt = Me.Alt
        newPOI.OriginalXML = Me.OriginalXML
        newPOI.Origin = Me.Origin
        newPOI.DeletedFlag = Me.DeletedFlag
        newPOI.i_pSize = Me.i_pSize
        newPOI.i_Version = Me.i_Version
        newPOI.i_GUI = Me.i_GUI
        newPOI.i_timestamp = Me.i_timestamp
        newPOI.i_idx = Me.i_idx
        newPOI.i_idx_db = Me.i_idx_db
        newPOI.i_idx_group = Me.i_idx_group
        newPOI.i_fVisible = Me.i_fVisible
        newPOI.i_flag = Me.i_flag
        newPOI.i_xpos = Me.i_xpos
        newPOI.i_ypos = Me.i_ypos
        newPOI.i_Zoom = Me.i_Zoom
        newPOI.i_Icon = Me.i_Icon
        newPOI.i_lLabel = Me.i_lLabel
        newPOI.i_Label = Me.i_Label
        newPOI.i_lParams = Me.i_lParams
        newPOI.i_Params = Me.i_Params

        Return newPOI
    End Function

    Function Pack() As Byte()
        Dim newData() As Byte
        Dim lStream As IO.MemoryStream = New IO.MemoryStream
        Dim bWrite As IO.BinaryWriter = New IO.BinaryWriter(lStream)
        Dim sName, sDesc As String
        ' Placeholder only. The real record length overwrites these four bytes once the record is
        ' complete.
        bWrite.Write(Me.i_pSize) ' (0-3)  DWORD - total POI size. Zero if invalid
        bWrite.Write(Me.i_Version) ' (4)  BYTE - version
        bWrite.Write(Me.i_GUI) ' (5-8)    DWORD - POI GUID
        bWrite.Write(Me.i_timestamp) ' (9-12)    DWORD - last update timestamp
        bWrite.Write(Me.i_idx) ' (13-16)  DWORD - Index number (unique in DB)
        bWrite.Write(Me.i_idx_db) ' (17-20)  DWORD - Index number if is from other DB
        bWrite.Write(Me.i_idx_group) ' (21-24)  DWORD - Index in group folder
        bWrite.Write(Me.i_fVisible) ' (25)  BYTE - Visible on screen?
        bWrite.Write(Me.i_flag) ' (26-29)  DWORD - flag
        ' Degrees are stored as fixed point with 2^23 units per degree, so 12.5 becomes 104857600.
        ' Beyond ±256 degrees CInt overflows and throws.
        bWrite.Write(CInt(Me.Lon * 8388608)) ' (30-33)  INT - X pos, long
        bWrite.Write(CInt(Me.Lat * 8388608)) ' (34-37)  INT - Y pos, lat
        bWrite.Write(Me.i_Zoom) ' (38-41)  DWORD - zoom
        bWrite.Write(Me.i_Icon) ' (42-45)  DWORD - icon
        If Me.Name.Length > 0 Then
            ' Capping at 254 characters keeps the length byte, which also counts the terminator,
            ' within 255.
            If Me.Name.Length > 254 Then
                sName = Me.Name.Substring(0, 254)
            Else
                sName = Me.Name
            End If

            bWrite.Write(CByte(sName.Length + 1)) ' (46)  BYTE - Length of Label string
            bWrite.Write(System.Text.Encoding.Unicode.GetBytes(sName))
            ' Two-byte UTF-16 terminator. It is counted in the length byte but is not part of the
            ' string.
            bWrite.Write(New Byte() {0, 0})
        Else
            ' A zero length byte means no string and no terminator follow.
            bWrite.Write(CByte(0))
        End If

        If Me.Description.Length > 0 Then
            If Me.Description.Length > 254 Then
                sDesc = Me.Description.Substring(0, 254)
            Else
                sDesc = Me.Description
            End If

            bWrite.Write(CByte(sDesc.Length + 1)) ' (x)  BYTE - Length of parameters string
            bWrite.Write(System.Text.Encoding.Unicode.GetBytes(sDesc))
            bWrite.Write(New Byte() {0, 0})
        Else
            bWrite.Write(CByte(0))
        End If

        ' New Byte(n) has n + 1 elements, so this pads to a multiple of four. A 53-byte record
        ' gets 3 zero bytes and becomes 56.
        If lStream.Length Mod 4 > 0 Then
            bWrite.Write(New Byte(CInt(3 - (lStream.Length Mod 4))) {})
        End If

        ' This must run after the padding so the stored size includes it.
        bWrite.BaseStream.Position = 0
        bWrite.Write(CInt(lStream.Length))

        newData = lStream.ToArray()

        bWrite.Close()

        Pack = newData
    End Function

    ''' <summary>
    ''' Sets the deleted bit only once and keeps DeletedFlag in step with it.
    ''' </summary>
    Sub SetDeleted()
        If (Me.i_flag And FLAG_WPOI_DELETED_NOSYNC) <= 0 Then
            Me.i_flag = Me.i_flag Or FLAG_WPOI_DELETED_NOSYNC
            Me.DeletedFlag = (Me.i_flag And FLAG_WPOI_DELETED_NOSYNC) > 0
        End If
    End Sub

    Sub UnDelete()
        If (Me.i_flag And FLAG_WPOI_DELETED_NOSYNC) > 0 Then
            ' Subtraction clears exactly this bit because the check above proved it is set.
            Me.i_flag -= FLAG_WPOI_DELETED_NOSYNC
            Me.DeletedFlag = (Me.i_flag And FLAG_WPOI_DELETED_NOSYNC) > 0
        End If
    End Sub

    Sub Unpack(ByVal Data() As Byte)
        ' 47 bytes is the fixed header up to the label length byte. Shorter data leaves the object
        ' unchanged.
        If Data.Length < 47 Then Exit Sub

        Dim lStream As IO.MemoryStream = New IO.MemoryStream(Data)
        Dim bRead As IO.BinaryReader = New IO.BinaryReader(lStream)

        ' The stored size is not compared with Data.Length. Reading is driven by the length bytes.
        Me.i_pSize = bRead.ReadInt32 ' (0-3)  DWORD - total POI size. Zero if invalid
        Me.i_Version = bRead.ReadByte ' (4)  BYTE - version
        Me.i_GUI = bRead.ReadInt32 ' (5-8)    DWORD - POI GUID
        Me.i_timestamp = bRead.ReadInt32 ' (9-12)    DWORD - last update timestamp
        Me.i_idx = bRead.ReadInt32 ' (13-16)  DWORD - Index number (unique in DB)
        Me.i_idx_db = bRead.ReadInt32 ' (17-20)  DWORD - Index number if is from other DB
        Me.i_idx_group = bRead.ReadInt32 ' (21-24)  DWORD - Index in group folder
        Me.i_fVisible = bRead.ReadByte ' (25)  BYTE - Visible on screen?
        Me.i_flag = bRead.ReadInt32 ' (26-29)  DWORD - flag
        Me.DeletedFlag = (Me.i_flag And FLAG_WPOI_DELETED_NOSYNC) > 0
        Me.i_xpos = bRead.ReadInt32 ' (30-33)  INT - X pos, long
        ' Inverse of the packing scale, so 104857600 gives 12.5.
        Me.Lon = Me.i_xpos / 8388608
        Me.i_ypos = bRead.ReadInt32 ' (34-37)  INT - Y pos, lat
        Me.Lat = Me.i_ypos / 8388608
        Me.i_Zoom = bRead.ReadInt32 ' (38-41)  DWORD - zoom
        Me.i_Icon = bRead.ReadInt32 ' (42-45)  DWORD - icon
        Me.i_lLabel = bRead.ReadByte ' (46)  BYTE - Length of Label string
        If Me.i_lLabel > 0 Then
            ' The length byte includes the terminator. A value of n means (n - 1) * 2 bytes of
            ' UTF-16 text, followed by two terminator bytes that are skipped.
            Me.i_Label = System.Text.Encoding.Unicode.GetString(bRead.ReadBytes((Me.i_lLabel - 1) * 2))
            Me.Name = Me.i_Label
            bRead.ReadBytes(2)
        End If
        Me.i_lParams = bRead.ReadByte ' (x)  BYTE - Length of parameters string
        If Me.i_lParams > 0 Then
            Me.i_Params = System.Text.Encoding.Unicode.GetString(bRead.ReadBytes((Me.i_lParams - 1) * 2))
            Me.Description = Me.i_Params
            bRead.ReadBytes(2)
        End If
        bRead.Close()
    End Sub
End Class

' Folder record that converts to and from a little-endian binary layout. Pack writes the header
' fields, then the Name as a length-prefixed UTF-16 string, then zero padding to a 4-byte
' boundary, and Unpack reads the same layout back. Pack writes Name, while Unpack fills both Name
' and i_Name and recomputes DeletedFlag from the flags word. The POIs and Subfolders lists are not
' part of the packed record. POIs and POIFolders are ArrayLists whose Shadows members give typed
' access to MIOPOI and POIFolder items.
Option Explicit On
Option Strict On

Public Class POIFolder

    Const DEFAULT_WPOIGROUP_ICON As Int16 = 0
    Const DEFAULT_WPOIGROUP_ZOOM As Integer = 4096
    Const FLAG_WPOIGROUP_DELETED_NOSYNC As Integer = 2
    Const FLAG_WPOIGROUP_NOTSYNCRONIZED As Integer = 8
    Const UPOIGROUP_VERSION As Byte = 2

    Public Name As String = ""
    Public ID As Guid = Guid.NewGuid() ' Identificativo univoco dell'oggetto
    Public DeletedFlag As Boolean = False
    Public POIs As New POIs
    Public Subfolders As New POIFolders

    Public i_pSize As Integer = 0
    Public i_version As Byte = UPOIGROUP_VERSION
    Public i_GUI As Integer = CInt(Rnd() * 32768) 'Integer
    Public i_updatetime As Integer = 0
    Public i_flags As Integer = FLAG_WPOIGROUP_NOTSYNCRONIZED
    Public i_Zoom As Integer = DEFAULT_WPOIGROUP_ZOOM
    Public i_idx As Integer = -1
    Public i_idx_db As Integer = 0
    Public i_idx_cat As Integer = 0
    Public i_fVisible As Byte = 1
    Public i_Icon As Short = DEFAULT_WPOIGROUP_ICON
    Public i_lName As Byte = 0
    Public i_Name As String = ""

    Sub New()
        ' Field initializers run before this body, so i_GUI is drawn again after the reseed.
        Randomize()
        i_GUI = CInt(Rnd() * 32768)
    End Sub

    Function Pack() As Byte()
        Dim newData() As Byte
        Dim lStream As IO.MemoryStream = New IO.MemoryStream
        Dim bWrite As IO.BinaryWriter = New IO.BinaryWriter(lStream)
        Dim sName As String

        ' The header before the name is 36 bytes: an Int32 size, a version byte, four Int32
        ' fields, three Int32 indices, a visible byte and an Int16 icon, so the name length byte
        ' sits at offset 36.
        bWrite.Write(Me.i_pSize) ' (0-3)  DWORD - total size. Zero if invalid
        bWrite.Write(Me.i_version)
        bWrite.Write(Me.i_GUI)
        bWrite.Write(Me.i_updatetime)
        bWrite.Write(Me.i_flags)
        bWrite.Write(Me.i_Zoom)
        bWrite.Write(Me.i_idx)
        bWrite.Write(Me.i_idx_db)
        bWrite.Write(Me.i_idx_cat)
        bWrite.Write(Me.i_fVisible)
        bWrite.Write(Me.i_Icon)
        ' Names are cut to 254 UTF-16 code units so the stored length, which counts the two-byte
        ' terminator as one unit, fits in a byte; "Home" stores 5, then 8 text bytes and 2 zero
        ' bytes.
        If Me.Name.Length > 0 Then
            If Me.Name.Length > 254 Then
                sName = Me.Name.Substring(0, 254)
            Else
                sName = Me.Name
            End If

            bWrite.Write(CByte(sName.Length + 1)) ' BYTE - Length of Name string
            bWrite.Write(System.Text.Encoding.Unicode.GetBytes(sName))
            bWrite.Write(New Byte() {0, 0})
        Else
            bWrite.Write(CByte(0))
        End If

        ' New Byte(n) holds n+1 bytes, so this adds 4 - (length mod 4) bytes: a 47-byte record
        ' gets 1 byte and ends at 48.
        If lStream.Length Mod 4 > 0 Then
            bWrite.Write(New Byte(CInt(3 - (lStream.Length Mod 4))) {})
        End If

        ' The size field is back-patched with the final padded length once everything else is
        ' written.
        bWrite.BaseStream.Position = 0
        bWrite.Write(CInt(lStream.Length))

        newData = lStream.ToArray()

        bWrite.Close()

        Pack = newData
    End Function

    Sub Unpack(ByVal Data() As Byte)
        ' The header up to the name length byte is 37 bytes; anything shorter is ignored.
        If Data.Length < 37 Then Exit Sub

        Dim lStream As IO.MemoryStream = New IO.MemoryStream(Data)
        Dim bRead As IO.BinaryReader = New IO.BinaryReader(lStream)

        Me.i_pSize = bRead.ReadInt32() ' (0-3)  DWORD - total size. Zero if invalid
        Me.i_version = bRead.ReadByte()
        Me.i_GUI = bRead.ReadInt32()
        Me.i_updatetime = bRead.ReadInt32()
        Me.i_flags = bRead.ReadInt32()
        ' DeletedFlag mirrors the FLAG_WPOIGROUP_DELETED_NOSYNC bit of the flags word.
        Me.DeletedFlag = (Me.i_flags And FLAG_WPOIGROUP_DELETED_NOSYNC) > 0
        Me.i_Zoom = bRead.ReadInt32()
        Me.i_idx = bRead.ReadInt32()
        Me.i_idx_db = bRead.ReadInt32()
        Me.i_idx_cat = bRead.ReadInt32()
        Me.i_fVisible = bRead.ReadByte()
        Me.i_Icon = bRead.ReadInt16()
        Me.i_lName = bRead.ReadByte()
        ' Reads length-1 characters and leaves the terminator unread; a zero length keeps the
        ' current Name.
        If Me.i_lName > 0 Then
            Me.i_Name = System.Text.Encoding.Unicode.GetString(bRead.ReadBytes((Me.i_lName - 1) * 2))
            Me.Name = Me.i_Name
        End If

        bRead.Close()
    End Sub

End Class

''' <summary>
''' Shadows only hides the ArrayList members, so items added through an ArrayList reference skip the
''' type check, and the Item getter's CType then fails on anything that is not a MIOPOI.
''' </summary>
Public Class POIs
    Inherits ArrayList

    Public Sub New()
        MyBase.New()
    End Sub

    Public Shadows Function Add(ByVal value As MIOPOI) As Integer
        Return MyBase.Add(value)
    End Function

    Public Shadows Sub Insert(ByVal index As Integer, ByVal value As MIOPOI)
        MyBase.Insert(index, value)
    End Sub

    Public Shadows Sub Remove(ByVal obj As MIOPOI)
        MyBase.Remove(obj)
    End Sub

    Default Public Shadows Property Item(ByVal index As Integer) As MIOPOI
        Get
            Return CType(MyBase.Item(index), MIOPOI)
        End Get
        Set(ByVal value As MIOPOI)
            MyBase.Item(index) = value
        End Set
    End Property

End Class

Public Class POIFolders
    Inherits ArrayList

    Public Sub New()
        MyBase.New()
    End Sub

    Public Shadows Function Add(ByVal value As POIFolder) As Integer
        Return MyBase.Add(value)
    End Function

    Public Shadows Sub Insert(ByVal index As Integer, ByVal value As POIFolder)
        MyBase.Insert(index, value)
    End Sub

    Public Shadows Sub Remove(ByVal obj As POIFolder)
        MyBase.Remove(obj)
    End Sub

    Default Public Shadows Property Item(ByVal index As Integer) As POIFolder
        Get
            Return CType(MyBase.Item(index), POIFolder)
        End Get
        Set(ByVal value As POIFolder)
            MyBase.Item(index) = value
        End Set
    End Property

End Class

' Exports collections as CSV files, each with a matching bitmap icon, into a per-map POI folder on
' a drive. The constructor derives that folder from a preferences stream, and Start, Complete and
' Ping do nothing.
Imports System.Text
Imports OpenNETCF.Desktop.Communication
Imports System.IO

Public Class Route66
    Inherits NavDevice

  Public Overrides Function Start() As Boolean
    Return True
  End Function

  Public Overrides Function Complete() As Boolean
    Return True
  End Function

  Public Sub New(ByRef prefsStream As Stream, ByVal drive As String)
    Try
      Const offsetByte As Integer = 4
      Dim bytearray As Byte() = Nothing
      Dim i As Integer = 0

      ' The stream layout is four skipped bytes, one length byte, then that many bytes of path
      ' text in the system default encoding. If the stream ends early, ReadByte returns -1, which
      ' cannot be stored in a Byte, so the catch leaves the fields unset.
      While i < offsetByte
        prefsStream.ReadByte()
        i += 1
      End While

      Dim LenghtByte As Byte
      LenghtByte = prefsStream.ReadByte()

      ReDim bytearray((LenghtByte - 1))

      ' With drive E:\ and stored text ending in area.prm, the folder becomes E:\pois\area\.
      prefsStream.Read(bytearray, 0, LenghtByte)
      ' Only the map file's base name is kept, so POIs go to pois\<map name>\ in the drive folder,
      ' which may come without a closing separator.
      _mapPath = IO.Path.Combine(drive, "pois\") + System.IO.Path.GetFileNameWithoutExtension(System.Text.Encoding.Default.GetString(bytearray)) + "\"
      _brand = "Route66"
      _deviceName = "Route 66"
    Catch ex As Exception
    Finally
      prefsStream.Close()
    End Try
  End Sub

  Public Overrides Sub Ping()
    'No needed
  End Sub

  Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
    _resultCopyFiles = ""

    Dim b As Boolean = False

    Try
      Dim Exporter As BaseExporter = ExportFactory.CreateExporter(".csv", eFileType.route66)

      pois.FileName = _mapPath + pois.Text + ".csv"

      b = Exporter.Export(pois)

      ' The bitmap is written only after a successful export, beside the CSV with the same base
      ' name, from the collection's image bytes.
      If Not b Then
        IO.File.Delete(pois.FileName)
      Else
        Dim file2 As System.IO.FileStream

        file2 = New FileStream(_mapPath + pois.Text + ".bmp", FileMode.Create)
        file2.Write(pois.imgBytes, 0, pois.imgBytes.Length)
        file2.Close()
      End If
    Catch ex As Exception
      _resultCopyFiles = ex.Message
    End Try

    Return b
  End Function
End Class

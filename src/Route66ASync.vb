' Sends collections to a device connected through RAPI. Start opens the connection that CopyFiles
' uses. CopyFiles exports each collection to the temp folder, then copies the CSV and a bitmap of
' its image to the device. Complete disconnects. Ping checks presence with a separate short-lived
' connection, so it does not touch the one Start opened.
Imports OpenNETCF.Desktop.Communication
Imports System.Text
Imports System.IO

Public Class Route66ASync
    Inherits NavDevice

  Private activeSync As RAPI = Nothing

  Public Overrides Function Start() As Boolean
    activeSync = New RAPI()
    activeSync.Connect(False, -1)

    ' The connection object is kept even when no device is present, so Complete still releases it.
    If Not activeSync.DevicePresent Then
      Return False
    End If

    Return True
  End Function

  Public Overrides Function Complete() As Boolean
    ' Only a connection created by Start is released.
    If Not activeSync Is Nothing Then
      activeSync.Disconnect()
      activeSync.Dispose()
    End If

    Return True
  End Function

  Sub New()
    activeSync = Nothing
    _brand = "Route66"
    _deviceName = "Route 66"
  End Sub

  ''' <summary>
  ''' Reads the same prefs layout as the drive-based variant (four skipped bytes, a length byte and
  ''' that many text bytes) but keeps the whole stored map path. Read errors leave it unset.
  ''' </summary>
  Public Sub New(ByRef prefsStream As Stream)
    'Default - Empty
    activeSync = Nothing

    Try
      '00 00 00 00 2A 40 43 3A 5C 52 6F 75 74 65 36 36 5C 4D 61 70 73 5C 45 75 72 6F 70 65 5C 45 76 56 69 65 77 2E 70 72 6D

      Const offsetByte As Integer = 4
      Dim bytearray As Byte() = Nothing
      Dim i As Integer = 0

      While i < offsetByte
        prefsStream.ReadByte()
        i += 1
      End While

      Dim LenghtByte As Byte
      LenghtByte = prefsStream.ReadByte()

      ReDim bytearray((LenghtByte - 1))

      prefsStream.Read(bytearray, 0, LenghtByte)
      _mapPath = System.Text.Encoding.Default.GetString(bytearray)
      _brand = "Route66"
      _deviceName = "Route 66"
    Catch ex As Exception
    Finally
      prefsStream.Close()
    End Try
  End Sub


  Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
    _resultCopyFiles = ""

    Dim b As Boolean

    Try
      ' The device folder is derived from the map path by text replacement; for example,
      ' \App\Maps\Region\area.prm becomes \App\POIS\Region\area\. Every occurrence of Maps is
      ' replaced, and the match is case-sensitive.
      Dim path As String = _mapPath.Replace("Maps", "POIS").Replace(".prm", "\")
      Dim tmp As String = IO.Path.GetTempPath
      Dim Exporter As BaseExporter = ExportFactory.CreateExporter(".csv", eFileType.route66)

      ' Files are staged in the local temp folder and deleted after each copy, so only the device
      ' keeps them. Without a connection from Start, the copy throws and False is returned.
      pois.FileName = tmp + "\" + pois.Text + ".csv"

      b = Exporter.Export(pois)

      ' When Export returns False, nothing is copied and False is returned.
      With pois
        If b Then
          'Copy to the device
          activeSync.CopyFileToDevice(.FileName, path + .Text + ".csv", True)
          IO.File.Delete(.FileName)

          'Copy the bmp
          Dim file2 As System.IO.FileStream

          file2 = New FileStream(tmp + "\" + .Text + ".bmp", FileMode.Create)
          file2.Write(pois.imgBytes, 0, pois.imgBytes.Length)
          file2.Close()

          activeSync.CopyFileToDevice(tmp + "\" + .Text + ".bmp", path + .Text + ".bmp", True)
          IO.File.Delete(tmp + "\" + .Text + ".bmp")
        Else
          IO.File.Delete(.FileName)
          Return False
        End If
      End With
    Catch ex As Exception
      _resultCopyFiles = ex.Message
      Return False
    End Try

    Return True
  End Function

  ''' <summary>
  ''' _Connected starts False and is set True only when a device answers. The Finally releases the
  ''' temporary connection in every case.
  ''' </summary>
  Public Overrides Sub Ping()
    _Connected = False

    Dim Tmpactivesync = New RAPI()
    Try
      Tmpactivesync.Connect(False, -1)

      If Not Tmpactivesync.DevicePresent Then
        Exit Sub
      Else
        _Connected = True
      End If

    Finally
      Tmpactivesync.Disconnect()
      Tmpactivesync.Dispose()
    End Try
  End Sub
End Class

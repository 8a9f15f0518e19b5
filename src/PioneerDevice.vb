' Writes all the points of a collection into one speed camera update file in the given folder,
' using the .spb exporter. OneGroup is set, and Start, Complete and Ping do nothing.
Imports System.IO

Public Class PioneerDevice
  Inherits NavDevice

  Private _file As TextWriter = Nothing
  Private Const speedcamPath As String = "\content\speedcam\"
  Private Const userPath As String = "\content\userdata\poi\"

  Public Overrides Function Start() As Boolean
    Return True
  End Function

  Public Overrides Function Complete() As Boolean
    Return True
  End Function

  Sub New(ByVal iGoPath As String, ByVal brand As String, ByVal Version As String)
    _mapPath = iGoPath
    _brand = brand
    _deviceName = "Pioneer " + Version
    _SWVersion = Version
    OneGroup = True
  End Sub

  Public Overrides Sub Ping()
  End Sub

  Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
    _resultCopyFiles = ""

    Dim b As Boolean = False

    Try
      Dim Exporter As BaseExporter = ExportFactory.CreateExporter(".spb", eFileType.None)

      ' The folder must end in a separator, and every call targets this same file name. A failed
      ' export deletes the file, and an exception returns False with its message.
      pois.FileName = _mapPath + "SpeedcamUpdates.spb"

      b = Exporter.Export(pois)

      If Not b Then
        IO.File.Delete(pois.FileName)
      End If

    Catch ex As Exception
      _resultCopyFiles = ex.Message
    End Try

    Return b
  End Function

End Class

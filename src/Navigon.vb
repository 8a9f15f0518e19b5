' Identifies a device from its XML info file, taking the software version and a name built from
' two entries of the software element. It performs no transfers: CopyFiles always returns False,
' and Start, Complete and Ping do nothing.
Imports OpenNETCF.Desktop.Communication
Imports System.IO
Imports System.Xml

Public Class Navigon
  Inherits NavDevice

  Public Overrides Function Start() As Boolean
    Return True
  End Function

  Public Overrides Function Complete() As Boolean
    Return True
  End Function

  Public Sub New(ByVal driveLetter As String, ByVal volumename As String, ByRef Stream As IO.StreamReader)

    _driveLetter = driveLetter

    Try
      Dim xmlDeviceInfo As XmlDocument = New XmlDocument()

      xmlDeviceInfo.Load(Stream)

      ' Children 0, 3 and 2 of the first software element give the version and the two name parts.
      ' Any parse error leaves the fields unset, and the Finally still closes the stream.
      _SWVersion = xmlDeviceInfo.GetElementsByTagName("software").Item(0).ChildNodes(0).InnerText()
      _brand = "Navigon"
      _deviceName = xmlDeviceInfo.GetElementsByTagName("software").Item(0).ChildNodes(3).InnerText & " - " & xmlDeviceInfo.GetElementsByTagName("software").Item(0).ChildNodes(2).InnerText()

    Catch ex As Exception
    Finally
      Stream.Close()
    End Try

  End Sub

  Public Overrides Sub Ping()

  End Sub

  Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
    _resultCopyFiles = ""

    Return False
  End Function

End Class

' Describes a device that carries its own XML identity file. The constructor reads the model, part
' number, software version, unit ID and registration code from that file. Ping treats the device
' as connected while its POI folder exists on the drive.
Imports System.Xml
Imports System.Data.SQLite
Imports Microsoft.Win32
Imports log4net

Public Class GarminNuviDevice
    Inherits GarminDevice
  Public Overrides Sub Ping()
    Dim p As String = _driveLetter + "Garmin\Poi"
    If IO.Directory.Exists(p) Then
      _Connected = True
    Else
      _Connected = False
    End If
  End Sub


  Public Sub New(ByVal driveLetter As String, ByVal volumename As String, ByRef Stream As IO.StreamReader, Optional ByVal log As ILog = Nothing)
    _driveLetter = driveLetter

    Dim xmlDeviceInfo As XmlDocument = New XmlDocument()
    xmlDeviceInfo.Load(Stream)
    _brand = "Garmin"
    ' The Model element's third child is the name, and its first and second children are the part
    ' number and software version. A missing Model or Id element throws out of the constructor,
    ' while failures in the list below are only logged.
    _deviceName = xmlDeviceInfo.GetElementsByTagName("Model").Item(0).ChildNodes(2).InnerText
    Dim unitID As String = xmlDeviceInfo.GetElementsByTagName("Id").Item(0).InnerText

    Try
      ValueInfoList.Add("Model", _deviceName)
      ValueInfoList.Add("PartNumber", xmlDeviceInfo.GetElementsByTagName("Model").Item(0).ChildNodes(0).InnerText)
      ValueInfoList.Add("SoftwareVersion", xmlDeviceInfo.GetElementsByTagName("Model").Item(0).ChildNodes(1).InnerText)
      ValueInfoList.Add("UnitID", unitID)
      ValueInfoList.Add("RegistrationCode", xmlDeviceInfo.GetElementsByTagName("RegistrationCode").Item(0).InnerText)

      If Not IsNothing(log) Then
        For Each keyValuePair In ValueInfoList
          log.Debug(String.Format("GarminNuviNew() - {0}:{1}", keyValuePair.Key, keyValuePair.Value))
        Next
      End If

    Catch ex As Exception
      If Not IsNothing(log) Then
        log.Debug("GarminNuviNew() - failure", ex)
      End If
    End Try

    ' Combines the name and ID; for example, name X and ID 123 give X (Unit ID 123). Start writes
    ' this value to the registry.
    _POILoaderDeviceName = _deviceName.Trim + " (Unit ID " + unitID.Trim + ")"

    Stream.Close()

  End Sub
End Class

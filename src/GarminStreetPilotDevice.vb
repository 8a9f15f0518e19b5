' Builds a device description from a name string and a numeric unit ID, for the registry-driven
' loader flow of its base class.
Imports System.Data.SQLite
Imports Microsoft.Win32
Imports System.Security.Principal

Public Class GarminStreetPilotDevice
  Inherits GarminDevice
  Public Sub New(ByVal devicename As String, ByVal id As UInt32)
    MyBase.New()
    _brand = "Garmin"

    ' Text from Software V onward is dropped, so a name like Model 7 Software Version 2 becomes
    ' Model 7.
    If devicename.Contains("Software V") Then
      _deviceName = devicename.Substring(0, devicename.IndexOf("Software V")).Trim(" ")
    Else
      _deviceName = devicename.Trim(" ")
    End If

    _POILoaderDeviceName = _deviceName + " (Unit ID " + CStr(id) + ")"

  End Sub

End Class

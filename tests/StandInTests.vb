Imports Microsoft.Win32
Imports System.Windows.Forms

''' <summary>
''' The jobs that run through the stand-ins: the ActiveSync link, the Garmin USB unit and POI Loader.
''' </summary>
Public Class StandInTests
    Implements IDisposable
    ''' <summary>
    ''' Semicolon-separated product data read by the USB scan from DETECTOR_GARMIN_USB. The device
    ''' name comes from the last field without its version text, and the first field is the unit ID
    ''' shown in LastDevice.
    ''' </summary>
    Private Const UsbUnit As String = "3456789012;263;410;StreetPilot c340 Software Version 4.10"
    Private Const POILoaderKey As String = "SOFTWARE\Garmin\Applications\POI Loader"

    ''' <summary>A unit with a TomTom navigator and a Route 66, linked over ActiveSync; scanned as a caller scans it.</summary>
    Private Function ScanActiveSyncUnit(ByRef unit As String) As List(Of NavDevice)
        ' The unit is a new folder holding a navigator settings file, a current-map path, an
        ' activation key and a map preferences file. DETECTOR_ACTIVESYNC_ROOT points the scan at
        ' it, and the folder comes back through unit.
        unit = NewFolder()
        Put(unit, "Program Files/Navigator/ttnavigator.bif", "[TomTom NAVIGATOR]" & vbLf & "DeviceName=Navigator 6" & vbLf)
        ' Four zero bytes come before the map path, which ends in a zero byte. Files for the first
        ' device land in the Storage Card/Europe folder this path names.
        Put(unit, "Program Files/Navigator/CurrentMap.dat", New String(Chr(0), 4) & "\Storage Card\Europe\" & Chr(0))
        Put(unit, "Storage Card/ActivationKey.dat", "key")
        ' An Integer 0, then the byte 29, which is the length of the 29-character path after it.
        Put(unit, "Storage Card/prefs.ini", Bytes(0, CByte(29), "\Storage Card\Maps\Europe.prm"))
        Directory.CreateDirectory(Path.Combine(unit, "Storage Card/Europe"))
        Directory.CreateDirectory(Path.Combine(unit, "Storage Card/POIS/Europe"))
        Environment.SetEnvironmentVariable("DETECTOR_ACTIVESYNC_ROOT", unit)
        Dim connect As New POIConnect(New Control)
        connect.FindBrandDevice("TomTom", POIConnect.ScanTypes.activesync, Nothing)
        Return connect.Devices
    End Function

    <Fact>
    Sub The_ActiveSync_scan_finds_a_TomTom_and_a_Route66_on_the_unit()
        Dim unit As String = Nothing
        Dim found = ScanActiveSyncUnit(unit)
        Assert.Equal({"TomTom - Navigator 6", "Route66 - Route 66"}, found.Select(Function(d) d.ToString()))
        Assert.All(found, Sub(d) Assert.Equal(POIConnect.ScanTypes.activesync, d.ScannedOn))
        ' With the variable cleared, the same scan finds no device, so both devices came only from
        ' the folder.
        Environment.SetEnvironmentVariable("DETECTOR_ACTIVESYNC_ROOT", Nothing)
        Dim connect As New POIConnect(New Control)
        connect.FindBrandDevice("TomTom", POIConnect.ScanTypes.activesync, Nothing)
        Assert.Empty(connect.Devices)
    End Sub

    <Fact>
    Sub Devices_over_ActiveSync_get_their_files_on_the_unit()
        Dim unit As String = Nothing
        Dim devices As List(Of NavDevice) = ScanActiveSyncUnit(unit)
        For Each device As NavDevice In devices
            ' Each device runs Start, CopyFiles and Complete in that order. ResultCopyFiles
            ' supplies the failure message.
            Assert.True(device.Start() AndAlso device.CopyFiles(Cams()) AndAlso device.Complete(), device.ResultCopyFiles)
        Next
        AssertCams(Import(Path.Combine(unit, "Storage Card/Europe/cams.ov2")))
        AssertCams(Import(Path.Combine(unit, "Storage Card/POIS/Europe/cams.csv")))
        Assert.Equal(Cams().imgBytes, File.ReadAllBytes(Path.Combine(unit, "Storage Card/Europe/cams.bmp")))
        Assert.Equal(Cams().imgBytes, File.ReadAllBytes(Path.Combine(unit, "Storage Card/POIS/Europe/cams.bmp")))
        ' A collection whose temp file can't be written is not sent.
        Dim blocked = {".ov2", ".csv"}.Select(Function(ext) Directory.CreateDirectory(Path.GetTempPath() & "blocked" & ext)).ToList()
        Dim pois As POICollection = Cams()
        pois.Text = "blocked"
        For Each device As NavDevice In devices
            Assert.True(device.Start())
            Assert.False(device.CopyFiles(pois))
        Next
        blocked.ForEach(Sub(folder) folder.Delete())
    End Sub

    Private Shared Function ScanUsb() As GarminStreetPilotDevice
        Environment.SetEnvironmentVariable("DETECTOR_GARMIN_USB", UsbUnit)
        Dim connect As New POIConnect(New Control)
        connect.FindNavigation("usb")
        ' Single needs exactly one device, and Cast needs it to be this device type.
        Return connect.Devices.Cast(Of GarminStreetPilotDevice)().Single()
    End Function

    <Fact>
    Sub The_USB_scan_finds_a_Garmin_by_its_product_data()
        Dim garmin As GarminStreetPilotDevice = ScanUsb()
        Assert.Equal("StreetPilot c340", garmin.DeviceName)
        Assert.Equal(POIConnect.ScanTypes.usb, garmin.ScannedOn)
    End Sub

    <Fact>
    Sub Garmin_Start_seeds_POI_Loaders_settings_and_CopyFiles_writes_the_csv()
        Dim garmin As GarminStreetPilotDevice = ScanUsb()
        ' Removing the user's Settings key makes Start write the settings from nothing.
        Registry.LocalMachine.CreateSubKey(POILoaderKey).SetValue("InstallDir", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "POILoader.exe"))
        Registry.CurrentUser.DeleteSubKeyTree("Software\\GARMIN\\POILoader\\Settings", False)
        Assert.True(garmin.Start(), garmin.ResultCopyFiles)
        Dim settings As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\\GARMIN\\POILoader\\Settings")
        Assert.Equal("StreetPilot c340 (Unit ID 3456789012)", settings.GetValue("LastDevice"))
        ' Directory is the temp path's garmin folder with a trailing backslash, and CopyFiles
        ' writes cams.csv there.
        Dim folder As String = Path.GetTempPath() & "garmin\"
        Assert.Equal(folder, settings.GetValue("Directory"))
        Assert.True(garmin.CopyFiles(Cams()))
        AssertCams(Import(Path.Combine(Path.GetTempPath(), "garmin", "cams.csv")))
        ' Later runs find the settings and only point them at this device and folder again.
        Registry.CurrentUser.OpenSubKey("Software\\GARMIN\\POILoader\\Settings", True).DeleteValue("LastDevice")
        ' With the settings already present, Start only writes LastDevice again.
        Assert.True(garmin.Start(), garmin.ResultCopyFiles)
        Assert.Equal("StreetPilot c340 (Unit ID 3456789012)", Registry.CurrentUser.OpenSubKey("Software\\GARMIN\\POILoader\\Settings").GetValue("LastDevice"))

        Registry.LocalMachine.DeleteSubKeyTree(POILoaderKey)
        ' Without the install key, Start returns False and ResultCopyFiles asks for POILoader to
        ' be installed.
        Assert.False(garmin.Start())
        Assert.StartsWith("Please install POILoader", garmin.ResultCopyFiles)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Both variables and the install key are cleared after every test. Passing False lets
        ' DeleteSubKeyTree pass over a missing key without throwing.
        Environment.SetEnvironmentVariable("DETECTOR_ACTIVESYNC_ROOT", Nothing)
        Environment.SetEnvironmentVariable("DETECTOR_GARMIN_USB", Nothing)
        Registry.LocalMachine.DeleteSubKeyTree(POILoaderKey, False)
    End Sub
End Class

' Finds navigation devices attached to the PC over three channels: a RAPI ActiveSync link,
' removable drives searched for brand-specific files, and a Garmin unit over USB. Each Find
' function returns a device object or Nothing. The scan routines add each hit to the shared
' Devices list and tag it with the ScanTypes channel it came from. Progress goes out through
' DoUpdate, which raises Update on the parent control's thread, and ScanReady marks the end of
' FindAllDevices or FindBrandDevice. Only FindAllDevices and FindNavigation clear Devices.
Imports OpenNETCF.Desktop.Communication
Imports Microsoft.Win32
Imports log4net.Config
Imports System.IO

Public Class POIConnect

    ''' <summary>
    ''' Filled by the scan routines. FindBrandDevice appends to it without clearing, so repeated
    ''' brand scans accumulate entries.
    ''' </summary>
    Public Devices As New List(Of NavDevice)
    Public Event Update(ByVal name As String, ByVal complete As Integer)
    Public Event ScanReady As EventHandler
    Private _log As log4net.ILog
    ''' <summary>
    ''' FindAllDevices runs the ActiveSync scan only when this field is not Nothing, while
    ''' FindBrandDevice assigns a new instance itself.
    ''' </summary>
    Public ActiveSync As RAPI
    Private _parent As Control

    Public Enum ScanTypes As Integer
        Removable = 1
        usb = 2
        activesync = 3
    End Enum

    Public Function FindGarminNuvi(ByVal drive As DriveInfo) As GarminNuviDevice
        If Not IsNothing(_log) Then
            _log.Debug("FindGarminNuvi() - Scanning")
        End If
        Dim oDev As GarminNuviDevice = Nothing
        ' The XML file may sit in any folder of the drive, since FindFile searches recursively.
        ' The opened reader is handed to the device and not closed here.
        Dim xml As FileInfo = FindFile(drive.RootDirectory, "GarminDevice.xml")
        If Not xml Is Nothing Then
            Dim xmlFile = xml.OpenText()
            oDev = New GarminNuviDevice(drive.RootDirectory.Name, drive.VolumeLabel, xmlFile, _log)
            oDev.DriveLetter = drive.RootDirectory.Name
            If Not IsNothing(_log) Then
                _log.Debug(String.Format("FindGarminNuvi() - {0} : {1}", My.Resources.POIConnect.DeviceFound, oDev.DeviceName))
            End If
        End If
        Return oDev
    End Function

    Public Function FindMIO(ByVal drive As DriveInfo) As MIODevice
        If Not IsNothing(_log) Then
            _log.Debug("FindMIO() - Scanning")
        End If
        Dim oDev As MIODevice = Nothing
        Dim LICENSEDB As FileInfo = FindFile(drive.RootDirectory, "LICENSE.DB")
        Dim iGo As FileInfo = FindFile(drive.RootDirectory, "iGo.db")
        ' Both files are searched for independently from the drive root, and both must be found,
        ' but they need not be in the same folder.
        If Not LICENSEDB Is Nothing AndAlso Not iGo Is Nothing Then
            oDev = New MIODevice(drive.RootDirectory.Name, LICENSEDB.FullName, iGo.FullName)
            oDev.DriveLetter = drive.RootDirectory.Name
            If Not IsNothing(_log) Then
                _log.Debug(String.Format("FindMIO() - {0} : {1}", My.Resources.POIConnect.DeviceFound, oDev.DeviceName))
            End If
        End If
        Return oDev
    End Function

    Public Sub New(ByVal parent As Control, Optional ByVal log As log4net.ILog = Nothing)
        _parent = parent
        _log = log
    End Sub

    Public Sub DoUpdate(ByVal name As String, ByVal complete As Integer)
        ' From another thread the call re-enters itself through Control.Invoke, which blocks until
        ' the parent's thread has raised Update. DoUpdateDelegate must therefore match this
        ' method's (String, Integer) signature.
        If _parent.InvokeRequired Then
            Dim d As New DoUpdateDelegate(AddressOf DoUpdate)
            _parent.Invoke(d, New Object() {name, complete})
        Else
            RaiseEvent Update(name, complete)
        End If
    End Sub

    Public Sub FindAllDevices()
        Try
            ' Clear discovered NavDevices
            Devices.Clear()
            ' Progress checkpoints are fixed at 10, 30, 90 and 100, and the removable-drive scan
            ' reports its own steps between 30 and 90.
            DoUpdate("", 10)
            ' Scan Active Sync
            If Not IsNothing(ActiveSync) Then ScanActiveSync()
            DoUpdate("", 30)
            ' Scan Removable Drives
            ScanRemovableDrives()
            DoUpdate("", 90)
            ' Scan USB
            ScanUsbDll()
            DoUpdate("", 100)
            RaiseEvent ScanReady(Me, New EventArgs)
        Catch ex As Exception
            ' An exception in any step skips the remaining scans and ScanReady. It is only logged,
            ' and only when a logger was given.
            If Not IsNothing(_log) Then
                _log.Debug("FindDevices Error", ex)
            End If
        End Try
    End Sub

    Public Sub FindBrandDevice(ByVal brand As String, ByVal ondev As ScanTypes, ByVal drive As DriveInfo)
        If ondev = ScanTypes.usb Then
            ScanUsbDll()
        ElseIf ondev = ScanTypes.Removable Then
            Dim oDev As NavDevice = Nothing
            ' Brand matching ignores case. "navigon" and any unknown brand leave oDev Nothing, so
            ' nothing is added.
            Select Case (brand.ToLower)
                Case "tomtom"
                    oDev = FindTomTomGo(drive)
                Case "garmin"
                    oDev = FindGarminNuvi(drive)
                Case "mio"
                    oDev = FindMIO(drive)
                Case "route66"
                    oDev = FindR66(drive)
                Case "igo"
                    oDev = FindiGo(drive)
                Case "navigon"
            End Select
            If Not IsNothing(oDev) Then
                oDev.ScannedOn = ScanTypes.Removable
                Devices.Add(oDev)
            End If
        ElseIf ondev = ScanTypes.activesync Then
            'Test het apparaat op Active Sync
            Try
                ' A new RAPI object is created on each call because ScanActiveSync disconnects and
                ' disposes the one it uses. If construction throws, the ActiveSync scan is
                ' skipped.
                ActiveSync = New RAPI
            Catch ex As Exception
                ActiveSync = Nothing
            End Try
            If Not IsNothing(Me.ActiveSync) Then
                ScanActiveSync()
            End If
        End If
        ' Announce end scan
        RaiseEvent ScanReady(Me, New EventArgs)
    End Sub

    ' =====================================
    ' Find a navigation device for current DriveLetter
    Public Sub FindNavigation(ByVal driveLetter As String)
        Dim sTest As String = ""
        Try
            Devices.Clear()
            ' The literal "usb" selects the USB scan, and anything else goes to the DriveInfo
            ' constructor, which accepts a letter such as "E" or a root such as "E:\" and throws
            ' otherwise, into the Catch below. Unlike FindAllDevices, this raises no ScanReady
            ' event.
            If driveLetter = "usb" Then
                ScanUsbDll()
            Else
                ' 60 is split over six brand checks, so progress runs 40 to 90.
                ScanRemovableDrives(New DriveInfo(driveLetter), 60)
            End If
        Catch ex As Exception
            If Not IsNothing(_log) Then
                _log.Debug("FindDevices Error", ex)
            End If
        End Try

    End Sub

    Private Sub ScanActiveSync()
        Try
            ' The inner Finally disconnects and disposes the RAPI object on every exit path,
            ' including the early Exit Sub calls below. The outer Catch logs any failure,
            ' including one raised by that cleanup.
            Try
                ActiveSync.Connect(False, -1)
                If Not ActiveSync.DevicePresent Then
                    Trace.TraceInformation(My.Resources.POIConnect.NoDeviceDonnected)
                    Exit Sub
                End If

                ' Search for TomTom
                Dim bFound As Boolean = False
                ' The .bif candidates are tried in order and the first one present wins. Its
                ' stream is read together with CurrentMap.dat, which is looked for first under the
                ' Navigator folder and then under My Documents.
                Dim aTTAppFps As String() = "\Program Files\Navigator\ttnavigator.bif;\Program Files\Navigator\ttmobile.bif".Split(";"c)
                For Each sTTAppFp As String In aTTAppFps
                    If (ActiveSync.DeviceFileExists(sTTAppFp)) Then
                        Dim streamTTNavigator As IO.Stream = ActiveSync.CopyStreamFromDevice(sTTAppFp)
                        Dim sCurrentMapFp As String = "\Program Files\Navigator\CurrentMap.dat"
                        If Not ActiveSync.DeviceFileExists(sCurrentMapFp) Then
                            sCurrentMapFp = "\My Documents\TomTom\CurrentMap.dat"
                            If Not ActiveSync.DeviceFileExists(sCurrentMapFp) Then
                                Trace.TraceInformation(My.Resources.POIConnect.NoNavDeviceFound)
                                ' Returning here, rather than leaving the loop, also skips the
                                ' Route 66 check further down.
                                Exit Sub
                            End If
                        End If
                        Dim streamCurrentMap As IO.Stream = ActiveSync.CopyStreamFromDevice(sCurrentMapFp)
                        Dim bifReader = New StreamReader(streamTTNavigator)
                        Dim mapReader = New StreamReader(streamCurrentMap)
                        Dim device As New TomTomActiveSyncDevice(bifReader, mapReader, Nothing)
                        device.ScannedOn = ScanTypes.activesync
                        Devices.Add(device)
                        Trace.TraceInformation(My.Resources.POIConnect.DeviceFound & ": " & device.DeviceName)
                        bFound = True
                        Exit For
                    End If
                Next

                ' Without a .bif file, the Navigator executable alone is enough to report a TomTom
                ' device, which is built with Nothing in place of the bif reader.
                If Not bFound Then
                    Dim sTTAppFp As String = "\Program Files\Navigator\TomTom Navigator.exe"
                    If ActiveSync.DeviceFileExists(sTTAppFp) Then
                        Dim sCurrentMapFp As String = "\Program Files\Navigator\CurrentMap.dat"
                        If Not ActiveSync.DeviceFileExists(sCurrentMapFp) Then
                            sCurrentMapFp = "\My Documents\TomTom\CurrentMap.dat"
                            If Not ActiveSync.DeviceFileExists(sCurrentMapFp) Then
                                Trace.TraceInformation(My.Resources.POIConnect.NoNavDeviceFound)
                                Exit Sub
                            End If
                        End If
                        Dim streamCurrentMap As IO.Stream = ActiveSync.CopyStreamFromDevice(sCurrentMapFp)
                        Dim mapReader = New StreamReader(streamCurrentMap)
                        Dim device As New TomTomActiveSyncDevice(Nothing, mapReader, Nothing)
                        device.ScannedOn = ScanTypes.activesync
                        Devices.Add(device)
                        Trace.TraceInformation(My.Resources.POIConnect.DeviceFound & ": " & device.DeviceName)
                    End If
                End If

                ' Search for Route 66
                Dim sR66ActivationKeydat As String = "\Storage Card\ActivationKey.dat"
                ' Route 66 is reported only when both ActivationKey.dat and prefs.ini are on the
                ' storage card, and only prefs.ini is read.
                If ActiveSync.DeviceFileExists(sR66ActivationKeydat) Then
                    ' Search for prefs.ini
                    Dim sR66prefsini As String = "\Storage Card\prefs.ini"
                    If ActiveSync.DeviceFileExists(sR66prefsini) Then
                        Dim R66PrefsStream As IO.Stream = ActiveSync.CopyStreamFromDevice(sR66prefsini)
                        Dim device As New Route66ASync(R66PrefsStream)
                        device.ScannedOn = ScanTypes.activesync
                        Devices.Add(device)
                        Trace.TraceInformation(My.Resources.POIConnect.DeviceFound & ": " & device.DeviceName)
                    End If
                End If
            Finally
                ActiveSync.Disconnect()
                ActiveSync.Dispose()
            End Try
        Catch ex As Exception
            Trace.TraceInformation(My.Resources.POIConnect.SearchingActiveSyncFailed & ": " & ex.Message)
        End Try
    End Sub

    Private Sub ScanRemovableDrives(ByVal drive As DriveInfo, ByVal incProg As Integer)
        ' iProgress restarts at 30 on every call, so with several drives each one reports its own
        ' run up from 30 instead of continuing from the previous drive.
        Dim iProgress As Integer = 30
        ' The / operator yields a Double, and assigning it back to the Integer rounds to even. One
        ' drive gives 60/6 = 10, so steps run 40 to 90. Four drives give 15/6 = 2.5, which becomes
        ' 2, so each drive reports 32 up to 42.
        incProg = incProg / 6
        Try
            Dim device As NavDevice = Nothing

            iProgress += incProg
            DoUpdate("", iProgress)
            ' The brand checks run in a fixed order and every match is added, so one drive can
            ' yield several devices.
            device = FindR66(drive)
            If Not IsNothing(device) Then
                device.ScannedOn = ScanTypes.Removable
                Devices.Add(device)
            End If

            iProgress += incProg
            DoUpdate("", iProgress)
            device = FindTomTomGo(drive)
            If Not IsNothing(device) Then
                device.ScannedOn = ScanTypes.Removable
                Devices.Add(device)
            End If

            iProgress += incProg
            DoUpdate("", iProgress)
            device = FindGarminNuvi(drive)
            If Not IsNothing(device) Then
                device.ScannedOn = ScanTypes.Removable
                Devices.Add(device)
            End If

            iProgress += incProg
            DoUpdate("", iProgress)
            device = FindMIO(drive)
            If Not IsNothing(device) Then
                device.ScannedOn = ScanTypes.Removable
                Devices.Add(device)
            End If

            iProgress += incProg
            DoUpdate("", iProgress)
            device = FindiGo(drive)
            If Not IsNothing(device) Then
                device.ScannedOn = ScanTypes.Removable
                Devices.Add(device)
            End If

            iProgress += incProg
            DoUpdate("", iProgress)
            ' A Navigon install is recognized by navigon.exe with version.xml in that folder or
            ' below it. It is only shown in a message box and never added to Devices.
            Dim navigonFile As FileInfo = FindFile(drive.RootDirectory, "navigon.exe")
            If Not IsNothing(navigonFile) Then
                Dim navigonVersionFile = FindFile(navigonFile.Directory, "version.xml")
                If Not navigonVersionFile Is Nothing Then
                    Dim navigonXMLFile = navigonVersionFile.OpenText()
                    Dim oNavigon As Navigon = New Navigon(navigonFile.DirectoryName, drive.VolumeLabel, navigonXMLFile)
                    oNavigon.ScannedOn = ScanTypes.Removable
                    MsgBox("Found:" & oNavigon.ToString & "! But this device is not (yet) supported", vbInformation)
                End If
            End If
        Catch ex As Exception
            ' Any failure aborts the remaining checks for this drive only. The log entry names the
            ' drive but not the exception.
            If Not IsNothing(_log) Then
                _log.Debug(String.Format("ScanRemovableDrives() - {0} : {1}", My.Resources.POIConnect.SearchDriveFailed, drive.Name))
            End If
        End Try

    End Sub

    Private Sub ScanRemovableDrives()
        ' GetDrives is called once when the query is built, but the Where filter, including
        ' IsReady, is evaluated again by Count and again by the loop.
        Dim Drives = From d In DriveInfo.GetDrives _
            Where d.DriveType = DriveType.Removable And d.IsReady = True
        Dim incProg = 60
        ' The 60-point share between 30 and 90 is divided among the drives; for example, three
        ' drives get 20 each. With no ready removable drive the loop does not run and no progress
        ' is reported.
        If Drives.Count > 0 Then incProg = 60 / Drives.Count
        For Each drive As DriveInfo In Drives
            ScanRemovableDrives(drive, incProg)
        Next drive

    End Sub

    Private Sub ScanUsbDll()
        Try
            Dim grmn = New Garmin()
            If grmn.InitDevice() Then
                'Endianness! http://www.usb.org/developers/whitepapers/wp_little_endian_data_types.pdf
                '14 00 00 00 FF 00 00 00 {.....}  22 bytes name version
                Dim bDeviceInfoRequest(11) As Byte
                bDeviceInfoRequest(0) = &H14
                bDeviceInfoRequest(1) = &H0
                bDeviceInfoRequest(2) = &H0
                bDeviceInfoRequest(3) = &H0
                bDeviceInfoRequest(4) = &HFE
                bDeviceInfoRequest(5) = &H0
                bDeviceInfoRequest(6) = &H0
                bDeviceInfoRequest(7) = &H0
                bDeviceInfoRequest(8) = &H0
                bDeviceInfoRequest(9) = &H0
                bDeviceInfoRequest(10) = &H0
                bDeviceInfoRequest(11) = &H0
                grmn.SendPacket(bDeviceInfoRequest)
                Dim packet() As Byte
                ' Incoming packets are discarded until one arrives with &H14 at offset 0 and &HFF
                ' at offset 4. The device name is the ASCII text from offset 16 up to the first
                ' zero byte.
                Do
                    packet = grmn.GetPacket()
                Loop Until packet(0) = &H14 And packet(4) = &HFF
                Dim deviceName As String = ""
                Dim asciiEnc = New System.Text.ASCIIEncoding()
                Dim i As Integer = 16
                ' For example, if bytes 16 to 19 hold "A", "B", " " and 0, the loop stops at i =
                ' 19, GetString reads three bytes and Trim leaves "AB". A packet with no zero byte
                ' after offset 16 throws, and the Catch below logs it.
                Do While packet(i) <> 0
                    i += 1
                Loop
                deviceName = asciiEnc.GetString(packet, 16, i - 16).Trim(" "c)
                grmn.CloseHandler()
                Dim device As New GarminStreetPilotDevice(deviceName, grmn.UnitID)
                device.ScannedOn = ScanTypes.usb
                Devices.Add(device)
                Trace.TraceInformation(My.Resources.POIConnect.DeviceFound & ": " & device.DeviceName)
            End If
        Catch ex As Exception
            If Not IsNothing(_log) Then
                _log.Debug("ScanUSB() - Failure", ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Searches depth-first: a match in the directory itself wins over any subfolder, and
    ''' subfolders are tried in GetDirectories order. The name may hold wildcards, as in "tt*.bif".
    ''' An exception in one directory makes only that call return Nothing, so an unreadable
    ''' subfolder is skipped while its siblings are still searched.
    ''' </summary>
    Private Function FindFile(ByRef directory As DirectoryInfo, ByRef fileName As String) As FileInfo
        Try
            Dim aFiles = directory.GetFiles(fileName)
            If aFiles.Length > 0 Then
                Return aFiles(0)
            End If
            Dim aDirs = directory.GetDirectories
            For Each dir As DirectoryInfo In aDirs
                Dim file As FileInfo = FindFile(dir, fileName)
                If Not file Is Nothing Then
                    Return file
                End If
            Next dir
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function FindPioneer(ByVal drive As DriveInfo) As PioneerDevice
        If Not IsNothing(_log) Then
            _log.Debug("Pioneer() - Scanning")
        End If
        Dim oDev As PioneerDevice = Nothing
        ' Unlike the other checks, this looks only at the fixed POI\speedcam folder under the root
        ' and does not search recursively.
        Dim speedcamPath As String = drive.RootDirectory.ToString & "\POI\speedcam\"
        If IO.File.Exists(speedcamPath & "SpeedcamUpdates.spb") Then
            oDev = New PioneerDevice(speedcamPath, "Pioneer", "")
            oDev.DriveLetter = drive.RootDirectory.Name
        End If

        Return oDev
    End Function

    Public Function FindR66(ByVal drive As DriveInfo) As Route66
        If Not IsNothing(_log) Then
            _log.Debug("Route66() - Scanning")
        End If
        Dim oDev As Route66 = Nothing
        Dim R66File As FileInfo = FindFile(drive.RootDirectory, "R66*.exe")
        If Not R66File Is Nothing Then
            ' prefs.ini must sit in the same folder as the R66 executable, because subfolders are
            ' not searched here.
            Dim prefsINI As FileInfo() = R66File.Directory.GetFiles("prefs.ini")
            If prefsINI.Length > 0 Then
                Dim prefsFile As FileInfo = prefsINI(0)
                ' The opened stream is passed to the Route66 device and not closed here.
                Dim prefsStream As IO.FileStream = prefsFile.OpenRead()
                oDev = New Route66(prefsStream, R66File.DirectoryName)
                oDev.DriveLetter = drive.RootDirectory.Name
                If Not IsNothing(_log) Then
                    _log.Debug(String.Format("Route66() - {0} : {1}", My.Resources.POIConnect.DeviceFound, oDev.DeviceName))
                End If
            End If
        End If
        Return oDev
    End Function

    Public Function FindTomTomGo(ByVal drive As DriveInfo) As TomTomGoDevice
        Dim tt As FileInfo
        Dim currentMap As FileInfo

        If Not IsNothing(_log) Then
            _log.Debug("FindTomTomGo() - Scanning")
        End If
        Dim oDev As TomTomGoDevice = Nothing
        tt = FindFile(drive.RootDirectory, "tt*.bif")
        If Not tt Is Nothing Then
            Dim ttFile = tt.OpenText()
            ' CurrentMap.dat is searched for from the drive root independently of the .bif file.
            ' If it is missing, the open bif reader is closed and no device is returned.
            currentMap = FindFile(drive.RootDirectory, "CurrentMap.dat")
            If IsNothing(currentMap) Then
                ttFile.Close()
                Return Nothing
            End If
            Dim currentMapFile = currentMap.OpenText()
            oDev = New TomTomGoDevice(drive.RootDirectory.Name, ttFile, currentMapFile, _log)
            If Not IsNothing(_log) Then
                _log.Debug(String.Format("FindTomTomGo() - {0} : {1}", My.Resources.POIConnect.DeviceFound, oDev.DeviceName))
            End If
        End If
        Return oDev
    End Function

    Public Function FindiGo(ByVal drive As DriveInfo) As iGO8
        Dim iGo As FileInfo

        If Not IsNothing(_log) Then
            _log.Debug("FindiGo() - Scanning")
        End If
        Dim oDev As iGO8 = Nothing
        iGo = FindFile(drive.RootDirectory, "iGo.exe")
        If Not IsNothing(iGo) Then
            Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(iGo.FullName)
            ' Only version 8 or later counts. A product version of 7.x gives Nothing, while 8.x or
            ' 9.x builds an iGO8 device with the full version string.
            If (versionInfo.ProductMajorPart >= 8) Then
                oDev = New iGO8(iGo.DirectoryName, "iGO", versionInfo.ProductVersion)
                oDev.DriveLetter = drive.RootDirectory.Name
                If Not IsNothing(_log) Then
                    _log.Debug(String.Format("FindiGo() - {0} : {1}", My.Resources.POIConnect.DeviceFound, oDev.DeviceName))
                End If
            End If
        End If
        Return oDev
    End Function

End Class

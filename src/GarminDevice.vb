' Puts points of interest on a device by driving a desktop loader program. Start clears a
' temporary folder, finds the loader's executable through the registry and rejects old versions.
' It then writes the loader's settings so that the loader reads that folder and targets this
' device. CopyFiles exports each collection as a CSV file into the folder. Complete runs the
' loader silently, confirms its dialog with an Enter keystroke, renames the file it produced on
' the device and deletes the folder. Start must succeed first, because it sets the folder path and
' the executable path that the other two use, and subclasses must set the device name before Start
' runs.
Imports System.Data.SQLite
Imports Microsoft.Win32
Imports System.Security.Principal

Public Class GarminDevice
    Inherits NavDevice

  Protected _POILoaderDeviceName As String = ""
  Protected _temppath As String = ""
  Protected _POILoaderPath As String = String.Empty

#Region "APIs..."
  Private Declare Auto Function FindWindow Lib "USER32.DLL" Alias "FindWindow" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr

  <System.Runtime.InteropServices.DllImport("USER32.DLL", EntryPoint:="SetForegroundWindow", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
  Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
  End Function
#End Region

  ''' <summary>
  ''' Removes a folder tree depth-first: its files, then each subfolder, then the folder itself. Any
  ''' error, including a folder that does not exist, ends the deletion quietly, so callers can pass
  ''' a path that may be absent.
  ''' </summary>
  Private Sub Deltree(ByVal path As String)
    Try
      ' Delete all the files in the directory.
      For Each s As String In IO.Directory.GetFiles(path)
        IO.File.Delete(s)
      Next s
      ' Iterate through the subdirectories recursively.
      For Each s As String In IO.Directory.GetDirectories(path)
        Deltree(s)
      Next s

      ' Delete the directory.
      IO.Directory.Delete(path)
    Catch ex As Exception
    End Try
  End Sub


  Public Overrides Function Start() As Boolean

    _mapPath = IO.Path.GetTempPath & "garmin\"
    _temppath = _mapPath

    Deltree(_mapPath)

    IO.Directory.CreateDirectory(_mapPath)      'Make sure it is empty

    'Find POILoader
    Dim RegKey As RegistryKey
    Try
      RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE", False).OpenSubKey("Garmin", False).OpenSubKey("Applications", False).OpenSubKey("POI Loader", False)
      _POILoaderPath = RegKey.GetValue("InstallDir")
      ' When the install value holds only the executable's name, the full path is built by putting
      ' the drivers folder from another key in front of it. Any missing key gives a null
      ' reference, which the catch reports as the loader not being installed.
      If _POILoaderPath = "PoiLoader.exe" Then
        RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE", False).OpenSubKey("Garmin", False).OpenSubKey("Installed", False)
        _POILoaderPath = RegKey.GetValue("DriversDir") + _POILoaderPath
      End If
    Catch ex As Exception
      _resultCopyFiles = "Please install POILoader from Garmin at http://www8.garmin.com/products/poiloader/"
      Return False
    End Try

    'Check the POILoader version
    Try
      Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(_POILoaderPath)

      Dim version As Integer = 0
      Int32.TryParse(myFileVersionInfo.FileVersion.Replace(".", ""), version)

      If version < 2530 Then
        _resultCopyFiles = "Please install the latest version of POILoader from Garmin at http://www8.garmin.com/products/poiloader/"
        Return False
      End If
    Catch ex As Exception
      _resultCopyFiles = "Please install the latest version of POILoader from Garmin at http://www8.garmin.com/products/poiloader/"
      Return False
    End Try

    'Write app info into the default map data path of the Garmin
    Try
      RegKey = Registry.CurrentUser.OpenSubKey("Software\\GARMIN\\POILoader\\Settings", True)

      ' On first use the settings key is filled from a bundled text resource of name=value lines
      ' split on carriage returns. Values starting with hex: are stored as binary, one byte per
      ' comma-separated entry. Other values are stored as strings, except that names containing
      ' LastDevice or Directory take this device's name and the temporary folder. A line without =
      ' throws, which makes Start fail.
      If IsNothing(RegKey) Then
        RegKey = Registry.CurrentUser.CreateSubKey("Software\\GARMIN\\POILoader\\Settings")

        Dim ar As String() = My.Resources.Garmin2530.Split(vbCr)
        For Each line As String In ar
          Dim words() As String = line.Split("=")
          Dim name As String = words(0).Replace(vbLf, "").Replace(vbCrLf, "").Trim(""""c)
          Dim val As String = words(1).Trim(""""c)
          If val.Contains("hex:") Then
            Dim sar() As String = val.Substring(4).Split(",")
            Dim bar(sar.Count - 1) As Byte
            Dim i As Int16 = 0
            For Each s As String In sar
              bar(i) = CByte(s)
              i = i + 1
            Next
            RegKey.SetValue(name, bar)
          Else
            If name.Contains("LastDevice") Then
              val = _POILoaderDeviceName
            End If

            If name.Contains("Directory") Then
              val = _temppath
            End If

            RegKey.SetValue(name, val)
          End If
        Next
      Else
        ' An absent LastDevice is simply set anew.
        RegKey.DeleteValue("LastDevice", False)
        RegKey.SetValue("LastDevice", _POILoaderDeviceName)
        RegKey.SetValue("Directory", _temppath)
      End If
    Catch ex As Exception
      _resultCopyFiles = "Cannot create correct registry files for POILoader from Garmin."
      Return False
    End Try

    Return True

  End Function

  Public Overrides Sub Ping()
  End Sub

  Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
    _resultCopyFiles = ""

    Dim b As Boolean = False

    Try
      ' _mapPath comes from Start. Each collection becomes a CSV named after its text, and a
      ' failed export deletes the partial file so that Complete's loader run does not see it.
      Dim Exporter As BaseExporter = ExportFactory.CreateExporter(".csv", eFileType.Garmin)

      pois.FileName = _mapPath + "\" + pois.Text + ".csv"

      b = Exporter.Export(pois)

      If Not b Then
        IO.File.Delete(pois.FileName)
      End If

    Catch ex As Exception
      _resultCopyFiles = ex.Message
    End Try

    Return b
  End Function

  Public Overrides Function Complete() As Boolean
    Try

      DoNotifyProgress(80)

      ' This path is empty when Start never found the loader; then nothing runs and False is
      ' returned with a message.
      If _POILoaderPath <> String.Empty Then

        ' The loader is started hidden with /silent. The loop below polls the process until it
        ' reports a main window, then brings that window forward and presses Enter in it.
        Dim poiLoader As New Process
        poiLoader.StartInfo.FileName = _POILoaderPath
        poiLoader.StartInfo.Arguments = "/silent"            'Invisible during execution
        poiLoader.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        poiLoader.Start()

        DoNotifyProgress(85)

        Dim hd As IntPtr = IntPtr.Zero
        Do While hd = IntPtr.Zero
          hd = Process.GetProcessById(poiLoader.Id).MainWindowHandle
        Loop

        DoNotifyProgress(85)

        SetForegroundWindow(hd)
        SendKeys.SendWait("{ENTER}")
        poiLoader.WaitForExit()

        DoNotifyProgress(95)

        poiLoader.Close()

        DoNotifyProgress(99)

        ' The drive letter must end in a separator because the device folder is appended to it
        ' directly. A newly produced poi.gpi is renamed to PHPoi.gpi, replacing any earlier one;
        ' File.Delete does not throw on a missing file.
        If IO.File.Exists(_driveLetter + "Garmin\Poi\poi.gpi") Then
          IO.File.Delete(_driveLetter + "Garmin\Poi\PHPoi.gpi")
          IO.File.Move(_driveLetter + "Garmin\Poi\poi.gpi", _driveLetter + "Garmin\Poi\PHPoi.gpi")
        End If

        ' The temporary export folder is removed only after the loader has exited.
        Deltree(_temppath)

        DoNotifyProgress(100)

        Return True
      Else
        _resultCopyFiles = "Cannot find POILoader Application!"
      End If

    Catch ex As Exception
      _resultCopyFiles = ex.Message
    End Try

    Return False
  End Function
End Class

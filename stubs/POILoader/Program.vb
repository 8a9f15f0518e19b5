' Stand-in for Garmin's POI Loader, which GarminDevice finds through the registry
' (HKEY_LOCAL_MACHINE\SOFTWARE\Garmin\Applications\POI Loader, value InstallDir) and starts with
' /silent. It has file version 2.5.3.0 and ends at once.
Module Program
    Sub Main()
    End Sub
End Module

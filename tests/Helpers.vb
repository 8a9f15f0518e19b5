' Tests change environment variables, the registry and mounts: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers
    ''' <summary>The tests' files lie under one folder, which each run empties first.</summary>
    Private ReadOnly Base As String = EmptyBase()

    Private Function EmptyBase() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "detector-tests")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Return folder
    End Function

    Function NewFolder() As String
        Dim folder As String = Path.Combine(Base, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes text or bytes to folder\name, making its folders; returns the full path.</summary>
    Function Put(ByVal folder As String, ByVal name As String, ByVal content As Object) As String
        Dim file As String = Path.Combine(folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        If TypeOf content Is String Then IO.File.WriteAllText(file, content) Else IO.File.WriteAllBytes(file, content)
        Return file
    End Function

    Function Bytes(ByVal ParamArray values As Object()) As Byte()
        Using ms As New MemoryStream, w As New BinaryWriter(ms)
            For Each v In values
                If TypeOf v Is String Then w.Write(Text.Encoding.ASCII.GetBytes(v)) Else w.Write(v)
            Next
            Return ms.ToArray()
        End Using
    End Function

    Function Import(ByVal file As String) As POICollection
        Dim pois As New POICollection With {.FileName = file}
        Assert.True(ImportFactory.CreateImporter(Path.GetExtension(file)).Import(pois))
        Return pois
    End Function

    Sub AssertPoint(ByVal p As POI, ByVal lon As Double, ByVal lat As Double, ByVal name As String)
        Assert.Equal(lon, p.Longitude, 5)
        Assert.Equal(lat, p.Latitude, 5)
        Assert.Equal(name, p.Description)
    End Sub

    Sub AssertCams(ByVal pois As POICollection)
        Assert.Equal(2, pois.Count)
        AssertPoint(pois(0), 4.89, 52.37, "Cam A")
        AssertPoint(pois(1), -3.5, 40.25, "Cam B")
    End Sub

    Function Cams() As POICollection
        Dim pois As New POICollection With {.Text = "cams", .imgBytes = New Byte() {66, 77}}
        pois.AddPOI(4.89, 52.37, "Cam A")
        pois.AddPOI(-3.5, 40.25, "Cam B")
        Return pois
    End Function

    Function Run(ByVal command As String, ByVal args As String) As Integer
        Using p As Process = Process.Start(New ProcessStartInfo(command, args) With {.UseShellExecute = False})
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function
End Module

''' <summary>
''' A folder bind-mounted onto itself, so that Mono lists it as a drive. Mounting needs root.
''' </summary>
Public Class TestDrive
    Implements IDisposable
    Public ReadOnly Root As String = NewFolder()

    Public Function Mount() As DriveInfo
        Assert.Equal(0, Run("mount", "--bind " & Root & " " & Root))
        Dim drive As New DriveInfo(Root)
        ' Never scan "/": a scan walks the whole drive.
        Assert.Equal(Root, drive.Name)
        Return drive
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("umount", Root)
    End Sub
End Class

' Finds the navigation devices on a drive (a mount point, or "usb"), imports a POI file and sends
' it to each device found: Example.exe <drive> <poi file>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("usage: Example.exe <drive|usb> <poi file>")
            Return 2
        End If
        Dim connect As New POIConnect(New Control)
        AddHandler connect.Update, Sub(name As String, complete As Integer) Console.WriteLine("scanning {0}%", complete)
        connect.FindNavigation(args(0))

        Dim pois As New POICollection With {.FileName = Path.GetFullPath(args(1)), .Text = Path.GetFileNameWithoutExtension(args(1))}
        Dim bmp As String = Path.ChangeExtension(pois.FileName, ".bmp")
        If File.Exists(bmp) Then pois.imgBytes = File.ReadAllBytes(bmp)
        Dim importer As BaseImporter = ImportFactory.CreateImporter(Path.GetExtension(pois.FileName))
        If importer Is Nothing OrElse Not importer.Import(pois) Then
            Console.WriteLine("cannot import {0}", args(1))
            Return 1
        End If
        Console.WriteLine("{0} points in {1}", pois.Count, pois.Text)

        For Each device As NavDevice In connect.Devices
            ' Mono names a drive by its folder's name, and the devices join their paths onto DriveLetter.
            If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso args(0) <> "usb" Then device.DriveLetter = Path.GetFullPath(args(0)).TrimEnd("/"c) & "/"
            Dim sent As Boolean = device.Start() AndAlso device.CopyFiles(pois) AndAlso device.Complete()
            Console.WriteLine("{0}: {1} {2}", device, If(sent, "sent", "not sent"), device.ResultCopyFiles)
        Next
        Return 0
    End Function
End Module

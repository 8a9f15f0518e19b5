' Stand-in for OpenNETCF.Desktop.Communication.RAPI, the ActiveSync link to a Windows Mobile unit.
' It plays a unit whose file system is the local folder named by the environment variable
' DETECTOR_ACTIVESYNC_ROOT: a device path such as "\Storage Card\prefs.ini" lies under that folder.
' When the variable is unset or the folder is missing, no device is present after Connect.
Namespace OpenNETCF.Desktop.Communication
    Public Class RAPI
        Implements IDisposable

        Private _root As String

        Public Sub Connect(ByVal waitForInit As Boolean, ByVal timeoutSeconds As Integer)
            Dim root As String = Environment.GetEnvironmentVariable("DETECTOR_ACTIVESYNC_ROOT")
            If Not String.IsNullOrEmpty(root) AndAlso IO.Directory.Exists(root) Then _root = root
        End Sub

        Public ReadOnly Property DevicePresent() As Boolean
            Get
                Return _root IsNot Nothing
            End Get
        End Property

        Private Function LocalPath(ByVal devicePath As String) As String
            If _root Is Nothing Then Throw New InvalidOperationException("No device connected")
            Return IO.Path.Combine(_root, devicePath.Replace("\"c, IO.Path.DirectorySeparatorChar).TrimStart(IO.Path.DirectorySeparatorChar))
        End Function

        Public Function DeviceFileExists(ByVal devicePath As String) As Boolean
            Return IO.File.Exists(LocalPath(devicePath))
        End Function

        Public Function CopyStreamFromDevice(ByVal devicePath As String) As IO.Stream
            Return New IO.MemoryStream(IO.File.ReadAllBytes(LocalPath(devicePath)))
        End Function

        Public Sub CopyFileToDevice(ByVal localFile As String, ByVal devicePath As String, ByVal overwrite As Boolean)
            IO.File.Copy(localFile, LocalPath(devicePath), overwrite)
        End Sub

        Public Sub Disconnect()
            _root = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
        End Sub
    End Class
End Namespace

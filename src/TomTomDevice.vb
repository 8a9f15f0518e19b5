' TomTom devices built from two text streams. The constructor parses key=value pairs from the
' first stream, copies selected keys into the NavDevice identity fields, takes the map folder path
' from the second stream, and closes both streams. TomTomGoDevice writes exports straight to a
' drive path made from the drive letter and the last folder of that map path.
' TomTomActiveSyncDevice exports to the temp folder and pushes the files over a RAPI connection
' opened in Start and closed in Complete. Each writes an .ov2 from the collection and a .bmp from
' its imgBytes.
Option Explicit On
Option Strict On

Public MustInherit Class TomTomDevice
    Inherits NavDevice
    Sub New(ByRef bifStream As IO.StreamReader, ByRef mapStream As IO.StreamReader, Optional ByVal log As log4net.ILog = Nothing)
        Try
            Me._brand = "TomTom"
            If Not IsNothing(bifStream) Then
                Dim line As String = ""
                Dim readValues As Boolean = False
                Dim values As New Dictionary(Of String, String)
                Dim splitted() As String
                ' line starts as "" so the first pass stores nothing; the header test runs after
                ' the parse step, so the header line itself is never stored, and every later line,
                ' including lines in other sections, is parsed.
                While Not line Is Nothing
                    If readValues Then
                        ' In questo caso sono sulla sezione informazioni
                        splitted = line.Split("="c)
                        ' Only the text between the first and second = is kept, so a value
                        ' containing = is cut short; a repeated key makes Add throw, which jumps
                        ' to the Catch and skips the map path read.
                        If splitted.Length > 1 AndAlso Not String.IsNullOrEmpty(splitted(1)) Then
                            values.Add(splitted(0), splitted(1))
                            Me.ValueInfoList.Add(splitted(0), splitted(1))
                        End If
                    End If
                    If line.Trim = "[TomTomGo]" Or line.Trim = "[TomTom NAVIGATOR]" Or line.Trim = "[TomTomMobile]" Then
                        readValues = True
                    End If

                    line = bifStream.ReadLine()
                End While

                ' TryGetValue sets the field to Nothing when the key is absent.
                values.TryGetValue("DeviceName", Me._deviceName)
                values.TryGetValue("DeviceVersionHW", Me._deviceType)
                values.TryGetValue("ApplicationVersion", Me._SWVersion)
                values.TryGetValue("DeviceSerialNumber", Me._serialNumber)
                values.TryGetValue("DeviceUniqueID", Me._uniqueId)
                values.TryGetValue("UserLanguage", Me._userLanguage)

                If Not IsNothing(log) Then
                    For Each val As KeyValuePair(Of String, String) In Me.ValueInfoList
                        log.Debug(String.Format("TomTomNew() - {0}:{1}", val.Key, val.Value))
                    Next
                End If
            End If

            ' The first four characters of the map stream are skipped and its last character is
            ' dropped; if nothing is left, Substring throws and _mapPath stays the empty string
            ' that was read.
            For t As Integer = 0 To 3
                mapStream.Read()
            Next
            Me._mapPath = mapStream.ReadToEnd()
            Me._mapPath = Me._mapPath.Substring(0, Me._mapPath.Length - 1)
        Catch ex As Exception
            If Not IsNothing(log) Then
                log.Debug("TomTomNew() - failure", ex)
            End If
        Finally
            ' The constructor owns both readers and closes them even when parsing fails.
            If Not IsNothing(bifStream) Then bifStream.Close()
            If Not IsNothing(mapStream) Then mapStream.Close()

        End Try
    End Sub

    Public Overrides Function Complete() As Boolean
        Return True
    End Function

    Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
        Return True
    End Function

    Public Overrides Sub Ping()
    End Sub

    Public Overrides Function Start() As Boolean
        Return True
    End Function
End Class

Public Class TomTomGoDevice
    Inherits TomTomDevice
    Sub New(ByVal driveLetter As String, ByRef bifStream As IO.StreamReader, ByRef mapStream As IO.StreamReader, Optional ByVal log As log4net.ILog = Nothing)
        MyBase.New(bifStream, mapStream, log)
        Me._driveLetter = driveLetter
    End Sub

    Public Overrides Sub Ping()
        Dim testPath As String

        ' The drive letter is joined with no separator added, so it must carry its own.
        testPath = Me._driveLetter + GetPath() + "\"
        If IO.Directory.Exists(testPath) Then
            Me._Connected = True
        Else
            Me._Connected = False
        End If
    End Sub

    Public Overrides Function Start() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns the second-to-last segment so a trailing separator is ignored: "SD/maps/Europe/"
    ''' splits into four parts and yields "Europe"; paths with fewer than three parts on either
    ''' separator are returned whole.
    ''' </summary>
    Private Function GetPath() As String
        Dim mapPaths() As String = Me._mapPath.Split("/"c)
        Dim MapName As String
        If mapPaths.Length > 2 Then
            MapName = mapPaths(mapPaths.Length - 2)
        Else
            mapPaths = Me._mapPath.Split("\"c)
            If mapPaths.Length > 2 Then
                MapName = mapPaths(mapPaths.Length - 2)
            Else
                MapName = Me._mapPath
            End If
        End If

        Return MapName
    End Function

    Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
        Dim returnValue As Boolean = True

        Try
            Dim pEngine As BaseExporter
            pEngine = ExportFactory.CreateExporter(".ov2", eFileType.none)

            ' FileName is set on the collection itself so the exporter writes there; a failed
            ' export deletes the partial file.
            pois.FileName = String.Concat(Me._driveLetter, Me.GetPath(), "\", pois.Text, ".ov2")
            returnValue = pEngine.Export(pois)
            If Not returnValue Then
                IO.File.Delete(pois.FileName)
            Else
                If Not pois.imgBytes Is Nothing Then
                    Dim stImg As New IO.FileStream(String.Concat(Me._driveLetter, Me.GetPath(), "\", pois.Text, ".bmp"), IO.FileMode.Create)
                    stImg.Write(pois.imgBytes, 0, pois.imgBytes.Length)
                    stImg.Close()
                End If
            End If
        Catch ex As Exception
            returnValue = False
            Me._resultCopyFiles = ex.Message
        End Try

        Return returnValue
    End Function

    Public Overrides Function Complete() As Boolean
        Return True
    End Function
End Class

Public Class TomTomActiveSyncDevice
    Inherits TomTomDevice
    Private activeSync As OpenNETCF.Desktop.Communication.RAPI


    Sub New(ByRef bifStream As IO.StreamReader, ByRef mapStream As IO.StreamReader, Optional ByVal log As log4net.ILog = Nothing)
        MyBase.New(bifStream, mapStream, log)
        activeSync = Nothing
    End Sub

    ''' <summary>
    ''' CopyFiles uses the RAPI object created here, so Start must run first; Start returns False
    ''' when no device answers.
    ''' </summary>
    Public Overrides Function Start() As Boolean
        ' avvio l'active sync
        activeSync = New OpenNETCF.Desktop.Communication.RAPI

        activeSync.Connect(False, -1)
        If Not activeSync.DevicePresent Then
            Return False
        End If
        Return True
    End Function

    Public Overrides Function Complete() As Boolean
        If Not Me.activeSync Is Nothing Then
            activeSync.Disconnect()
            activeSync.Dispose()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Uses its own RAPI connection so it leaves the one opened by Start alone; Connected is
    ''' cleared first, so a failing Connect leaves it False, though the exception still propagates.
    ''' </summary>
    Public Overrides Sub Ping()
        Me._Connected = False
        Dim pingSync As New OpenNETCF.Desktop.Communication.RAPI()
        Try
            pingSync.Connect(False, -1)
            If pingSync.DevicePresent Then Me._Connected = True
        Finally
            pingSync.Disconnect()
            pingSync.Dispose()
        End Try
    End Sub


    Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
        Me._resultCopyFiles = ""
        Try
            If Not activeSync.DevicePresent Then
                Return False
            End If
            ' copio il file sul dispositivo se riesco
            Dim tempPath As String = IO.Path.GetTempPath
            Dim pEngine As BaseExporter
            Dim res As Boolean
            pEngine = ExportFactory.CreateExporter(".ov2", eFileType.none)
            ' Exports to the temp folder, then copies to _mapPath joined directly with the name,
            ' so _mapPath must end with a separator.
            pois.FileName = tempPath & "\" & pois.Text & ".ov2"
            res = pEngine.Export(pois)
            With pois
                If res Then
                    activeSync.CopyFileToDevice(.FileName, Me._mapPath & .Text & ".ov2", True)

                    IO.File.Delete(.FileName)

                    ' Needs imgBytes: a Nothing value throws here after the .ov2 is already on the
                    ' device, and the Catch returns False.
                    Dim stImg As New IO.FileStream(tempPath & "\" & .Text & ".bmp", IO.FileMode.Create)
                    stImg.Write(pois.imgBytes, 0, pois.imgBytes.Length)
                    stImg.Close()
                    activeSync.CopyFileToDevice(tempPath & "\" & .Text & ".bmp", Me._mapPath & .Text & ".bmp", True)
                    IO.File.Delete(tempPath & "\" & .Text & ".bmp")
                Else
                    IO.File.Delete(.FileName)
                    Return False
                End If
            End With
        Catch ex As Exception
            Me._resultCopyFiles = ex.Message
            Return False
        End Try
        Return True
    End Function

End Class

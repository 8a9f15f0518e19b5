' Appends speed camera points to a comma-separated text file under the map path. Start moves any
' existing list aside as a backup. Within a run, the first CopyFiles call therefore creates the
' file with a header, and later calls append to it. Each call needs GroupInfo for the camera type
' and speed.
Imports System.IO
Imports System.Globalization

Public Class iGO8
  Inherits NavDevice

  Private _file As TextWriter = Nothing
  Private Const speedcamPath As String = "\content\speedcam\"
  Private Const userPath As String = "\content\userdata\poi\"

  Public Overrides Function Start() As Boolean
    'Delete old speedcams
    If File.Exists(_mapPath + speedcamPath + "Speedcams.txt") Then
      Try
        File.Delete(_mapPath + speedcamPath + "Speedcams.old")
        File.Move(_mapPath + speedcamPath + "Speedcams.txt", _mapPath + speedcamPath + "Speedcams.old")
      Catch ex As Exception
        _resultCopyFiles = ex.Message
        Return False
      End Try
    End If


    Return True
  End Function

  Public Overrides Function Complete() As Boolean
    Return True
  End Function

  Sub New(ByVal iGoPath As String, ByVal brand As String, ByVal Version As String)
    _mapPath = iGoPath
    _brand = brand
    _deviceName = "iGO " + Version
    _SWVersion = Version
    OneGroup = True
  End Sub

  Public Overrides Sub Ping()
  End Sub

  Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
    _resultCopyFiles = ""
    Dim b As Boolean = False
    ' A fixed . decimal separator keeps coordinates the same on every machine culture; a comma
    ' separator would split the fields.
    Dim numformat As New NumberFormatInfo

    numformat.NumberDecimalSeparator = "."

    Try
      If Not IsNothing(GroupInfo) Then
        Dim pn As String = _mapPath + speedcamPath + "Speedcams.txt"
        ' The camera type defaults to 1, with 2 for traffic and 4 for section cameras. For
        ' example, a section camera at longitude 4.5 and latitude 52.1 with speed 50 is written as
        ' 4.5,52.1,4,50,0,0.
        Dim camtype As Integer = 1

        Select Case GroupInfo.SortCam
          Case CamTypes.Trafic
            camtype = 2
          Case CamTypes.Section
            camtype = 4
        End Select

        If File.Exists(pn) Then
          'Only append to the list, if existing...
          Using sw As StreamWriter = New StreamWriter(pn, True)
            For Each poi In pois
              sw.WriteLine(String.Format("{0},{1},{2},{3},{4},{5}", poi.Longitude.ToString(numformat), poi.Latitude.ToString(numformat), camtype, GroupInfo.Speed, 0, 0))
            Next
          End Using
        Else
          'Create file to write to...
          Using sw As StreamWriter = New StreamWriter(pn, False)
            sw.WriteLine("X,Y,TYPE,SPEED,DirType,Direction")
            For Each poi In pois
              sw.WriteLine(String.Format("{0},{1},{2},{3},{4},{5}", poi.Longitude.ToString(numformat), poi.Latitude.ToString(numformat), camtype, GroupInfo.Speed, 0, 0))
            Next
          End Using

        End If
        b = True
      Else
        ' Without group information nothing is written and False is returned.
        _resultCopyFiles = "No Group Information"
      End If
    Catch ex As Exception
      _resultCopyFiles = ex.Message
    End Try

    Return b
  End Function

End Class

' Edits the device's POI database through a local copy. The constructor reads the device name,
' type and serial number from a license database. Start copies the POI database to the temp folder
' and loads its folder tree, and CopyFiles adds one folder per collection to that tree in memory.
' Complete rewrites the copy's folder and POI tables from the tree and copies the file back over
' the original. Start must succeed before CopyFiles, which otherwise fails on the unset tree and
' returns False.
Imports OpenNETCF.Desktop.Communication
Imports System.Data.SQLite

Public Class MIODevice
  Inherits NavDevice
  Private _path As String
  Private _mio As MIO = New MIO()
  Private _tree As POIFolders
  Private _igopath As String
  Private _igoTmppath As String

  Public Sub New(ByVal driveletter As String, ByVal licdbfilename As String, ByVal igodb As String)
    _brand = "MIO"
    _freespace = FreeSpace()

    Using con As New SQLiteConnection("Data Source=" + licdbfilename + ";Version=3")
      con.Open()

      Dim sql As String = "SELECT data FROM sec WHERE ID=1"
      Dim c As New SQLiteCommand(sql, con)

      Dim S As String = System.Text.Encoding.Unicode.GetString(c.ExecuteScalar())

      ' The stored value is decoded as UTF-16, and the four characters before the last one become
      ' the name; for a 20-character string these are positions 15 to 18. Only names that start
      ' with C or P, or with A followed by a number, are kept.
      _deviceName = S.Substring(S.Length() - 5, 4)

      Dim t As Integer
      Dim s1, s2 As Boolean

      s1 = _deviceName.StartsWith("C")

      s2 = _deviceName.StartsWith("A") And Integer.TryParse(_deviceName.Substring(1), t)

      If Not (s1 Or s2 Or _deviceName.StartsWith("P")) Then
        _deviceName = "Uknown type"
      End If

      Dim sql2 As String = "Select data FROM LICENSES_DB Where ID = 1"
      Dim c2 As New SQLiteCommand(sql2, con)

      Dim byteArray(250) As Byte
      Dim i As Integer = 0

      ' The blob is read as CRLF-separated lines: the first is skipped, the second is the device
      ' type and the third is the serial number. It must hold at least three terminated lines, or
      ' the scans run past the end and throw out of the constructor.
      byteArray = c2.ExecuteScalar()

      While Not (byteArray(i) = 13 And byteArray(i + 1) = 10)
        i = i + 1
      End While


      'Skip...
      i = i + 2

      While Not (byteArray(i) = 13 And byteArray(i + 1) = 10)
        _deviceType = _deviceType + Chr(byteArray(i))
        i = i + 1
      End While

      _deviceType = _deviceType.Trim(" ")

      'Skip...
      i = i + 2

      While Not (byteArray(i) = 13 And byteArray(i + 1) = 10)
        _serialNumber = _serialNumber + Chr(byteArray(i))
        i = i + 1
      End While

      ' Remove takes off the first 18 characters, the length of that label, so the label is
      ' assumed to start the line.
      If _serialNumber.Contains("Registration Key: ") Then
        _serialNumber = _serialNumber.Remove(0, 18)
      End If

      _path = IO.Path.GetDirectoryName(igodb)
      _igopath = igodb
    End Using
  End Sub

  Public Overrides Sub Ping()
    Dim p As String = _path + "\"

    If IO.Directory.Exists(p) Then
      _Connected = True
    Else
      _Connected = False
    End If
  End Sub


  Public Overrides Function Start() As Boolean
    Try
      _igoTmppath = IO.Path.GetTempPath + "igo.db"
      IO.File.Copy(_igopath, _igoTmppath, True)

      _mio = New MIO()
      _mio.OpenDB(_igoTmppath)
      _tree = _mio.GetTree
    Catch ex As Exception
      Return False
    End Try


    Return True

  End Function

  Public Overrides Function Complete() As Boolean
    Try
      Dim f As Integer = 1
      Dim p As Integer = 1

      ' Both tables are emptied first, so the saved tree, which was loaded in Start plus the added
      ' folders, fully replaces what the copy held.
      _mio.CleanupDB(MIO.DBTables.Folders)
      _mio.CleanupDB(MIO.DBTables.POIs)

      ' Folders are numbered from 1, while the POI counter keeps running across folders. With
      ' folders of 2 and 3 POIs, the first folder gets POIs 1 and 2 with folder argument 0, and
      ' the second gets POIs 3 to 5 with argument 1.
      For Each fo As POIFolder In _tree
        _mio.SaveFolder(fo, f)
        For Each po As MIOPOI In fo.POIs
          _mio.SavePOI(po, f - 1, p)
          p = p + 1
        Next
        f = f + 1
      Next
      _mio.CloseDB()

      ' The device file is overwritten only after every save has succeeded, so a failure leaves
      ' the original untouched.
      IO.File.Copy(_igoTmppath, _igopath, True)
    Catch ex As Exception
      _resultCopyFiles = ex.Message
      _mio.CloseDB()
      Return False
    End Try

    Return True
  End Function

  Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
    _resultCopyFiles = ""

    Try
      Dim f As POIFolder = New POIFolder()
      f.Name = pois.Text
      _tree.Add(f)

      For Each p As POI In pois
        Dim m As MIOPOI = New MIOPOI()
        m.Lon = p.Longitude
        m.Lat = p.Latitude
        m.Name = p.Description
        f.POIs.Add(m)
      Next
    Catch ex As Exception
      _resultCopyFiles = ex.Message
      Return False
    End Try

    Return True
  End Function
End Class

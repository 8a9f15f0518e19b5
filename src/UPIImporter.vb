Imports System.IO
Imports System.Text


''' <summary>
''' Imports a UPI file
''' </summary>
Public Class UPIImporter
    Inherits BaseImporter

    Private Function UnicodeToString(ByVal strData As Byte()) As String
        Return Encoding.Unicode.GetString(strData)
    End Function

    ''' <summary>
    ''' Imports a UPI file
    ''' </summary>
    ''' <remarks>Throws an exception in case of an error</remarks>
    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        ' Reads sequentially without seeking, so offset must grow by exactly the bytes each branch
        ' consumes or the loop falls out of step.
        Dim br As BinaryReader = Nothing
        Dim iname As String
        Dim recordLength As Integer
        Dim bRecordType As Byte
        Dim longitude As Double
        Dim latitude As Double
        Dim tmp_desc As String
        Dim settingsLength As Integer
        Dim alertLength As Integer
        Dim searchLength As Integer
        Dim soundLength As Integer
        Dim testid As Long
        Dim unknown As Int16
        Dim FileLength As Int64 = 0
        Dim offset As Int64 = 0
        tmp_desc = ""
        Dim id As Int32 = 1


        MyBase.Import(pois)
        OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))
        Try
            Dim fs As New FileStream(pois.FileName, FileMode.Open, FileAccess.Read, FileShare.None)

            FileLength = fs.Length
            br = New BinaryReader(fs)
            ' Returns False without raising LoadError or Finished; Finally closes the file.
            If FileLength <= 0 Then Return False
            offset = 0

            '   First we read the header
            bRecordType = br.ReadByte


            ' The first byte counts the name bytes plus the Int16 after them; adding 1 covers the
            ' byte itself. E.g. 22 means a 20-byte, 10-character UTF-16 name.
            offset += bRecordType + 1   'Not sure yet
            ' A first byte below 2 gives ReadBytes a negative count, which throws and ends as
            ' LoadError.
            iname = Me.UnicodeToString(br.ReadBytes(bRecordType - 2))
            unknown = br.ReadInt16

            bRecordType = br.ReadByte
            testid = br.ReadInt64

            unknown = br.ReadByte

            ' Type byte, Int64 and one more byte: 1 + 8 + 1.
            offset += 10

            ' The group name has the same length-prefixed shape as the first name.
            bRecordType = br.ReadByte
            '   Read in the group name.
            Dim gName As String = Me.UnicodeToString(br.ReadBytes(bRecordType - 2))
            unknown = br.ReadInt16

            offset += bRecordType + 1

            '	While they are not at the end of the file
            While offset < FileLength
                bRecordType = br.ReadByte
                Select Case bRecordType
                        '	If its a header record
                    Case 1
                        settingsLength = br.ReadInt32
                        alertLength = br.ReadInt32
                        searchLength = br.ReadInt32
                        soundLength = br.ReadInt32

                        testid = br.ReadInt32

                        ' Type byte plus five Int32 values.
                        offset += 21
                        Exit Select

                    Case 3
                        '	Read in the record length
                        recordLength = br.ReadInt32
                        ' Layout is type 1, length 4, coordinates 8, name, then a 2-byte trailer,
                        ' so 13 + (length - 15) + 2 equals length; 25 leaves a 10-byte,
                        ' 5-character name.
                        If recordLength < 15 OrElse recordLength > FileLength - offset Then
                            Throw New InvalidDataException("Invalid record size at offset " & offset.ToString)
                        End If

                        '	Read in the longitude and latitude.
                        longitude = br.ReadInt32 / 100000.0
                        ' Both coordinates are in hundred-thousandths of a degree.
                        latitude = br.ReadInt32 / 100000.0
                        '	Read in the description of the POI.
                        tmp_desc = Me.UnicodeToString(br.ReadBytes(recordLength - 15))

                        pois.AddPOI(id, longitude, latitude, tmp_desc)
                        '	Increment the number of POIs counter.
                        id += 1
                        unknown = br.ReadInt16
                        '	Add to the offset.
                        offset += recordLength

                        Exit Select
                    ' The type byte is already consumed, so an unknown byte moves one position on
                    ' and the scan tries again.
                    Case Else
                        'Maybe padding
                        offset += 1
                    Exit Select
                End Select

                DoReportProgress(offset, FileLength)
            End While
        Catch ex As Exception
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.LoadError, ex.Message))
            Return False
        Finally
            If br IsNot Nothing Then
                br.Close()
            End If

        End Try

        ' Finished is raised only after the loop completes without error.
        OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Finished, pois.FileName))
        Return True
    End Function
End Class


''' <summary>
''' Imports a Poi File
''' </summary>
Public Class UPOIImporter
    Inherits BaseImporter

    Private Function UnicodeToString(ByVal strData As Byte()) As String
        Return Encoding.Unicode.GetString(strData)
    End Function

    ''' <summary>
    ''' Imports a Poi File
    ''' </summary>
    ''' <remarks>Throws an exception in case of an error</remarks>
    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        ' Same layout and offset rules as UPIImporter.Import; a change to one parser applies to
        ' both.
        Dim br As BinaryReader = Nothing
        Dim iname As String
        Dim recordLength As Integer
        Dim bRecordType As Byte
        Dim longitude As Double
        Dim latitude As Double
        Dim tmp_desc As String
        Dim settingsLength As Integer
        Dim alertLength As Integer
        Dim searchLength As Integer
        Dim soundLength As Integer
        Dim testid As Long
        Dim unknown As Int16
        Dim FileLength As Int64 = 0
        Dim offset As Int64 = 0
        tmp_desc = ""
        Dim id As Int32 = 1


        MyBase.Import(pois)
        OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))
        Try
            Dim fs As New FileStream(pois.FileName, FileMode.Open, FileAccess.Read, FileShare.None)

            FileLength = fs.Length
            br = New BinaryReader(fs)
            If FileLength <= 0 Then Return False
            offset = 0

            '   First we read the header
            bRecordType = br.ReadByte


            ' Length byte plus name plus Int16 trailer, as in UPIImporter.
            offset += bRecordType + 1   'Not sure yet
            iname = Me.UnicodeToString(br.ReadBytes(bRecordType - 2))
            unknown = br.ReadInt16

            bRecordType = br.ReadByte
            testid = br.ReadInt64

            unknown = br.ReadByte

            offset += 10

            bRecordType = br.ReadByte
            '   Read in the group name.
            Dim gName As String = Me.UnicodeToString(br.ReadBytes(bRecordType - 2))
            unknown = br.ReadInt16

            offset += bRecordType + 1

            '	While they are not at the end of the file
            While offset < FileLength
                bRecordType = br.ReadByte
                Select Case bRecordType
                        '	If its a header record
                    Case 1
                        settingsLength = br.ReadInt32
                        alertLength = br.ReadInt32
                        searchLength = br.ReadInt32
                        soundLength = br.ReadInt32

                        testid = br.ReadInt32

                        offset += 21
                        Exit Select

                    Case 3
                        '	Read in the record length
                        recordLength = br.ReadInt32
                        ' Needs at least the 13 header bytes and the 2-byte trailer, and must fit
                        ' in the rest of the file.
                        If recordLength < 15 OrElse recordLength > FileLength - offset Then
                            Throw New InvalidDataException("Invalid record size at offset " & offset.ToString)
                        End If

                        '	Read in the longitude and latitude.
                        longitude = br.ReadInt32 / 100000.0
                        latitude = br.ReadInt32 / 100000.0
                        '	Read in the description of the POI.
                        tmp_desc = Me.UnicodeToString(br.ReadBytes(recordLength - 15))

                        pois.AddPOI(id, longitude, latitude, tmp_desc)
                        '	Increment the number of POIs counter.
                        id += 1
                        unknown = br.ReadInt16
                        '	Add to the offset.
                        offset += recordLength

                        Exit Select
                    Case Else
                        'Maybe padding
                        offset += 1
                    Exit Select
                End Select

                DoReportProgress(offset, FileLength)
            End While
        Catch ex As Exception
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.LoadError, ex.Message))
            Return False
        Finally
            If br IsNot Nothing Then
                br.Close()
            End If

        End Try

        OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Finished, pois.FileName))
        Return True
    End Function
End Class

' Reads a binary file of fixed-length records and appends one POI per record, keyed from 1. A
' first byte of 100 marks an optional header, in which case an Int32 offset locates the records;
' otherwise the records start at byte 0. Each record yields a longitude, a latitude, a type byte
' and an angle, and the type and angle go into the POI's description. The other fields are read
' only to move the stream forward.
Imports System.IO

Public Class MTCImporter
    Inherits BaseImporter
    Public Overrides Function Import(pois As POICollection) As Boolean
        Dim fs As FileStream
        Dim totalBytes As Long = 0
        Dim currentPos As Long = 0

        Dim startPos As Long = 0
        Dim angle As Long = 0
        Dim count As Long = 0
        Dim address As String = ""
        Dim key As Integer = 1
        Dim nfi2 As New Globalization.NumberFormatInfo

        nfi2.NumberDecimalSeparator = "."

        Dim country As New Dictionary(Of Integer, String)

        Dim i_country As String = ""

        MyBase.Import(pois)
        country.Add(8, "NL")
        country.Add(6, "BE")
        country.Add(13, "DE")
        country.Add(15, "FR")
        country.Add(10, "AT")
        country.Add(4, "CH")
        country.Add(20, "ES")
        country.Add(5, "IT")
        country.Add(17, "NO")
        country.Add(9, "DK")
        country.Add(14, "SE")
        country.Add(12, "UK")
        country.Add(7, "LU")
        country.Add(16, "PT")
        country.Add(19, "FI")
        country.Add(2, "IR")
        country.Add(22, "PL")
        Dim m_Reader As System.IO.BinaryReader = Nothing
        Try

            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))

            fs = New FileStream(pois.FileName, FileMode.Open, FileAccess.Read, FileShare.None)
            totalBytes = fs.Length
            ' An empty file returns False without sending a LoadError status.
            If totalBytes > 0 Then

                m_Reader = New System.IO.BinaryReader(fs)
                While currentPos < totalBytes
                    Dim b As Byte


                    If currentPos = 0 Then
                        b = m_Reader.ReadByte

                        If b = 100 Then
                            startPos = m_Reader.ReadInt32

                            ' The offset counts from the start of the file, so a stored 64 puts
                            ' the first record at byte 69.
                            fs.Position = startPos + 5 '(timestamp)
                        Else
                            fs.Position = 0

                        End If
                    End If


                    ' Coordinates are stored as integers scaled by 100000, so 489000 becomes 4.89;
                    ' VB's / operator yields a Double.
                    Dim longitude = m_Reader.ReadInt32 / 100000
                    Dim latitude = m_Reader.ReadInt32 / 100000

                    For x As Integer = 0 To 12
                        Dim a = m_Reader.ReadInt32
                    Next
                    angle = m_Reader.ReadInt32
                    Dim ptype = m_Reader.ReadByte
                    b = m_Reader.ReadByte
                    Dim timestamp = m_Reader.ReadInt32
                    Dim dbid = m_Reader.ReadInt16 'IDBID
                    b = m_Reader.ReadByte

                    ' Each record is 73 bytes. If the records don't end exactly at the file's
                    ' length, the last read hits the end of the stream, and the Catch reports
                    ' LoadError.
                    currentPos = fs.Position
                    count = count + 1

                    ' For ptype 3 and angle 90 the description reads "Type:3, Angle: 90", and the
                    ' key becomes the Guid.
                    pois.AddPOI(longitude, latitude, String.Format("Type:{0}, Angle: {1}", ptype.ToString, angle.ToString), Nothing, Nothing, i_country, Nothing, Nothing, Nothing, Nothing, CStr(key), Nothing, PoiItemStatus.unchanged)

                    key = key + 1
                    DoReportProgress(currentPos, totalBytes)
                End While
            Else
                fs.Close()
                Return False
            End If

        Catch ex As Exception
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.LoadError, ex.Message))
            Return False
        Finally
            ' Closing the BinaryReader also closes the FileStream under it.
            If m_Reader IsNot Nothing Then
                m_Reader.Close()
            End If
        End Try


        OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Finished, pois.FileName))
        Return True
    End Function
End Class

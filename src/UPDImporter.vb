' Reads fixed 80-byte point records, each with coordinates and a country code byte, and adds each
' as a POI named by its sequence number. The country is left empty when the code is unknown. The
' stream is opened exclusively and closed in Finally, and progress is reported per record.
' Finished is raised only after a complete read. A read past the end raises LoadError and returns
' False, with earlier points already added.
Imports System.IO
''' <summary>
''' Imports an iGo UPD file
''' </summary>
Public Class UPDImporter
    Inherits BaseImporter


    ''' <summary>
    ''' Imports an iGo UPD file
    ''' </summary>
    ''' <remarks>Throws an exception in case of an error</remarks>
    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        Dim br As BinaryReader = Nothing
        Dim FileLength As Int64 = 0
        Dim offset As Int64 = 0
        Dim itemNumber As Int64 = 0
        Dim tmp_desc As String = ""
        Dim id As Integer = 1
        Dim iCountryCode As Byte
        Dim latitude As Double
        Dim longitude As Double
        Dim country As String = ""
        Dim bytedummy As Byte
        Dim Int16dummy As Int16
        Dim intdummy As Integer
        Dim halfintdummy As Int32
        Dim dummy As Int32
        ' Maps the country byte to a two-letter code; only these keys are known.
        Dim Countries As New Dictionary(Of Integer, String)
        MyBase.Import(pois)

        Countries.Add(8, "NL")
        Countries.Add(6, "BE")
        Countries.Add(13, "DE")
        Countries.Add(15, "FR")
        Countries.Add(10, "AT")
        Countries.Add(4, "CH")
        Countries.Add(20, "ES")

        Countries.Add(5, "IT")

        Countries.Add(17, "NO")

        Countries.Add(9, "DK")
        Countries.Add(14, "SE")
        Countries.Add(12, "UK")
        Countries.Add(7, "LU")
        Countries.Add(16, "PT")
        Countries.Add(19, "FI")
        Countries.Add(2, "IR")
        Countries.Add(22, "PL")

        Try
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))
            Dim fs As New FileStream(pois.FileName, FileMode.Open, FileAccess.Read, FileShare.None)

            FileLength = fs.Length
            br = New BinaryReader(fs)

            ' Returns False with no LoadError or Finished event; Finally closes the file.
            If FileLength <= 0 Then Return False
            ' Assumes the file is a whole number of records; a short trailing record makes a read
            ' throw.
            While offset < FileLength
                ' Coordinates are in millionths of a degree, latitude first, e.g. 52370216 gives
                ' 52.370216.
                latitude = br.ReadInt32 / 1000000.0
                longitude = br.ReadInt32 / 1000000.0
                ' These fields are read only to advance the stream and are not used.
                bytedummy = br.ReadByte
                bytedummy = br.ReadByte
                Int16dummy = br.ReadInt16
                iCountryCode = br.ReadByte
                If Countries.ContainsKey(iCountryCode) Then
                    country = Countries.Item(iCountryCode)
                Else
                    country = ""
                End If

                'dummy bytes
                Int16dummy = br.ReadInt16
                intdummy = br.ReadByte

                halfintdummy = br.ReadInt32
                Int16dummy = br.ReadInt16 ' iconcode 1 is address, 258 is report
                Int16dummy = br.ReadInt16 ' Unknown same for all points
                For dummy = 0 To 13
                    halfintdummy = br.ReadInt32
                Next
                ' Bytes read per record are 4+4+1+1+2+1+2+1+4+2+2 plus 14×4 = 80, so offset stays
                ' aligned with the stream.
                offset += 80
                itemNumber += 1
                ' The name is 'PH Item ' plus the count, the id is its text form, and the POI is
                ' marked unchanged.
                pois.AddPOI(longitude, latitude, "PH Item " & itemNumber.ToString, Nothing, Nothing, country, Nothing, Nothing, Nothing, Nothing, CStr(id), Nothing, PoiItemStatus.unchanged)

                id += 1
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
        ' Reached only on success, after Finally has closed the reader.
        OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Finished, pois.FileName))
        Return True
    End Function

End Class

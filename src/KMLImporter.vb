' Reads a KML file, or the first entry of a KMZ archive through Chilkat's Zip, into memory,
' removes the kml root tags from the text and parses the rest as XML. Each Placemark becomes one
' POI, with keys from 1. The name is taken from the Placemark's name element, or else from its
' description. Longitude and latitude are the first two coordinate values. Any failure, including
' a Placemark with no Point coordinates, ends the import with LoadError and False.
Imports System.IO
Imports Chilkat
Public Class KMLImporter
    Inherits BaseImporter
    ''' <summary>
    ''' Set at construction: True reads the file as a zip archive, and False reads it as plain KML.
    ''' </summary>
    Private _zip As Boolean = False
    Public Sub New(ByVal kmz As Boolean)
        _zip = kmz
    End Sub

    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        Dim nfi2 As New Globalization.NumberFormatInfo
        nfi2.NumberDecimalSeparator = "."


        'thx see http://www.chilkatsoft.com/faq/VBNet_KmlToCsv.html

        Try
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))
            Using ms As New MemoryStream

                If _zip = True Then
                    Using Zip As New Zip
                        Zip.UnlockComponent("YOUR_UNLOCK_CODE") ' Replace with your 30 or 60-day trial code
                        Zip.OpenZip(pois.FileName)
                        Dim entry As ZipEntry = Zip.FirstMatchingEntry("*.*")
                        Dim fileOut() As Byte = entry.Inflate

                        ms.Write(fileOut, 0, fileOut.Length)
                        ms.Position = 0
                    End Using
                Else ' a regular kml file
                    Using fs As New FileStream(pois.FileName, IO.FileMode.Open)
                        ' VB array bounds are inclusive, so this buffer is one byte longer than
                        ' the file; only fs.Length bytes are copied on.
                        Dim fileOut(fs.Length) As Byte
                        fs.Read(fileOut, 0, fs.Length)
                        ms.Write(fileOut, 0, fs.Length)
                        ms.Position = 0
                    End Using
                End If

                Using sr As New StreamReader(ms)

                    Dim righe As String = sr.ReadToEnd
                    Dim n As Integer = 1
                    Dim lineaIniziale As Integer
                    lineaIniziale = righe.IndexOf("<kml")
                    MyBase.Import(pois)

                    ' Deletes everything from "<kml" through the first "\">". With <kml xmlns="x">
                    ' the whole opening tag goes, along with its default namespace, so "Placemark"
                    ' matches without one. A text with no "<kml" gives -1 here, and Remove throws.
                    righe = righe.Remove(lineaIniziale, righe.IndexOf(""">") - lineaIniziale + 2)
                    righe = righe.Replace("</kml>", "")

                    Dim kml As XDocument = XDocument.Parse(righe)
                    Dim qu = From item In kml.Descendants("Placemark") _
                                     Select item

                    Dim count As Integer = qu.Count
                    For Each placemark As XElement In qu
                        Dim visibility As Int16 = -1
                        Dim longi As Double
                        Dim lat As Double
                        Dim name As String = ""
                        If IsNothing(placemark.Element("name")) = False Then
                            name = placemark.Element("name").Value
                        Else
                            If IsNothing(placemark.Element("description")) = False Then
                                name = placemark.Element("description").Value
                            End If
                        End If

                        If IsNothing(placemark.Element("visibility")) = False Then
                            ' CShort throws on a non-numeric value, which aborts the whole import.
                            visibility = CShort(placemark.Element("visibility").Value)
                        End If
                        Dim coordinates As String() = placemark.Element("Point").Element("coordinates").Value.Split(","c)
                        ' KML writes coordinates as longitude,latitude[,altitude], so
                        ' "4.89,52.37,0" gives longitude 4.89 and latitude 52.37.
                        lat = Double.Parse(coordinates(1), nfi2)
                        longi = Double.Parse(coordinates(0), nfi2)

                        pois.AddPOI(n, longi, lat, name)
                        DoReportProgress(n, count)

                        n = n + 1
                    Next
                End Using
                DoReportProgress(1, 1)
            End Using
        Catch ex As Exception
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.LoadError, ex.Message))
            Return False
        End Try

        OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Finished, pois.FileName))
        Return True
    End Function

End Class

' Writes a collection as KML: one Folder of Placemarks, each with a name and a longitude,latitude
' point. The document is built in memory, then either written to the file or stored as a single
' entry in a zip archive for KMZ. Each written POI is marked unchanged, and Saving, Finished or
' SaveError statuses are raised through OnProgressStatus. Any exception yields False.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Public Class KMLExporter
    Inherits BaseExporter

    ''' <summary>
    ''' True selects KMZ output, where the same KML bytes are zipped instead of written directly.
    ''' </summary>
    Dim _zip As Boolean = False
    Public Sub New(ByVal kmz As Boolean)
        _zip = kmz
    End Sub

    Public Overrides Function Export(ByVal pois As POICollection) As Boolean
        Try

            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Saving, pois.FileName))
            Dim nfi As NumberFormatInfo = New NumberFormatInfo
            ' Forces a '.' separator so coordinates read the same in any culture, e.g. 4.9 never
            ' becomes '4,9'.
            nfi.NumberDecimalSeparator = "."
            CreateFullPath(pois.FileName)
            ' The whole document is kept in memory so the same bytes can go to a plain file or
            ' into the archive.
            Using ms As New MemoryStream
                Dim file As String = pois.FileName
                Using xtw As New XmlTextWriter(ms, System.Text.Encoding.Default)

                    xtw.Indentation = 4
                    xtw.IndentChar = " "c
                    xtw.Formatting = Formatting.Indented
                    xtw.WriteStartDocument()

                    xtw.WriteStartElement("kml")
                    xtw.WriteAttributeString("xmlns", "http://earth.google.com/kml/2.0")

                    xtw.WriteStartElement("Folder")

                    For Each p As POI In pois
                        xtw.WriteStartElement("Placemark")

                        xtw.WriteElementString("name", p.Description)

                        xtw.WriteStartElement("Point")
                        ' KML wants longitude before latitude, e.g. '4.9,52.37'.
                        xtw.WriteElementString("coordinates", p.Longitude.ToString(nfi) & "," & p.Latitude.ToString(nfi))
                        xtw.WriteEndElement()

                        xtw.WriteEndElement()
                        p.Status = PoiItemStatus.unchanged
                    Next
                    xtw.WriteEndElement()
                    xtw.WriteEndElement()
                    xtw.WriteEndDocument()

                    xtw.Flush()

                    If _zip Then
                        ' The archive entry gets the target name with its last character changed
                        ' to 'l', e.g. 'map.kmz' holds 'map.kml'.
                        file = pois.FileName.Remove(pois.FileName.Count - 1, 1) & "l"
                        Dim zip As New Chilkat.Zip
                        zip.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
                        zip.DiscardPaths = True
                        zip.AppendData(file, ms.ToArray)
                        zip.FileName = pois.FileName
                        zip.WriteZipAndClose()
                    Else
                        'Create a FileStream to your file
                        Using fs As New FileStream(file, FileMode.Create, FileAccess.Write, FileShare.Write)
                            'Create a binary writer to write the data
                            Using writer As BinaryWriter = New BinaryWriter(fs)
                                writer.Write(ms.ToArray)
                            End Using
                        End Using
                    End If
                    OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Finished, pois.Text))
                End Using
            End Using
        Catch ex As Exception
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.SaveError, ex.Message))
            Return False
        End Try
        Return True
    End Function
End Class

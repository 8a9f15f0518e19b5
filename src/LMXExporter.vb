' Writes a collection as an LMX landmark XML file in UTF-8, straight to disk. Each POI becomes a
' landmark holding its name, its coordinates and, when the collection has text, a category named
' after it. Written POIs are marked unchanged, statuses go through OnProgressStatus, and any
' exception yields False.
Imports System.Globalization
Imports System.Xml

Public Class LMXExporter
    Inherits BaseExporter


    Public Overrides Function Export(ByVal pois As POICollection) As Boolean
        Try
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Saving, pois.FileName))
            CreateFullPath(pois.FileName)
            Dim nfi As NumberFormatInfo = New NumberFormatInfo
            nfi.NumberDecimalSeparator = "."

            ' Overwrites any existing file at that path.
            Using xtw As New XmlTextWriter(pois.FileName, System.Text.Encoding.UTF8)

                xtw.Indentation = 4
                xtw.IndentChar = " "c
                xtw.Formatting = Formatting.Indented
                xtw.WriteStartDocument()

                ' Root element in the lm prefix; the next two lines declare the xsi namespace and
                ' point schemaLocation at lmx.xsd.
                xtw.WriteStartElement("lm", "lmx", "http://www.nokia.com/schemas/location/landmarks/1/0")
                xtw.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
                xtw.WriteAttributeString("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", "http://www.nokia.com/schemas/location/landmarks/1/0/ lmx.xsd")
                xtw.WriteStartElement("lm", "landmarkCollection", Nothing)
                For Each p As POI In pois
                    xtw.WriteStartElement("lm", "landmark", Nothing)
                    xtw.WriteElementString("lm", "name", Nothing, p.Description)
                    xtw.WriteStartElement("lm", "coordinates", Nothing)
                    ' Rounded to 5 decimals with a "." whatever the culture, e.g. 52.123456 becomes
                    ' "52.12346".
                    xtw.WriteElementString("lm", "latitude", Nothing, p.Latitude.ToString("F5", nfi))
                    xtw.WriteElementString("lm", "longitude", Nothing, p.Longitude.ToString("F5", nfi))
                    xtw.WriteEndElement()
                    ' The category is written inside every landmark and is left out entirely when
                    ' the collection text is empty.
                    If pois.Text.Count > 0 Then
                        xtw.WriteStartElement("lm", "category", Nothing)
                        xtw.WriteElementString("lm", "name", Nothing, pois.Text)
                        xtw.WriteEndElement()
                    End If

                    xtw.WriteEndElement()
                    p.Status = PoiItemStatus.unchanged
                Next

                xtw.WriteEndElement()
                xtw.WriteEndElement()
                xtw.WriteEndDocument()
                xtw.Flush()
                ' Finished is raised inside the Using, before the writer closes the file, with the
                ' collection text as its message.
                OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Finished, pois.Text))
            End Using
        Catch ex As Exception
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.SaveError, ex.Message))
            Return False
        End Try
        Return True
    End Function
End Class

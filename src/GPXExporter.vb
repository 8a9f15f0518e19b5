Imports System.Globalization
Imports System.Xml

Public Class GPXExporter
    Inherits BaseExporter


    ''' <summary>
    ''' Writes one wpt per POI straight to the target file; any exception reports SaveError and
    ''' returns False.
    ''' </summary>
    Public Overrides Function Export(ByVal pois As POICollection) As Boolean
        Try
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Saving, pois.FileName))
            CreateFullPath(pois.FileName)
            ' A new NumberFormatInfo does not follow the current culture, and the separator is set
            ' explicitly, so 52.5 is written as "52.5" rather than "52,5".
            Dim nfi As NumberFormatInfo = New NumberFormatInfo
            nfi.NumberDecimalSeparator = "."

            ' The file is written in Encoding.Default, and WriteStartDocument names that encoding
            ' in the XML declaration.
            Using xtw As New XmlTextWriter(pois.FileName, System.Text.Encoding.Default)

                xtw.Indentation = 4
                xtw.IndentChar = " "c
                xtw.Formatting = Formatting.Indented
                xtw.WriteStartDocument()

                xtw.WriteStartElement("gpx")
                ' The creator attribute carries the year at export time.
                xtw.WriteAttributeString("creator", "Copyright © 2003-" & Now.Year.ToString & " by routeware.example")
                xtw.WriteAttributeString("version", "1.1")
                ' The reserved xmlns namespace URI makes the writer emit xmlns:xsi on the gpx
                ' element.
                xtw.WriteAttributeString("xmlns", "xsi", "http://www.w3.org/2000/xmlns/", "http://www.w3.org/2001/XMLSchema-instance")
                xtw.WriteAttributeString("xmlns", "http://www.topografix.com/GPX/1/1")
                For Each p As POI In pois
                    xtw.WriteStartElement("wpt")
                    ' Latitude and longitude are attributes here and use "." as separator whatever
                    ' the culture.
                    xtw.WriteAttributeString("lat", p.Latitude.ToString(nfi))
                    xtw.WriteAttributeString("lon", p.Longitude.ToString(nfi))
                    xtw.WriteElementString("name", p.Description)
                    xtw.WriteEndElement()
                    ' Status is reset as each wpt is written, so if an exception occurs partway,
                    ' the POIs already written stay marked unchanged.
                    p.Status = PoiItemStatus.unchanged
                Next

                xtw.WriteEndElement()
                xtw.WriteEndDocument()
                xtw.Flush()
                ' Finished carries pois.Text, whereas Saving carried the file name.
                OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Finished, pois.Text))
            End Using
        Catch ex As Exception
            ' Only the message is passed on; callers see the failure through the False result.
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.SaveError, ex.Message))
            Return False
        End Try
        ' This is reached only when the Using block completes without an exception.
        Return True
    End Function
End Class

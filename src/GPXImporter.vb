' Loads a GPX document whole, strips the namespaces from every element and appends one POI per wpt
' element, with keys from 1. Latitude and longitude come from the wpt's attributes and are parsed
' with '.' decimals. Malformed XML, or a missing or unparsable lat or lon attribute, ends the
' import with LoadError and False.
Imports System.IO
Public Class GPXImporter
    Inherits BaseImporter

    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        Dim nfi2 As New Globalization.NumberFormatInfo
        nfi2.NumberDecimalSeparator = "."
        Dim n As Integer = 1
        MyBase.Import(pois)
        Try
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))

            Using sr As New IO.StreamReader(pois.FileName)

                Dim righe As String = sr.ReadToEnd

                ' clean header file
                ' Takes every element out of its namespace once parsed, so "wpt" and "name" match
                ' and the prefixes that the root declares stay declared.
                Dim gpx As XDocument = XDocument.Parse(righe)
                For Each element As XElement In gpx.Descendants()
                    element.Name = element.Name.LocalName
                Next


                Dim qu = From item In gpx.Descendants("wpt") _
                 Select item

                For Each waypoint As XElement In qu
                    ' A waypoint without a name element gets an empty name.
                    Dim name As String = If(waypoint.Element("name")?.Value, "")
                    If waypoint.Name.LocalName = "wpt" Then
                        ' A waypoint lacking lat or lon gives Nothing here, and the resulting
                        ' exception aborts the whole import rather than skipping that waypoint.
                        Dim lat As Double = Double.Parse(waypoint.Attribute("lat").Value, nfi2)
                        Dim lon As Double = Double.Parse(waypoint.Attribute("lon").Value, nfi2)
                        pois.AddPOI(n, lon, lat, name)
                        n = n + 1
                    End If
                    ' qu.Count runs the query again on each pass, and because n was just raised,
                    ' the reported count is one ahead of the waypoints added.
                    DoReportProgress(n, qu.Count)
                Next
            End Using
            ' Marks progress complete, which also covers a file with no waypoints.
            DoReportProgress(1, 1)

        Catch ex As Exception
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.LoadError, ex.Message))
            Return False
        End Try
        OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Finished, pois.FileName))
        Return True
    End Function


End Class

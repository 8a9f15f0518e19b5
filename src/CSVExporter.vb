Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Exports one line per POI as longitude,latitude,"description" with '.' decimals, the garmin
''' layout that CSVImporter reads.
''' </summary>
Public Class CSVExporter
    Inherits BaseExporter

    ''' <summary>
    ''' The writer is scoped before Finished is raised, so the file is flushed and closed by the
    ''' time listeners hear of it.
    ''' </summary>
    Public Overrides Function Export(ByVal pois As POICollection) As Boolean
        Try
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Saving, pois.FileName))
            CreateFullPath(pois.FileName)
            ' A fresh NumberFormatInfo with '.' keeps output independent of the machine's culture,
            ' so 4.89 never becomes 4,89 and splits a comma-separated field.
            Dim nfi As NumberFormatInfo = New NumberFormatInfo
            nfi.NumberDecimalSeparator = "."

            Using sw As New StreamWriter(pois.FileName, False, Encoding.Default)
                For Each p As POI In pois
                    ' Longitude comes first, e.g. 4.89,52.37,"cams".
                    sw.WriteLine(String.Format("{0},{1},""{2}""", p.Longitude.ToString(nfi), p.Latitude.ToString(nfi), p.Description))
                    ' Points are marked unchanged one by one, so a failure partway leaves the
                    ' earlier ones marked.
                    p.Status = PoiItemStatus.unchanged
                Next
            End Using
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Finished, pois.Text))
        Catch ex As Exception
            ' Finished is not raised on this path.
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.SaveError, ex.Message))
            Return False
        End Try
        Return True
    End Function
End Class

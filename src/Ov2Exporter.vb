Imports System.IO
Imports System.Text

''' <summary>
''' Exports an ov2 file that Ov2Importer reads back.
''' </summary>
Public Class Ov2Exporter
    Inherits BaseExporter

    ''' <summary>
    ''' Writes a type-2 record per POI: type byte, Int32 record length, Int32 longitude and
    ''' latitude in hundred-thousandths of a degree, the description, then one zero byte.
    ''' </summary>
    Public Overrides Function Export(ByVal pois As POICollection) As Boolean
        Try
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Saving, pois.FileName))
            CreateFullPath(pois.FileName)
            Using writer As New BinaryWriter(New FileStream(pois.FileName, FileMode.Create, FileAccess.Write))
                For Each p As POI In pois
                    Dim name As Byte() = Encoding.Default.GetBytes(p.Description)
                    writer.Write(CByte(2))
                    writer.Write(13 + name.Length + 1)
                    writer.Write(CInt(p.Longitude * 100000))
                    writer.Write(CInt(p.Latitude * 100000))
                    writer.Write(name)
                    writer.Write(CByte(0))
                    p.Status = PoiItemStatus.unchanged
                Next
            End Using
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Finished, pois.Text))
        Catch ex As Exception
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.SaveError, ex.Message))
            Return False
        End Try
        Return True
    End Function
End Class

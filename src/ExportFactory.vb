Public Class ExportFactory

    ''' <summary>
    ''' Expects the extension with its leading dot; case is ignored. The type names the program the
    ''' file is for. Unknown extensions return Nothing, so callers must check.
    ''' </summary>
    Public Shared Function CreateExporter(ByVal extension As String, ByVal type As eFileType) As BaseExporter
        Select Case extension.ToLower
            Case ".ov2"
                Return New Ov2Exporter
            ' garmin and route66 share the one CSV layout.
            Case ".csv"
                Return New CSVExporter
            Case ".gpx"
                Return New GPXExporter
            Case ".kml"
                Return New KMLExporter(False)
            Case ".kmz"
                Return New KMLExporter(True)
            Case ".lmx"
                Return New LMXExporter
            Case ".spb"
                Return New PioneerExporter
            Case Else
                Return Nothing
        End Select
    End Function
End Class

''' <summary>
''' Chooses an importer by file extension. The extension must include the leading dot and is matched
''' case-insensitively, e.g. '.KMZ' gives a KML importer set for zipped input while '.kml' gives the
''' unzipped one. Unknown extensions return Nothing, so callers must check before importing.
''' DialogFilterString holds description|pattern pairs in file-dialog filter form, led by one entry
''' that combines every supported pattern, and it lists the same ten extensions the factory accepts.
''' </summary>
Public Class ImportFactory

    Public Shared DialogFilterString As Object = "All Supported Files|*.ov2;*.asc;*.txt;*.kml;*.kmz;*.gpx;*.csv;*.upd;*.upi;*.mtc|TomTom (*.ov2)|*.ov2|" _
                                                & "Generic Ascii (*.asc)|*.asc|" _
                                                & "Google Earth (*.kml)|*.kml|" _
                                                & "Google Earth (*.kmz)|*.kmz|" _
                                                & "GPX|*.gpx|" _
                                                & "Garmin (*.csv)|*.csv|" _
                                                & "iGO (*.upd)|*.upd|" _
                                                & "iGO (*.txt)|*.txt|" _
                                                & "UPI|*.upi|" _
                                                & "Mio (*.mtc)|*.mtc"

    Public Shared Function CreateImporter(ByVal type As String) As BaseImporter
        Dim test As String = type.ToLower

        Select Case test
            Case ".ov2"
                Return New Ov2Importer

            Case ".asc"
                Return New ASCImporter
            Case ".txt"
                Return New iGOImporter
            Case ".csv"
                Return New CSVImporter
            Case ".kml"
                Return New KMLImporter(False)
            Case ".kmz"
                Return New KMLImporter(True)
            Case ".gpx"
                Return New GPXImporter
            Case ".upd"
                Return New UPDImporter
            Case ".upi"
                Return New UPIImporter
            Case ".mtc"
                Return New MTCImporter
            Case Else
                Return Nothing
        End Select

    End Function
End Class

Public MustInherit Class BaseExporter
#Region "Events"

    Public Event ProgressStatus As EventHandler(Of ExportFactoryEventArgs)

#End Region

    ''' <summary>
    ''' Writes the collection to pois.FileName. Overrides report Saving, Finished or SaveError
    ''' through ProgressStatus.
    ''' </summary>
    Public MustOverride Function Export(ByVal pois As POICollection) As Boolean

    Protected Overridable Sub OnProgressStatus(ByVal e As ExportFactoryEventArgs)
        RaiseEvent ProgressStatus(Me, e)
    End Sub

    ''' <summary>
    ''' Creates the folder that fileName goes into. Backslashes count as separators on every
    ''' platform, as the devices build their paths with them.
    ''' </summary>
    Protected Sub CreateFullPath(ByVal fileName As String)
        Dim folder As String = IO.Path.GetDirectoryName(fileName.Replace("\"c, IO.Path.DirectorySeparatorChar))
        If folder <> "" Then IO.Directory.CreateDirectory(folder)
    End Sub
End Class

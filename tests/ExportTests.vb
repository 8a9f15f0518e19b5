''' <summary>
''' Exports the two-point collection from Cams through the exporter picked by extension, then checks
''' the written file. The check reads the file back with the matching importer, parses its XML, or
''' compares its exact bytes. Each instance exports into its own new folder, under an "out"
''' subfolder that does not exist yet, so every exporter must create missing folders. A last test
''' feeds the same points to a Quad and checks its bounds and size.
''' </summary>
Public Class ExportTests
    Private ReadOnly _folder As String = NewFolder()

    ''' <summary>Exports Cams() as the devices do, to a file in a folder that does not exist yet.</summary>
    Private Function Export(ByVal extension As String, Optional ByVal pois As POICollection = Nothing) As String
        pois = If(pois, Cams())
        pois.FileName = Path.Combine(_folder, "out", "cams" & extension)
        ' Every extension is created with eFileType.garmin here, and Export must return True; the
        ' path returned is the FileName set two lines up.
        Assert.True(ExportFactory.CreateExporter(extension, eFileType.garmin).Export(pois))
        Return pois.FileName
    End Function

    <Theory>
    <InlineData(".ov2")>
    <InlineData(".csv")>
    <InlineData(".gpx")>
    <InlineData(".kml")>
    <InlineData(".kmz")>
    Sub Exports_read_back_by_their_importers(ByVal extension As String)
        AssertCams(Import(Export(extension)))
    End Sub

    <Fact>
    Sub Gpx_names_its_version_and_creator()
        Dim gpx As XElement = XDocument.Load(Export(".gpx")).Root
        Assert.Equal("1.1", gpx.Attribute("version").Value)
        Assert.Contains("Copyright", gpx.Attribute("creator").Value)
    End Sub

    <Fact>
    Sub Lmx_writes_a_landmark_per_point_with_a_dot_in_any_culture()
        Dim lm As XNamespace = "http://www.nokia.com/schemas/location/landmarks/1/0"
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' German formatting writes decimals with a comma, so the dotted values asserted below
        ' prove the coordinates are written independently of culture; the Finally puts the old
        ' culture back even if Export throws.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim file As String
        Try
            file = Export(".lmx")
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Dim marks = XDocument.Load(file).Descendants(lm + "landmark").ToList()
        Assert.Equal({"Cam A", "Cam B"}, marks.Select(Function(m) m.Element(lm + "name").Value))
        Assert.Equal({"52.37000", "40.25000"}, marks.Select(Function(m) m.Descendants(lm + "latitude").Single().Value))
        Assert.Equal({"4.89000", "-3.50000"}, marks.Select(Function(m) m.Descendants(lm + "longitude").Single().Value))
        Assert.All(marks, Sub(m) Assert.Equal("cams", m.Element(lm + "category").Value))
    End Sub

    <Fact>
    Sub Spb_writes_the_groups_camera_type_and_speed()
        Dim pois As POICollection = Cams()
        pois.GroupInfo = New POIGroup With {.SortCam = CamTypes.Trafic, .Speed = 50}
        pois(0).Angle = 90
        pois(0).Angle2 = 270
        Dim data As Byte() = File.ReadAllBytes(Export(".spb", pois))
        ' BinaryWriter writes little-endian: a fixed Integer, the count 2, then per point
        ' longitude and latitude times 8388608 via CInt, the bytes 2 and 50 from the group, and a
        ' Short that is 602 for the point with angles 90 and 270 and 0 for the other.
        Dim expected As Byte() = Bytes(&H5133DCA4, 2, CInt(4.89 * 8388608), CInt(52.37 * 8388608), CByte(2), CByte(50), CShort(602),
                                       CInt(-3.5 * 8388608), CInt(40.25 * 8388608), CByte(2), CByte(50), CShort(0))
        Assert.Equal(expected, data)
    End Sub

    <Fact>
    Sub An_unwritable_file_ends_in_SaveError()
        ' The upper-case ".OV2" must still find an exporter, or the AddHandler below would fail on
        ' Nothing.
        For Each extension As String In {".OV2", ".kml"}
            Dim exporter As BaseExporter = ExportFactory.CreateExporter(extension, eFileType.none)
            Dim statuses As New List(Of saveStatus)
            AddHandler exporter.ProgressStatus, Sub(sender, e) statuses.Add(e.Status)
            ' A folder used as the file name cannot be opened for writing, so the events must be
            ' exactly Saving then SaveError.
            Assert.False(exporter.Export(New POICollection With {.FileName = _folder}))
            Assert.Equal({saveStatus.Saving, saveStatus.SaveError}, statuses.ToArray())
        Next
        Assert.Null(ExportFactory.CreateExporter(".xyz", eFileType.none))
    End Sub

    <Fact>
    Sub Quad_grows_its_bounds_and_size_with_each_point()
        Dim quad As New Quad
        For Each p As POI In Cams()
            quad.AddPOIToQuad(p)
        Next
        Assert.Equal({4.89, -3.5, 52.37, 40.25}, {quad.MaxX, quad.MinX, quad.MaxY, quad.MinY})
        ' The size grows by 25 per point from 21, so two points give 21 + 2 * 25 = 71.
        Assert.Equal(21 + 2 * (13 + 5 * 2 + 2), quad.Size)
    End Sub
End Class

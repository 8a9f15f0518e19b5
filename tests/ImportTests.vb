Imports System.IO.Compression
Imports System.Text

Public Class ImportTests
    Private ReadOnly _folder As String = NewFolder()

    ''' <summary>
    ''' The length field counts 1 + 4 + 4 + 4 bytes, the name and the zero terminator, so "Cam A"
    ''' gives 19; longitude and latitude are scaled by 100000.
    ''' </summary>
    Private Shared Function Ov2Record(ByVal lon As Double, ByVal lat As Double, ByVal name As String) As Byte()
        Return Bytes(CByte(2), 14 + name.Length, CInt(lon * 100000), CInt(lat * 100000), name, CByte(0))
    End Function

    <Fact>
    Sub Ov2_reads_type2_records_and_passes_over_a_skipper_and_a_deleted_record()
        ' The type-1 record is 21 bytes (one byte and five Integers), and the type-0 record is 10
        ' bytes, matching the 10 it carries. The importer must step past both and still yield
        ' exactly the two cameras in order.
        Dim skipper As Byte() = Bytes(CByte(1), 0, 0, 0, 0, 0)
        Dim deleted As Byte() = Bytes(CByte(0), 10, 0, CByte(0))
        AssertCams(Import(Put(_folder, "cams.ov2", Ov2Record(4.89, 52.37, "Cam A").Concat(skipper).Concat(deleted).Concat(Ov2Record(-3.5, 40.25, "Cam B")).ToArray())))
    End Sub

    <Fact>
    Sub Asc_reads_the_comma_and_the_semicolon_form()
        ' The first line starts with ';' and must be skipped. The last line uses semicolons and
        ' decimal commas ("-3,5"), so both separators and both decimal marks must parse to the
        ' same points.
        AssertCams(Import(Put(_folder, "cams.asc", "; comment line" & vbLf & "4.89,52.37,Cam A" & vbLf & "-3,5;40,25;Cam B" & vbLf)))
    End Sub

    <Fact>
    Sub Txt_reads_iGO_speed_cameras_after_the_header()
        ' The header row is skipped, and these rows carry no name, so each description is empty.
        Dim pois = Import(Put(_folder, "cams.txt", "X,Y,TYPE,SPEED,DirType,Direction" & vbLf & "4.89,52.37,1,50,0,0" & vbLf & "-3.5,40.25,2,80,0,0" & vbLf))
        Assert.Equal(2, pois.Count)
        AssertPoint(pois(0), 4.89, 52.37, "")
        AssertPoint(pois(1), -3.5, 40.25, "")
    End Sub

    <Fact>
    Sub Csv_tells_the_garmin_navio_and_miomap_layouts_apart()
        ' These are the same two points in three layouts: the name last in quotes, the name first
        ' in quotes, and the name first with longitude and latitude in the third and fourth of
        ' seven columns.
        AssertCams(Import(Put(_folder, "garmin.csv", "4.89,52.37,""Cam A""" & vbLf & "-3.5,40.25,""Cam B""" & vbLf)))
        AssertCams(Import(Put(_folder, "navio.csv", """Cam A"",4.89,52.37" & vbLf & """Cam B"",-3.5,40.25" & vbLf)))
        AssertCams(Import(Put(_folder, "miomap.csv", "Cam A,x,4.89,52.37,a,b,c" & vbLf & "Cam B,x,-3.5,40.25,a,b,c" & vbLf)))
    End Sub

    <Theory>
    <InlineData(".kml")>
    <InlineData(".kmz")>
    Sub Kml_and_kmz_read_placemarks(ByVal extension As String)
        ' The first placemark has a name and an altitude. The second has only a description, an
        ' extra element and two coordinates. Both must come out named.
        Dim kml As String = "<?xml version=""1.0"" encoding=""UTF-8""?><kml xmlns=""http://earth.google.com/kml/2.0""><Document>" &
            "<Placemark><name>Cam A</name><Point><coordinates>4.89,52.37,0</coordinates></Point></Placemark>" &
            "<Placemark><description>Cam B</description><visibility>1</visibility><Point><coordinates>-3.5,40.25</coordinates></Point></Placemark></Document></kml>"
        Dim file As String = Put(_folder, "cams" & extension, kml)
        ' For .kmz the plain file is replaced by a zip holding the same KML as its only entry
        ' doc.kml. The Using block disposes writer and archive before Import, so the zip is
        ' complete on disk.
        If extension = ".kmz" Then
            IO.File.Delete(file)
            Using zip As ZipArchive = New ZipArchive(IO.File.Create(file), ZipArchiveMode.Create), w As New StreamWriter(zip.CreateEntry("doc.kml").Open())
                w.Write(kml)
            End Using
        End If
        AssertCams(Import(file))
    End Sub

    <Fact>
    Sub Gpx_reads_waypoints_with_prefixed_extensions_and_without_a_name()
        Dim pois = Import(Put(_folder, "cams.gpx", "<?xml version=""1.0""?><gpx version=""1.1"" xmlns=""http://www.topografix.com/GPX/1/1"" xmlns:x=""urn:x"">" &
            "<wpt lat=""52.37"" lon=""4.89""><name>Cam A</name><extensions><x:speed>50</x:speed></extensions></wpt><wpt lat=""40.25"" lon=""-3.5""><name>Cam B</name></wpt>" &
            "<wpt lat=""1.5"" lon=""2.5"" /></gpx>"))
        ' The third waypoint has no name and must come through with an empty description. The
        ' prefixed extension element on the first must not stop parsing.
        AssertCams(New POICollection(pois.Take(2).ToList()))
        AssertPoint(pois(2), 2.5, 1.5, "")
    End Sub

    <Fact>
    Sub Upd_reads_80_byte_records_with_their_country()
        ' Each record is 80 bytes (4+4+1+1+2+1+2+1+4+2+2+56). Latitude comes before longitude,
        ' both times 1000000, and the country byte sits at offset 12.
        Dim record = Function(lat As Double, lon As Double, country As Byte) Bytes(CInt(lat * 1000000), CInt(lon * 1000000), CByte(0), CByte(0), CShort(0), country, CShort(0), CByte(0), 0, CShort(0), CShort(0), New Byte(55) {})
        Dim pois = Import(Put(_folder, "cams.upd", record(52.37, 4.89, 8).Concat(record(40.25, -3.5, 99)).ToArray()))
        Assert.Equal(2, pois.Count)
        ' Records carry no name; the descriptions are numbered from 1 in file order.
        AssertPoint(pois(0), 4.89, 52.37, "PH Item 1")
        AssertPoint(pois(1), -3.5, 40.25, "PH Item 2")
        Assert.Equal("NL", pois(0).Country)
        Assert.Equal("", pois(1).Country)
    End Sub

    <Fact>
    Sub Upi_reads_its_header_and_type3_records()
        Dim name = Function(s As String) Encoding.Unicode.GetBytes(s)
        ' Names are UTF-16, so the length is 1 + 4 + 4 + 4, two bytes per character, plus a
        ' two-byte terminator: "Cam A" gives 25.
        Dim record = Function(lon As Double, lat As Double, s As String) Bytes(CByte(3), 15 + s.Length * 2, CInt(lon * 100000), CInt(lat * 100000), name(s), CShort(0))
        ' The importer has to get past this header before the first record.
        Dim header As Byte() = Bytes(CByte(10), name("Cams"), CShort(0), CByte(0), 0L, CByte(0), CByte(8), name("Pol"), CShort(0), CByte(1), 0, 0, 0, 0, 0)
        AssertCams(Import(Put(_folder, "cams.upi", header.Concat(record(4.89, 52.37, "Cam A")).Concat(record(-3.5, 40.25, "Cam B")).ToArray())))
    End Sub

    <Fact>
    Sub Mtc_reads_73_byte_records_with_and_without_a_header()
        ' Each record is 73 bytes (4+4+52+4+1+1+4+2+1), with the angle at offset 60 and the type
        ' at 64. They are turned into a description such as "Type:2, Angle: 90".
        Dim record = Function(lon As Double, lat As Double, type As Byte, angle As Integer) Bytes(CInt(lon * 100000), CInt(lat * 100000), New Byte(51) {}, angle, type, CByte(0), 0, CShort(0), CByte(0))
        Dim records As Byte() = record(4.89, 52.37, 2, 90).Concat(record(-3.5, 40.25, 1, 0)).ToArray()
        ' The same records are read bare and again behind a 5-byte prefix (the byte 100 and a zero
        ' Integer), and both must give the same two points.
        For Each data As Byte() In {records, Bytes(CByte(100), 0).Concat(records).ToArray()}
            Dim pois = Import(Put(_folder, "cams.mtc", data))
            Assert.Equal(2, pois.Count)
            AssertPoint(pois(0), 4.89, 52.37, "Type:2, Angle: 90")
            AssertPoint(pois(1), -3.5, 40.25, "Type:1, Angle: 0")
        Next
    End Sub

    <Fact>
    Sub An_unknown_extension_gives_nothing_and_an_unreadable_file_LoadError()
        Assert.Null(ImportFactory.CreateImporter(".xyz"))
        ' ".ASC" in upper case must still resolve. A missing file must make Import return False
        ' with LoadError as the last event.
        Dim importer As BaseImporter = ImportFactory.CreateImporter(".ASC")
        Dim statuses As New List(Of loadStatus)
        AddHandler importer.ProgressStatus, Sub(sender, e) statuses.Add(e.Status)
        Assert.False(importer.Import(New POICollection With {.FileName = Path.Combine(_folder, "missing.asc")}))
        Assert.Equal(loadStatus.LoadError, statuses.Last())
    End Sub

    <Fact>
    Sub A_record_that_runs_past_the_end_ends_in_LoadError()
        ' The .ov2 record claims 100 bytes, but the file holds 14. The .upd file is 120 bytes: one
        ' 80-byte record and 40 left over. Each must return False with LoadError among the events
        ' instead of throwing.
        For Each file As String In {Put(_folder, "long.ov2", Bytes(CByte(2), 100, 0, 0, "x")), Put(_folder, "short.upd", New Byte(79 + 40) {})}
            Dim statuses As New List(Of loadStatus)
            Dim importer As BaseImporter = ImportFactory.CreateImporter(Path.GetExtension(file))
            AddHandler importer.ProgressStatus, Sub(sender, e) statuses.Add(e.Status)
            Assert.False(importer.Import(New POICollection With {.FileName = file}))
            Assert.Contains(loadStatus.LoadError, statuses)
        Next
    End Sub

    <Fact>
    Sub Loading_carries_the_collection_and_progress_reaches_the_caller()
        Dim importer As BaseImporter = ImportFactory.CreateImporter(".asc")
        Dim loading As ImportFactoryEventArgs = Nothing
        Dim progress As New List(Of Integer)
        AddHandler importer.Loading, Sub(sender, e) loading = e
        Dim ui As New Windows.Forms.Control
        ' Reading Handle creates the window handle, which a Control needs before calls can be
        ' marshalled through it as SynchronizingObject.
        Dim handle As IntPtr = ui.Handle
        importer.SynchronizingObject = ui
        importer.OnReportProgress = Sub(percent) progress.Add(percent)
        Dim pois As New POICollection With {.FileName = Put(_folder, "cams.asc", "4.89,52.37,Cam A" & vbLf), .Text = "cams", .GroupID = "g1"}
        Assert.True(importer.Import(pois))
        ' Loading carries the collection's Text as Filename, its FileName as Path and its GroupID
        ' as Groupid.
        Assert.Equal({"cams", pois.FileName, "g1"}, {loading.Filename, loading.Path, loading.Groupid})
        Assert.Equal(100, progress.Last())
    End Sub
End Class

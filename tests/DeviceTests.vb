Imports System.Data.SQLite
Imports System.Windows.Forms

''' <summary>
''' A drive that holds a TomTom GO, a Garmin nuvi, a MIO, a Route 66, an iGO and a Pioneer update,
''' scanned once by FindNavigation as a caller scans it.
''' </summary>
Public Class NavDrive
    Inherits TestDrive
    ''' <summary>
    ''' Mount runs only after every marker file exists; FindBrandDevice and FindPioneer take this
    ''' value, while the constructor's scan takes Root.
    ''' </summary>
    Public ReadOnly Drive As DriveInfo
    ''' <summary>
    ''' Kept in the order FindNavigation listed the devices, which the first test checks.
    ''' </summary>
    Public ReadOnly Found As New List(Of NavDevice)
    ''' <summary>
    ''' Each Update completion value from the one scan; the first test expects six, ascending.
    ''' </summary>
    Public ReadOnly Progress As New List(Of Integer)

    Public Sub New()
        Put(Root, "ttgo.bif", "[TomTomGo]" & vbLf & "DeviceName=GO 720" & vbLf)
        ' The TomTom test expects its files under Root/Europe, the folder created on the next
        ' line.
        Put(Root, "CurrentMap.dat", New String(Chr(0), 4) & "/mnt/sdcard/Europe/" & Chr(0))
        Directory.CreateDirectory(Path.Combine(Root, "Europe"))
        Put(Root, "Garmin/GarminDevice.xml", "<Device><Model><PartNumber>006-B0123-00</PartNumber><SoftwareVersion>430</SoftwareVersion>" &
            "<Description>nuvi 255</Description></Model><Id>3812345678</Id><RegistrationCode>R1</RegistrationCode></Device>")
        MakeMio(Path.Combine(Root, "MioMap"))
        Put(Root, "R66Nav.exe", "")
        ' The Route66 test expects its output under pois/Europe, matching the map named in this
        ' entry.
        Put(Root, "prefs.ini", Bytes(0, CByte(10), "Europe.prm"))
        ' iGo.exe holds the test assembly's bytes rather than being empty; the first test only
        ' checks that the iGO name starts with "iGO 8.".
        Put(Root, "iGO/iGo.exe", File.ReadAllBytes(GetType(NavDrive).Assembly.Location))
        Directory.CreateDirectory(Path.Combine(Root, "iGO/content/speedcam"))
        ' FindNavigation does not list this update file among its five devices; the Pioneer test
        ' finds it through FindPioneer.
        Put(Root, "POI/speedcam/SpeedcamUpdates.spb", "")
        Drive = Mount()
        Dim connect As New POIConnect(New Control)
        AddHandler connect.Update, Sub(name, complete) Progress.Add(complete)
        ' Found copies connect.Devices after this call, so the scan has already finished by then.
        connect.FindNavigation(Root)
        Found.AddRange(connect.Devices)
    End Sub

    ''' <summary>LICENSE.DB and an iGo.db that holds the folder "Old" with one point.</summary>
    Private Shared Sub MakeMio(ByVal folder As String)
        Directory.CreateDirectory(folder)
        Using con As New SQLiteConnection("Data Source=" & Path.Combine(folder, "LICENSE.DB"))
            con.Open()
            Dim insert As New SQLiteCommand("CREATE TABLE sec (ID INTEGER, data BLOB); CREATE TABLE LICENSES_DB (ID INTEGER, data BLOB);" &
                "INSERT INTO sec VALUES (1, @sec); INSERT INTO LICENSES_DB VALUES (1, @lic)", con)
            insert.Parameters.AddWithValue("@sec", Text.Encoding.Unicode.GetBytes("MIOC520X"))
            ' The MIO test expects Type "Mio C520" without the trailing space written here, and
            ' SerialNumber "12345" from the Registration Key line.
            insert.Parameters.AddWithValue("@lic", Text.Encoding.ASCII.GetBytes("MioMap" & vbCrLf & "Mio C520 " & vbCrLf & "Registration Key: 12345" & vbCrLf))
            insert.ExecuteNonQuery()
        End Using
        Dim igo As String = Path.Combine(folder, "iGo.db")
        Using con As New SQLiteConnection("Data Source=" & igo)
            con.Open()
            ' Only the tables are created here; the second MIO test shows that saving into a
            ' database without them throws SQLiteException.
            Call New SQLiteCommand("CREATE TABLE WPOIGLOUP_V1 (ID INTEGER, F1 INTEGER, F2 INTEGER, HDR BLOB, DATA BLOB);" &
                "CREATE TABLE WPOILABEL_V1 (ID INTEGER, F1 INTEGER, F2 INTEGER, HDR BLOB, DATA BLOB)", con).ExecuteNonQuery()
        End Using
        Dim db As New MIO
        db.OpenDB(igo)
        ' The MIO test expects this folder first and its one point named "Old cam", ahead of the
        ' folder that Send adds.
        db.SaveFolder(New POIFolder With {.Name = "Old"}, 1)
        db.SavePOI(New MIOPOI With {.Name = "Old cam", .Lon = 1.5, .Lat = 2.5}, 0, 1)
        db.CloseDB()
    End Sub

    ''' <summary>The found device of type T, with DriveLetter set to the mount path as a caller on Mono sets it.</summary>
    Public Function Device(Of T As NavDevice)() As T
        ' Single throws unless the scan found exactly one device of type T.
        Dim scanned As T = Found.OfType(Of T)().Single()
        ' This is the shared fixture object, so a DriveLetter a test changes, as the TomTom test
        ' does, stays changed until the next Device call.
        scanned.DriveLetter = Root & "/"
        Return scanned
    End Function
End Class

''' <summary>
''' xUnit builds one NavDrive for the whole class and hands it to each test, so all tests share one
''' scan and every file they write.
''' </summary>
Public Class DeviceTests
    Implements IClassFixture(Of NavDrive)
    Private ReadOnly _drive As NavDrive

    Public Sub New(ByVal drive As NavDrive)
        _drive = drive
    End Sub

    ''' <summary>
    ''' Short-circuits: CopyFiles runs only after Start succeeds, and Complete only after CopyFiles
    ''' does.
    ''' </summary>
    Private Shared Function Send(ByVal device As NavDevice, ByVal pois As POICollection) As Boolean
        Return device.Start() AndAlso device.CopyFiles(pois) AndAlso device.Complete()
    End Function

    <Fact>
    Sub FindNavigation_finds_the_five_devices_on_a_drive()
        Dim names = _drive.Found.Select(Function(d) d.ToString()).ToList()
        ' Order matters: Route66, TomTom, Garmin and MIO come first, and the iGO name is checked
        ' only by its prefix.
        Assert.Equal({"Route66 - Route 66", "TomTom - GO 720", "Garmin - nuvi 255", "MIO - C520"}, names.Take(4))
        Assert.StartsWith("iGO - iGO 8.", names(4))
        Assert.Equal(5, names.Count)
        Assert.All(_drive.Found, Sub(d) Assert.Equal(POIConnect.ScanTypes.Removable, d.ScannedOn))
        Assert.Equal(6, _drive.Progress.Count)
        Assert.Equal(_drive.Progress.OrderBy(Function(p) p), _drive.Progress)
    End Sub

    <Fact>
    Sub FindBrandDevice_adds_only_that_brands_device()
        Dim connect As New POIConnect(New Control)
        Dim ready As Boolean = False
        AddHandler connect.ScanReady, Sub(sender, e) ready = True
        ' ScanReady must already have fired when this returns, and only the Garmin device may be
        ' added.
        connect.FindBrandDevice("Garmin", POIConnect.ScanTypes.Removable, _drive.Drive)
        Assert.Equal("Garmin - nuvi 255", connect.Devices.Single().ToString())
        Assert.True(ready)
    End Sub

    <Fact>
    Sub FindAllDevices_reports_its_steps_and_ScanReady()
        Dim connect As New POIConnect(New Control)
        Dim progress As New List(Of Integer)
        Dim ready As Boolean = False
        AddHandler connect.Update, Sub(name, complete) progress.Add(complete)
        AddHandler connect.ScanReady, Sub(sender, e) ready = True
        connect.FindAllDevices()
        ' Exactly these four steps, in this order.
        Assert.Equal({10, 30, 90, 100}, progress.ToArray())
        Assert.True(ready)
    End Sub

    <Fact>
    Sub TomTomGo_gets_ov2_and_bmp_in_its_map_folder()
        Dim tomtom = _drive.Device(Of TomTomGoDevice)()
        Assert.True(Send(tomtom, Cams()))
        ' The ov2 is read back through the importer, and the bmp must match imgBytes byte for
        ' byte.
        AssertCams(Import(Path.Combine(_drive.Root, "Europe/cams.ov2")))
        Assert.Equal(Cams().imgBytes, File.ReadAllBytes(Path.Combine(_drive.Root, "Europe/cams.bmp")))
        tomtom.Ping()
        Assert.True(tomtom.Connected)
        ' A folder that does not exist, so the next Ping reports Connected as False.
        tomtom.DriveLetter = Path.Combine(_drive.Root, "gone") & "/"
        tomtom.Ping()
        Assert.False(tomtom.Connected)
    End Sub

    <Fact>
    Sub Route66_gets_csv_and_bmp_under_pois_and_its_map()
        Assert.True(Send(_drive.Device(Of Route66)(), Cams()))
        AssertCams(Import(Path.Combine(_drive.Root, "pois/Europe/cams.csv")))
        Assert.True(File.Exists(Path.Combine(_drive.Root, "pois/Europe/cams.bmp")))
    End Sub

    <Fact>
    Sub IGO8_writes_speedcams_with_the_groups_type_and_speed()
        Dim igo = _drive.Device(Of iGO8)()
        Dim speedcams As String = Path.Combine(_drive.Root, "iGO/content/speedcam/Speedcams.txt")
        File.WriteAllText(speedcams, "earlier")
        Assert.True(igo.Start())
        ' Start alone is not enough; CopyFiles fails until GroupInfo is set.
        Assert.False(igo.CopyFiles(Cams()))
        Assert.Equal("No Group Information", igo.ResultCopyFiles)
        igo.GroupInfo = New POIGroup With {.SortCam = CamTypes.Section, .Speed = 80}
        Assert.True(igo.CopyFiles(Cams()) AndAlso igo.Complete())
        ' The earlier Speedcams.txt is kept with the .old extension.
        Assert.Equal("earlier", File.ReadAllText(Path.ChangeExtension(speedcams, ".old")))
        ' Section with speed 80 gives TYPE 4 and SPEED 80 on each line, with X the longitude, e.g.
        ' 4.89,52.37.
        Assert.Equal({"X,Y,TYPE,SPEED,DirType,Direction", "4.89,52.37,4,80,0,0", "-3.5,40.25,4,80,0,0"}, File.ReadAllLines(speedcams))
    End Sub

    <Fact>
    Sub MIO_adds_a_folder_with_the_points_to_its_database()
        Dim mio = _drive.Device(Of MIODevice)()
        Assert.Equal({"Mio C520", "12345"}, {mio.Type, mio.SerialNumber})
        Assert.True(Send(mio, Cams()))
        Dim db As New MIO
        db.OpenDB(Path.Combine(_drive.Root, "MioMap/iGo.db"))
        Dim tree As POIFolders = db.GetTree()
        db.CloseDB()
        ' "Old" comes from MakeMio, and "cams" is the folder Send adds after it.
        Assert.Equal({"Old", "cams"}, tree.Cast(Of POIFolder)().Select(Function(f) f.Name))
        Assert.Equal("Old cam", tree(0).POIs(0).Name)
        Dim points = tree(1).POIs.Cast(Of MIOPOI)().Select(Function(p) New POI(p.Lon, p.Lat, p.Name))
        AssertCams(New POICollection(points.ToList()))
    End Sub

    <Fact>
    Sub MIO_database_keeps_short_folder_names_and_reports_failed_writes()
        Dim folder As New POIFolder
        ' "EU" packs to 37 header bytes, 4 name bytes and 2 terminator bytes, 43 in all, and one
        ' pad byte makes 44; Unpack reads length byte 3 and takes (3 - 1) * 2 = 4 name bytes.
        folder.Unpack(New POIFolder With {.Name = "EU"}.Pack())
        Assert.Equal("EU", folder.Name)
        Dim db As New MIO
        ' A database with none of the point tables, so both calls must throw rather than fail
        ' quietly.
        db.OpenDB(Path.Combine(NewFolder(), "empty.db"))
        Assert.Throws(Of SQLiteException)(Sub() db.CleanupDB(MIO.DBTables.POIs))
        Assert.Throws(Of SQLiteException)(Sub() db.SaveFolder(folder, 1))
        db.CloseDB()
    End Sub

    <Fact>
    Sub Pioneer_is_found_by_its_update_file_and_gets_it_rewritten()
        ' Called directly on the mounted drive, since the shared scan does not list the Pioneer
        ' device.
        Dim pioneer As PioneerDevice = New POIConnect(New Control).FindPioneer(_drive.Drive)
        Assert.Equal("Pioneer", pioneer.Brand)
        Dim pois As POICollection = Cams()
        pois.GroupInfo = New POIGroup With {.SortCam = CamTypes.Fixed}
        Assert.True(Send(pioneer, pois))
        ' Expected length: an 8-byte header plus 12 bytes for each of the two points.
        Assert.Equal(8 + 2 * 12, New FileInfo(Path.Combine(_drive.Root, "POI/speedcam/SpeedcamUpdates.spb")).Length)
    End Sub

    <Fact>
    Sub GarminNuvi_reads_its_xml_and_pings_its_poi_folder()
        Dim nuvi = _drive.Device(Of GarminNuviDevice)()
        Assert.Equal({"nuvi 255", "006-B0123-00", "430", "3812345678", "R1"},
                     {"Model", "PartNumber", "SoftwareVersion", "UnitID", "RegistrationCode"}.Select(Function(k) nuvi.ValueInfoList(k)))
        nuvi.Ping()
        ' The fixture never creates Garmin/Poi, so the first Ping reports not connected.
        Assert.False(nuvi.Connected)
        Directory.CreateDirectory(Path.Combine(_drive.Root, "Garmin/Poi"))
        nuvi.Ping()
        Assert.True(nuvi.Connected)
    End Sub

    <Fact>
    Sub DummyDevice_takes_any_collection()
        Dim pois As New POICollection
        pois.AddPOI(1, 2, "one")
        Assert.True(Send(New DummyDevice, pois))
    End Sub

    <Fact>
    Sub Navigon_reads_its_name_and_version()
        Dim xml As String = "<info><software><version>7.4.2</version><build>1</build><map>Europe</map><product>MN7</product></software></info>"
        ' Built from an XML reader without any drive; DeviceName joins product and map as "MN7 -
        ' Europe".
        Dim navigon As New Navigon("/", "", New StreamReader(New MemoryStream(Text.Encoding.UTF8.GetBytes(xml))))
        Assert.Equal({"Navigon", "MN7 - Europe", "7.4.2"}, {navigon.Brand, navigon.DeviceName, navigon.SWVersion})
    End Sub
End Class

' Reads and writes point-of-interest data in a SQLite file, and OpenDB must succeed first because
' every query uses the connection it stores. GetTree builds the folder tree by loading the group
' table and then the label table, placing each label into a folder by its list position. Saving
' goes the other way: SavePOI and SaveFolder pack an object and pass the bytes to InsertRecord,
' and CleanupDB empties one table.
Imports System.Data.SQLite

Public Class MIO
    Private oConn As SQLiteConnection

    ''' <summary>
    ''' The numeric values matter only to the comparisons below: InsertRecord and CleanupDB map POIs
    ''' to the label table and any other value to the group table.
    ''' </summary>
    Public Enum DBTables As Integer
        Folders = 1
        POIs = 0
    End Enum

    ''' <summary>
    ''' On failure oConn is left Nothing and the error goes on to the caller.
    ''' </summary>
    Public Sub OpenDB(ByVal FileName As String)
        Try
            Dim oSB As SQLiteConnectionStringBuilder = New SQLiteConnectionStringBuilder()
            oSB.DataSource = FileName
            oSB.UseUTF16Encoding = True
            oConn = New SQLiteConnection()
            oConn.ConnectionString = oSB.ConnectionString
            oConn.Open()
        Catch ex As Exception
            oConn = Nothing
            Throw
        End Try
    End Sub

    Public Sub CloseDB()
        If oConn.State <> ConnectionState.Closed Then oConn.Close()
    End Sub

    Function GetTree() As POIFolders
        ' Folders must be loaded first, because LoadPOIs files each POI by index into the list
        ' built here.
        Dim tree As POIFolders = LoadGroups()
        LoadPOIs(tree)
        Return tree

    End Function

    Function LoadGroups() As POIFolders
        Dim oFolders As New POIFolders

        Dim oCmd As New SQLite.SQLiteCommand("SELECT * FROM WPOIGLOUP_V1", oConn)
        Dim oDr As SQLiteDataReader = oCmd.ExecuteReader
        If Not IsNothing(oDr) Then
            If oDr.HasRows Then
                ' Folders are added in reader row order. AddPOIToFolder matches a POI's group
                ' index against this list position, not against the stored ID.
                Do While oDr.Read
                    Dim oFolder As New POIFolder
                    oFolder.Unpack(oDr("DATA"))
                    oFolder.i_idx_db = CInt(oDr("ID"))
                    oFolders.Add(oFolder)
                Loop
            End If
            oDr.Close()
        End If

        Return oFolders
    End Function

    Private Sub AddPOIToFolder(ByVal oPOI As MIOPOI, ByRef Folders As POIFolders)
        ' With no folders the POI is not added anywhere.
        If Folders.Count = 0 Then Exit Sub
        ' A group index outside the list falls back to the first folder. For example, with three
        ' folders an index of 5 or -1 puts the POI into Folders(0).
        If oPOI.i_idx_group < 0 Or oPOI.i_idx_group > Folders.Count - 1 Then
            'Nog in root (idx 0)
            Folders(0).POIs.Add(oPOI)
        Else
            Folders(oPOI.i_idx_group).POIs.Add(oPOI)
        End If
    End Sub

    Sub LoadPOIs(ByRef Folders As POIFolders)
        Dim oCmd As New SQLite.SQLiteCommand("SELECT * FROM WPOILABEL_V1", oConn)
        Dim oDr As SQLiteDataReader = oCmd.ExecuteReader
        If Not IsNothing(oDr) Then
            If oDr.HasRows Then
                Do While oDr.Read
                    Dim oPOI As New MIOPOI
                    ' Every POI read from this database is marked as coming from iGO before it is
                    ' unpacked.
                    oPOI.Origin = MIOPOI.OriginType.iGO
                    oPOI.Unpack(oDr("DATA"))
                    oPOI.i_idx_db = CInt(oDr("ID"))
                    AddPOIToFolder(oPOI, Folders)
                Loop
            End If
            oDr.Close()
        End If
    End Sub

    Sub InsertRecord(ByVal Table As DBTables, ByVal ID As Integer, ByVal Key1 As Integer, ByVal Key2 As Integer, ByVal Data() As Byte)
        Dim sTable As String
        If Table = DBTables.POIs Then
            sTable = "WPOILABEL_V1"
        Else
            sTable = "WPOIGLOUP_V1"
        End If

        Dim oCmd As New SQLiteCommand(oConn)
        ' The table name and the three integer keys are formatted straight into the SQL text, and
        ' only the two blob columns go through parameters.
        oCmd.CommandText = String.Format("INSERT INTO {0} (ID, F1, F2, HDR, DATA) values ({1},{2},{3},@HDR,@DATA)", sTable, ID, Key1, Key2)
        Dim oParam As SQLiteParameter
        oParam = New SQLiteParameter(DbType.Binary)
        ' HDR is always written as a zero-length parameter with no value.
        oParam.ParameterName = "@HDR"
        oParam.Size = 0
        oParam.Value = Nothing
        oCmd.Parameters.Add(oParam)
        oParam = New SQLiteParameter(DbType.Binary)
        oParam.ParameterName = "@DATA"
        oParam.Size = Data.Length
        oParam.Value = Data
        oCmd.Parameters.Add(oParam)

        ' An insert error goes on to the caller.
        oCmd.ExecuteNonQuery()
    End Sub

    Sub SavePOI(ByVal oPOI As MIOPOI, ByVal idx_Folder As Integer, ByVal idx As Integer)
        oPOI.i_idx_db = idx
        oPOI.i_idx_group = idx_Folder
        Dim Data() As Byte = oPOI.Pack

        ' The group index goes into F1 and the POI timestamp into F2, alongside the ID chosen by
        ' the caller.
        InsertRecord(DBTables.POIs, oPOI.i_idx_db, oPOI.i_idx_group, oPOI.i_timestamp, Data)
    End Sub

    Sub SaveFolder(ByVal Folder As POIFolder, ByVal idx As Integer)
        Folder.i_idx_db = idx
        Dim Data() As Byte = Folder.Pack
        ' Folders always store 0 in F1 and their update time in F2.
        InsertRecord(DBTables.Folders, Folder.i_idx_db, 0, Folder.i_updatetime, Data)
    End Sub

    ''' <summary>
    ''' Deletes every row of the table. An error goes on to the caller.
    ''' </summary>
    Sub CleanupDB(ByVal Table As DBTables)
        Dim sTable As String
        If Table = DBTables.POIs Then
            sTable = "WPOILABEL_V1"
        Else
            sTable = "WPOIGLOUP_V1"
        End If

        Dim oCmd As New SQLiteCommand("DELETE FROM " & sTable, oConn)
        oCmd.ExecuteNonQuery()
    End Sub
End Class

' Writes a binary camera file: a 4-byte constant, the point count, then a 12-byte record per POI.
' Each record holds scaled longitude and latitude, a view code and speed taken from the group
' settings, and a packed angle. Any exception yields a SaveError status and False, and no Finished
' status is raised.
Imports System.IO

Public Class PioneerExporter
    Inherits BaseExporter


    Public Overrides Function Export(ByVal pois As POICollection) As Boolean
        OnProgressStatus(New ExportFactoryEventArgs(saveStatus.Saving, pois.FileName))
        CreateFullPath(pois.FileName)
        ' Degrees are stored as Int32 times 2^23, e.g. 4.5 becomes 37748736.
        Dim scale As Integer = 8388608
        Dim eView As Byte = 0
        Dim speed As Byte = 0
        Dim angle As Short
        Dim hasSecondAngle As Short
        Dim angleData As Short

        Try
            Using fs As New FileStream(pois.FileName, FileMode.Create, FileAccess.Write, FileShare.Write)
                Using writer As BinaryWriter = New BinaryWriter(fs)
                    writer.Write(&H5133DCA4)
                    writer.Write(pois.Count)
                    Dim i As Integer
                    For i = 0 To pois.Count - 1
                        Dim p As POI = pois(i)
                        writer.Write(CInt(p.Longitude * scale))
                        writer.Write(CInt(p.Latitude * scale))
                        ' eView and speed come from group data rather than the point, so every
                        ' record gets the same values. Both stay 0 without a camera sort.
                        If Not IsNothing(pois.GroupInfo.SortCam) Then
                            Select Case pois.GroupInfo.SortCam
                                Case CamTypes.Fixed
                                    eView = 1
                                Case CamTypes.Trafic
                                    ' Traffic cameras without a speed get code 3, and those with
                                    ' one get code 2.
                                    If pois.GroupInfo.Speed = 0 Then
                                        eView = 3
                                    Else
                                        eView = 2
                                    End If
                                Case CamTypes.Section
                                    eView = 4
                                Case CamTypes.Mobile
                                    eView = 5
                            End Select
                            If pois.GroupInfo.Speed > 0 Then speed = CByte(pois.GroupInfo.Speed)
                        End If
                        writer.Write(eView)
                        writer.Write(speed)
                        angle = 0
                        hasSecondAngle = 0
                        If p.Angle > 0 Then angle = p.Angle
                        If p.Angle > 0 AndAlso p.Angle2 > 0 Then hasSecondAngle = 1
                        ' Bit 9 flags a second angle and the low bits hold the first, e.g. angles
                        ' 90 and 45 give 512 + 90 = 602.
                        angleData = CShort(hasSecondAngle << 9)
                        angleData = CShort(angleData + angle)
                        writer.Write(angleData)
                    Next i
                End Using
            End Using
        Catch ex As Exception
            OnProgressStatus(New ExportFactoryEventArgs(saveStatus.SaveError, ex.Message))
            Return False
        End Try
        Return True
    End Function
End Class

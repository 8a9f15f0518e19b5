Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Imports an ov2 file
''' </summary>
Public Class Ov2Importer
    Inherits BaseImporter

    ''' <summary>
    ''' Imports an ov2 file
    ''' </summary>
    ''' <remarks>Throws an exception in case of an error</remarks>
    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        Dim br As BinaryReader = Nothing
        Dim lng As Double, lat As Double
        Dim bRecordType As Byte
        Dim FileLength As Int64 = 0
        Dim offset As Int64 = 0
        Dim recordSize As Int64 = 0
        Dim tmp_desc As String = ""
        Dim id As Integer = 1

        MyBase.Import(pois)
        Try
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))

            Dim fs As New FileStream(pois.FileName, FileMode.Open, FileAccess.Read, FileShare.None)

            FileLength = fs.Length
            br = New BinaryReader(fs)

            ' Return inside Try still runs Finally, which closes the file and raises Finished for
            ' an empty file too.
            If FileLength <= 0 Then Return False

            '	While they are not at the end of the file
            While offset < FileLength

                ' Seeking to offset on each pass realigns the reader even when a record's bytes
                ' were not all read.
                br.BaseStream.Seek(offset, SeekOrigin.Begin)
                bRecordType = br.ReadByte
                If bRecordType = 1 Then
                    ' Marshal.SizeOf(Char) is 1, so type-1 records are skipped as 1 + 4 + 16 = 21
                    ' bytes.
                    offset += Marshal.SizeOf(GetType(Char)) + Marshal.SizeOf(GetType(Int32)) + 4 * Marshal.SizeOf(GetType(Int32))
                    Continue While
                End If
                '	Read in the record length
                recordSize = br.ReadInt32()
                ' A record must hold at least its type byte and length, and must not run past the
                ' end of the file.
                If recordSize < 5 OrElse recordSize > FileLength - offset Then
                    Throw New InvalidDataException("Invalid record size at offset " & offset.ToString)
                End If

                If bRecordType = 2 Or bRecordType = 3 Then
                    ' Stored in hundred-thousandths of a degree, e.g. 452312 gives 4.52312.
                    lng = br.ReadInt32 / 100000.0
                    lat = br.ReadInt32 / 100000.0
                    ' Type, length and both coordinates take 13 bytes; the last byte of the record
                    ' is left out of the description.
                    tmp_desc = Encoding.Default.GetString(br.ReadBytes(recordSize - 14))
                    pois.AddPOI(id, lng, lat, tmp_desc)
                    id = id + 1
                End If

                ' Other record types, such as deleted ones, add no point.
                DoReportProgress(offset, FileLength)
                offset += recordSize
            End While

            ' Forces the final 100 percent.
            DoReportProgress(1, 1)
        Catch ex As Exception
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.LoadError, ex.Message))
            Return False
        Finally
            If br IsNot Nothing Then
                br.Close()
            End If
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Finished, pois.FileName))
        End Try
        Return True
    End Function

    Private Enum _TomTomRecordTypes
        DELETED_REC
        HEADER_REC
        SIMPLE_POI_REC
        COMPLETE_POI_REC
        NAMELESS_POI_REC
        WORDNAMED_POI_REC
        VALUENAMED_POI_REC
    End Enum
End Class

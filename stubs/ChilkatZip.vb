' Stand-in for Chilkat.Zip and Chilkat.ZipEntry, the commercial zip component behind .kmz files.
' The work is handed on to System.IO.Compression. UnlockComponent grants nothing: it always
' returns False, whatever the code.
Imports System.IO
Imports System.IO.Compression

Namespace Chilkat
    Public Class Zip
        Implements IDisposable

        Private _archive As ZipArchive
        Private ReadOnly _entries As New List(Of KeyValuePair(Of String, Byte()))

        Public Property DiscardPaths() As Boolean
        Public Property FileName() As String

        Public Function UnlockComponent(ByVal code As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' A missing or unreadable file throws here instead of giving False, as Chilkat does;
        ''' success is always reported.
        ''' </summary>
        Public Function OpenZip(ByVal path As String) As Boolean
            _archive = New ZipArchive(File.OpenRead(path))
            Return True
        End Function

        ''' <summary>
        ''' The pattern takes * and ? as wildcards. Nothing when no entry matches.
        ''' </summary>
        Public Function FirstMatchingEntry(ByVal pattern As String) As ZipEntry
            For Each entry As ZipArchiveEntry In _archive.Entries
                If entry.FullName Like pattern Then Return New ZipEntry(entry)
            Next
            Return Nothing
        End Function

        Public Sub AppendData(ByVal entryName As String, ByVal data As Byte())
            If DiscardPaths Then entryName = Path.GetFileName(entryName.Replace("\"c, "/"c))
            _entries.Add(New KeyValuePair(Of String, Byte())(entryName, data))
        End Sub

        ''' <summary>
        ''' Write failures throw here instead of returning False as in Chilkat.
        ''' </summary>
        Public Function WriteZipAndClose() As Boolean
            Using archive As New ZipArchive(File.Create(FileName), ZipArchiveMode.Create)
                For Each entry As KeyValuePair(Of String, Byte()) In _entries
                    Using s As Stream = archive.CreateEntry(entry.Key).Open()
                        s.Write(entry.Value, 0, entry.Value.Length)
                    End Using
                Next
            End Using
            _entries.Clear()
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _archive IsNot Nothing Then _archive.Dispose()
        End Sub
    End Class

    Public Class ZipEntry
        Private ReadOnly _entry As ZipArchiveEntry

        Friend Sub New(ByVal entry As ZipArchiveEntry)
            _entry = entry
        End Sub

        Public Function Inflate() As Byte()
            Using s As Stream = _entry.Open(), ms As New MemoryStream
                s.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Class
End Namespace

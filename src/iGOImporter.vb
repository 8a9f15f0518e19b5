Imports System.IO
Imports System.Text

''' <summary>
''' Reads comma-separated text that starts with a header line. Only longitude and latitude are kept
''' from each six-field line, and names stay empty.
''' </summary>
Public Class iGOImporter
    Inherits BaseImporter

    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        Dim nfi2 As New Globalization.NumberFormatInfo
        nfi2.NumberDecimalSeparator = "."

        Dim nfi As New Globalization.NumberFormatInfo
        nfi.NumberDecimalSeparator = "."

        Dim key As Integer = 1

        Dim s As String
        Dim s2() As String
        Dim s3 As String
        Dim r As Double
        Dim d As Double
        MyBase.Import(pois)


        Try
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))

            Using sr As New StreamReader(pois.FileName, Encoding.Default)
                ' In an empty file s is Nothing, so ToLower below throws and the import reports
                ' LoadError.
                s = sr.ReadLine
                If s.ToLower.Contains("speed") = False Or s.ToLower.Contains("direction") = False Or s.ToLower.Contains("dirtype") = False Then
                    Throw New Exception
                End If
                s = sr.ReadLine

                While s IsNot Nothing

                    s2 = s.Split(","c)
                    s3 = ""
                    ' Lines with any other number of fields are skipped without notice. That
                    ' includes lines whose text contains an extra comma.
                    If s2.Length = 6 Then
                        r = Double.Parse(s2(0), nfi2)
                        d = Double.Parse(s2(1), nfi2)

                        pois.AddPOI(key, r, d, "")
                        key = key + 1
                    End If
                    s = sr.ReadLine


                    DoReportProgress(sr.BaseStream.Position, sr.BaseStream.Length)
                End While
            End Using
        Catch ex As Exception
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.LoadError, ex.Message))
            Return False
        End Try

        OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Finished, pois.FileName))
        Return True
    End Function

End Class

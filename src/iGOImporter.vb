' Reads a comma-separated track file whose first line must be a header naming speed, direction and
' dirtype. It appends one unnamed POI for each following line of exactly six fields, keyed from 1.
' Other lines are skipped without using a key.
Imports System.IO
Imports System.Text

Public Class iGOImporter
    Inherits BaseImporter

    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        Dim nfi2 As New Globalization.NumberFormatInfo
        nfi2.NumberDecimalSeparator = "."

        Dim key As Integer = 1

        Dim line As String
        Dim cols() As String
        Dim lon As Double
        Dim lat As Double
        MyBase.Import(pois)


        Try
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))

            Using sr As New StreamReader(pois.FileName, Encoding.Default)
                ' In an empty file line is Nothing, so ToLower below throws and the import reports
                ' LoadError.
                line = sr.ReadLine
                ' The header check ignores case; if any of the three words is missing, a bare
                ' Exception is thrown, which the Catch reports as LoadError.
                If line.ToLower.Contains("speed") = False Or line.ToLower.Contains("direction") = False Or line.ToLower.Contains("dirtype") = False Then
                    Throw New Exception
                End If
                line = sr.ReadLine

                While line IsNot Nothing

                    cols = line.Split(","c)
                    If cols.Length = 6 Then
                        ' For "4.89,52.37,50,90,1,0" this gives longitude 4.89 and latitude 52.37;
                        ' the other four fields are ignored.
                        lon = Double.Parse(cols(0), nfi2)
                        lat = Double.Parse(cols(1), nfi2)

                        pois.AddPOI(key, lon, lat, "")
                        key = key + 1
                    End If
                    line = sr.ReadLine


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

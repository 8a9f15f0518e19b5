' Reads a text file of points line by line and appends one POI per usable line to the collection,
' numbering them from 1 in file order. Each line is read in one of two layouts: comma-separated
' with '.' decimals, or semicolon-separated with ',' decimals. In both layouts the first field is
' longitude, the second is latitude and the rest is the name. Progress follows the underlying
' stream position, and any exception ends the import with a LoadError status and a False result.
Imports System.Text
Imports System.IO

Public Class ASCImporter
    Inherits BaseImporter

    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        ' Parses the comma layout, where ',' separates fields and so cannot also be the decimal
        ' mark.
        Dim nfi2 As New Globalization.NumberFormatInfo
        nfi2.NumberDecimalSeparator = "."

        Dim nfi As New Globalization.NumberFormatInfo
        nfi.NumberDecimalSeparator = ","

        Dim key As Integer = 1

        Dim line As String
        Dim cols() As String
        Dim name As String
        Dim x As Integer
        Dim lon As Double
        Dim lat As Double



        MyBase.Import(pois)


        Try
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))

            Using sr As New StreamReader(pois.FileName, Encoding.Default)
                line = sr.ReadLine
                While line IsNot Nothing
                    ' Lines starting with ';' and lines of 10 characters or fewer are skipped
                    ' without using a key.
                    If line.StartsWith(";") = False And line.Length > 10 Then
                        cols = line.Split(","c)
                        name = ""
                        ' A ';' among the first two comma fields marks the ';' form.
                        If cols.Length >= 3 AndAlso Not (cols(0) & cols(1)).Contains(";") Then
                            lon = Double.Parse(cols(0), nfi2)
                            lat = Double.Parse(cols(1), nfi2)
                            ' Rejoins the fields from index 2 onward with the commas the split
                            ' removed, so "4.89,52.37,Cafe, Bar" gives the name "Cafe, Bar".
                            For x = 2 To cols.Count - 1
                                name &= cols(x)
                                If x < cols.Count - 1 Then
                                    name &= ","
                                End If

                            Next
                            name = name.Replace("""", "")
                            pois.AddPOI(key, lon, lat, name)
                            key = key + 1
                        Else
                            ' This branch handles the ';' form, for example "4,89;52,37;Cam B", and
                            ' lines with fewer than three comma fields.
                            cols = line.Split(";"c)
                            ' Lines with fewer than three ';' fields add nothing and leave the key
                            ' unchanged.
                            If cols.Length >= 3 Then
                                ' Here "4,89" parses to 4.89 through nfi.
                                lon = Double.Parse(cols(0), nfi)
                                lat = Double.Parse(cols(1), nfi)
                                For x = 2 To cols.Count - 1
                                    name &= cols(x)
                                    If x < cols.Count - 1 Then
                                        name &= ";"
                                    End If

                                Next
                                name = name.Replace("""", "")
                                pois.AddPOI(key, lon, lat, name)
                                key = key + 1

                            End If
                        End If

                    End If
                    line = sr.ReadLine

                    ' StreamReader fills a buffer ahead of ReadLine, so this position can run
                    ' ahead of the line just handled.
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

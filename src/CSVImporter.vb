' Reads a comma-separated points file and works out its column layout once, from the first usable
' line. It then parses every usable line with that layout and appends one POI per line, with keys
' from 1. Lines starting with ';' or of 10 characters or fewer are skipped and do not advance the
' key. Coordinates are parsed with '.' decimals, and double quotes are removed from names.
' Progress follows the stream position, and any exception, such as a missing column, ends the
' import with LoadError and False.
Imports System.IO

Public Class CSVImporter
    Inherits BaseImporter

    Public Overrides Function Import(ByVal pois As POICollection) As Boolean

        Dim nfi2 As New Globalization.NumberFormatInfo
        nfi2.NumberDecimalSeparator = "."

        Dim layoutKnown As Boolean = False
        Dim layout As Navtype = Navtype.unknown
        Dim latitude As Double = Double.MinValue
        Dim longitude As Double = Double.MinValue
        Dim name As String = String.Empty
        Dim key As Integer = 1


        MyBase.Import(pois)


        Try
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))

            Using sr As New StreamReader(pois.FileName)
                Dim line As String = sr.ReadLine
                While line IsNot Nothing

                    If line.StartsWith(";") = False And line.Length > 10 Then
                        ' The layout is fixed by the first usable line and later lines are never
                        ' re-tested, so a file that mixes layouts is parsed entirely with the
                        ' first one.
                        If layoutKnown = False Then
                            layout = TestLineFormat(line)
                            layoutKnown = True
                        End If
                        Dim cols As String() = line.Split(","c)
                        Select Case (layout)
                            Case Navtype.garmin, Navtype.navman
                                longitude = Double.Parse(cols(0), nfi2)
                                latitude = Double.Parse(cols(1), nfi2)
                                name = cols(2).Replace("""", "")
                            Case Navtype.navio
                                ' GPS Name Longitude Latitude
                                name = cols(0).Replace("""", "")
                                longitude = Double.Parse(cols(1), nfi2)
                                latitude = Double.Parse(cols(2), nfi2)

                            Case Navtype.miomap
                                name = cols(0).Replace("""", "")
                                longitude = Double.Parse(cols(2), nfi2)
                                latitude = Double.Parse(cols(3), nfi2)

                        End Select
                        ' The longitude comes from column 0 for garmin and navman, column 1 for
                        ' navio and column 2 for miomap.
                        pois.AddPOI(key, longitude, latitude, name)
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

    Private Enum Navtype
        unknown = 0
        garmin = 1
        navio = 2
        miomap = 3
        navman = 4
    End Enum

    ''' <summary>
    ''' Seven comma fields mean miomap; otherwise a numeric first field means garmin, and then a
    ''' numeric third field means navio. For example, "Cafe,x,4.89,52.37,a,b,c" is miomap, and with
    ''' '.' as the current decimal mark "4.89,52.37,Cafe" is garmin. TryParse here uses the current
    ''' culture because no provider is passed, and no input yields navman. A line with fewer than
    ''' three fields that fails the first test throws at Values(2), which Import's Catch reports as
    ''' LoadError.
    ''' </summary>
    Private Function TestLineFormat(line) As Navtype
        Dim Values As Array = line.Split(",")

        If Values.Length = 7 Then
            Return Navtype.miomap
        End If

        Dim dbl As Double

        If Double.TryParse(Values(0), dbl) Then
            Return Navtype.garmin
        End If
        If Double.TryParse(Values(2), dbl) Then
            Return Navtype.navio
        End If
        Return Navtype.unknown
    End Function

End Class

Imports System.Text
Imports System.IO

''' <summary>
''' Reads text lines as "lon,lat,name" with '.' decimals, or as "lon;lat;name" with ',' decimals.
''' </summary>
Public Class ASCImporter
    Inherits BaseImporter

    Public Overrides Function Import(ByVal pois As POICollection) As Boolean
        Dim nfi2 As New Globalization.NumberFormatInfo
        nfi2.NumberDecimalSeparator = "."

        Dim nfi As New Globalization.NumberFormatInfo
        nfi.NumberDecimalSeparator = ","

        Dim key As Integer = 1

        Dim s As String
        Dim s2() As String
        Dim s3 As String
        Dim x As Integer
        Dim r As Double
        Dim d As Double



        MyBase.Import(pois)


        Try
            OnProgressStatus(New ImportFactoryEventArgs(loadStatus.Loading, pois.FileName))

            Using sr As New StreamReader(pois.FileName, Encoding.Default)
                s = sr.ReadLine
                While s IsNot Nothing
                    ' Lines starting with ';' are comments. Lines of 10 characters or fewer are
                    ' skipped.
                    If s.StartsWith(";") = False And s.Length > 10 Then
                        s2 = s.Split(","c)
                        s3 = ""
                        ' A ';' among the first two comma fields marks the ';' form.
                        If s2.Length >= 3 AndAlso Not (s2(0) & s2(1)).Contains(";") Then
                            ' Example: "4.89,52.37,Cam A" gives longitude 4.89 and latitude 52.37.
                            ' Any remaining fields are rejoined with commas to form the name, and
                            ' double quotes are removed.
                            r = Double.Parse(s2(0), nfi2)
                            d = Double.Parse(s2(1), nfi2)
                            For x = 2 To s2.Count - 1
                                s3 &= s2(x)
                                If x < s2.Count - 1 Then
                                    s3 &= ","
                                End If

                            Next
                            s3 = s3.Replace("""", "")
                            pois.AddPOI(key, r, d, s3)
                            key = key + 1
                        Else
                            ' This branch handles the ';' form, for example "4,89;52,37;Cam B", and
                            ' lines with fewer than three comma fields.
                            s2 = s.Split(";"c)
                            If s2.Length >= 3 Then
                                ' A value that fails to parse throws and ends the whole import
                                ' with LoadError. Points added earlier stay in the collection.
                                r = Double.Parse(s2(0), nfi)
                                d = Double.Parse(s2(1), nfi)
                                For x = 2 To s2.Count - 1
                                    s3 &= s2(x)
                                    If x < s2.Count - 1 Then
                                        s3 &= ";"
                                    End If

                                Next
                                s3 = s3.Replace("""", "")
                                pois.AddPOI(key, r, d, s3)
                                key = key + 1

                            End If
                        End If

                    End If
                    s = sr.ReadLine

                    ' StreamReader reads ahead in buffers, so the base stream position, and with
                    ' it the progress, moves in buffer-sized jumps.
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

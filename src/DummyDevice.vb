' Navigation device that touches no hardware: Ping marks it connected, Start and Complete succeed,
' and CopyFiles waits one second per POI, then reports success.
Option Explicit On
Option Strict On

Public Class DummyDevice
    Inherits NavDevice


    Sub New()
        _brand = "Dummy"
    End Sub

    Overrides Sub Ping()
        _Connected = True
    End Sub

    Overrides Function Start() As Boolean
        Return True
    End Function

    Public Overrides Function CopyFiles(ByVal pois As POICollection) As Boolean
        Dim idx As Integer

        _resultCopyFiles = ""

        Try
            idx = 0
            For Each poi As POI In pois
                ' Blocks the calling thread, so copying n POIs takes about n seconds.
                System.Threading.Thread.Sleep(1000)
                idx += 1
            Next
        Catch ex As Exception
            _resultCopyFiles = ex.Message
        End Try

        Return True
    End Function

    Overrides Function Complete() As Boolean
        Return True
    End Function
End Class

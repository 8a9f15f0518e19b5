' Stand-in for the project's USB link to a Garmin unit. The real class drives Windows' Garmin USB
' driver, which these machines lack, so this plays a unit set by the environment variable
' DETECTOR_GARMIN_USB as "unit id;product id;software version;description", for example
' "3456789012;263;410;StreetPilot c340 Software Version 4.10". Unset, InitDevice returns False.
' It answers the product request (type &H14, id &HFE) with a product-data packet laid out as
' Garmin's USB protocol does: a 12-byte header (type at byte 0, id &HFF at byte 4, data size at
' byte 8), then product id, software version and the description closed by a zero byte.
Namespace Detector
    Public Class Garmin
        Private _setting As String()
        Private ReadOnly _packets As New Queue(Of Byte())

        Public ReadOnly Property UnitID() As UInt32
            Get
                Return UInt32.Parse(_setting(0))
            End Get
        End Property

        Public Function InitDevice() As Boolean
            Dim setting As String = Environment.GetEnvironmentVariable("DETECTOR_GARMIN_USB")
            If String.IsNullOrEmpty(setting) Then Return False
            _setting = setting.Split(New Char() {";"c}, 4)
            Return True
        End Function

        Public Sub SendPacket(ByVal packet As Byte())
            If packet(0) = &H14 AndAlso packet(4) = &HFE Then
                Dim description As Byte() = System.Text.Encoding.ASCII.GetBytes(_setting(3))
                Dim data As New List(Of Byte)
                data.AddRange(BitConverter.GetBytes(UInt16.Parse(_setting(1))))
                data.AddRange(BitConverter.GetBytes(Int16.Parse(_setting(2))))
                data.AddRange(description)
                data.Add(0)
                Dim reply(11 + data.Count) As Byte
                reply(0) = &H14
                reply(4) = &HFF
                BitConverter.GetBytes(data.Count).CopyTo(reply, 8)
                data.CopyTo(reply, 12)
                _packets.Enqueue(reply)
            End If
        End Sub

        Public Function GetPacket() As Byte()
            If _packets.Count = 0 Then Throw New IO.IOException("The unit sent no packet")
            Return _packets.Dequeue()
        End Function

        Public Sub CloseHandler()
            _packets.Clear()
        End Sub
    End Class
End Namespace

' A plain stand-in for the game's OutGauge output, not part of the program: it lets the program
' be started and fed where the game cannot run.

''' <summary>
''' Sends, for each number argument in turn, one 96-byte OutGauge datagram to 127.0.0.1:35555 with
''' that number as ShowLights and every other field zero. The argument "lost" sends a zero-byte
''' datagram.
''' </summary>
Class Program

    Private Const Host As String = "127.0.0.1"
    Private Const Port As UShort = 35555

    Public Shared Sub Main(args() As String)

        Dim LFS = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Dim LFSUDP As New IPEndPoint(IPAddress.Parse(Host), Port)

        For Each arg In args
            If arg = "lost" Then
                LFS.SendTo(New Byte() {}, LFSUDP)
            Else
                ' ShowLights sits at offset 44, in the host's byte order as OutGaugePack reads it
                Dim data(95) As Byte
                BitConverter.GetBytes(UInteger.Parse(arg)).CopyTo(data, 44)
                LFS.SendTo(data, LFSUDP)
            End If
        Next

    End Sub

End Class

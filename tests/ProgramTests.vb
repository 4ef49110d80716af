''' <summary>
''' Runs the built program as its users do, a separate process, and talks to it over UDP on
''' 127.0.0.1:35555. All tests are in this one class, so xunit runs them one after another.
''' </summary>
Public Class ProgramTests

    Private Shared ReadOnly OutGauge As New IPEndPoint(IPAddress.Loopback, 35555)
    Private Shared ReadOnly Patience As TimeSpan = TimeSpan.FromSeconds(60)

    ' One OutGauge datagram of the given length, every field zero but DashLights and ShowLights.
    Private Shared Function Packet(length As Integer, showLights As UInteger, Optional dashLights As UInteger = 0) As Byte()
        Dim data(length - 1) As Byte
        BitConverter.GetBytes(dashLights).CopyTo(data, 40)
        BitConverter.GetBytes(showLights).CopyTo(data, 44)
        Return data
    End Function

    Private Shared Function Start(lines As BlockingCollection(Of String)) As Process
        Dim program = Process.Start(New ProcessStartInfo("dotnet", IO.Path.Combine(AppContext.BaseDirectory, "ConsoleApplication2OutGauge.dll")) With {.RedirectStandardOutput = True})
        AddHandler program.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then lines.Add(e.Data)
        program.BeginOutputReadLine()
        Return program
    End Function

    ' Starts the program and runs the test once it listens. The program prints nothing when it
    ' starts listening: a 96-byte packet with DL_SHIFT in ShowLights is resent until its line appears.
    Private Shared Sub WhenListening(test As Action(Of Socket, BlockingCollection(Of String), Process))
        Dim lines As New BlockingCollection(Of String)
        Using sender As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp), program = Start(lines)
            Try
                Dim line As String = Nothing
                Dim deadline = DateTime.UtcNow + Patience
                Do
                    Assert.True(DateTime.UtcNow < deadline, "The program never answered.")
                    sender.SendTo(Packet(96, 1), OutGauge)
                Loop Until lines.TryTake(line, TimeSpan.FromSeconds(1))
                Assert.Equal("Shift-light on!", line)
                test(sender, lines, program)
            Finally
                program.Kill()
            End Try
        End Using
    End Sub

    ' The next line, after those of any packets resent by WhenListening.
    Private Shared Function Answer(lines As BlockingCollection(Of String), Optional resent As String = "Shift-light on!") As String
        Dim line As String = Nothing
        Do
            Assert.True(lines.TryTake(line, Patience), "The program printed no more lines.")
        Loop While line = resent
        Return line
    End Function

    <Fact>
    Public Sub ShiftLightFollowsBitZeroOfShowLights()
        WhenListening(Sub(sender, lines, program)
                          sender.SendTo(Packet(96, 0, dashLights:=1), OutGauge)
                          sender.SendTo(Packet(96, &HFFEUI), OutGauge)
                          sender.SendTo(Packet(92, 1), OutGauge)
                          Assert.Equal("Shift-light off!", Answer(lines))
                          Assert.Equal("Shift-light off!", Answer(lines))
                          Assert.Equal("Shift-light on!", Answer(lines, resent:=Nothing))
                      End Sub)
    End Sub

    <Fact>
    Public Sub ZeroByteDatagramEndsTheProgram()
        WhenListening(Sub(sender, lines, program)
                          sender.SendTo(New Byte() {}, OutGauge)
                          Assert.Equal("Lost connection to OutGauge", Answer(lines))
                          Assert.True(program.WaitForExit(Patience))
                      End Sub)
    End Sub

    <Fact>
    Public Sub PortHeldElsewherePrintsSocketErrorAndEnds()
        Dim lines As New BlockingCollection(Of String)
        Using holder As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp),
              second As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            holder.Bind(OutGauge)
            Dim message = Assert.Throws(Of SocketException)(Sub() second.Bind(OutGauge)).Message
            Using program = Start(lines)
                Assert.True(program.WaitForExit(Patience))
                program.WaitForExit()
                Assert.Equal({"Socket Error: " & message}, lines.ToArray())
            End Using
        End Using
    End Sub

End Class

Imports System.Net.Sockets
Imports System.Net
Imports System.Text

''' <summary>
''' Listens for OutGauge datagrams and prints the shift-light state of each one.
''' </summary>
Class Program

    ' OutGauge packet contants and types
    Private Const BufferSize As Integer = 1024
    Private Const Host As String = "127.0.0.1"
    ''' <summary>
    ''' Bind throws a SocketException if another socket already holds this port. Main then prints
    ''' the error and returns.
    ''' </summary>
    Private Const Port As UShort = 35555

    ''' <summary>
    ''' Read-only snapshot of one packet. Every property has a private setter and is filled once, in
    ''' the constructor.
    ''' </summary>
    Private Class OutGaugePack

        Private m_Time As TimeSpan
        Private m_Car As String
        Private m_Flags As OutGaugeFlags
        Private m_Gear As Int32
        Private m_SpareB As Int32
        Private m_Speed As Single
        Private m_RPM As Single
        Private m_Turbo As Single
        Private m_EngTemp As Single
        Private m_Fuel As Single
        Private m_OilPressure As Single
        Private m_OilTemp As Single
        Private m_DashLights As DashLightFlags
        Private m_ShowLights As DashLightFlags
        Private m_Throttle As Single
        Private m_Brake As Single
        Private m_Clutch As Single
        Private m_Display1 As String
        Private m_Display2 As String
        Private m_ID As Integer

        Public Property Time() As TimeSpan
            Get
                Return m_Time
            End Get
            Private Set(ByVal value As TimeSpan)
                m_Time = value
            End Set
        End Property

        Public Property Car() As String
            Get
                Return m_Car
            End Get
            Private Set(ByVal value As String)
                m_Car = value
            End Set
        End Property

        Public Property Flags() As OutGaugeFlags
            Get
                Return m_Flags
            End Get
            Private Set(ByVal value As OutGaugeFlags)
                m_Flags = value
            End Set
        End Property

        Public Property Gear() As Int32
            Get
                Return m_Gear
            End Get
            Private Set(ByVal value As Int32)
                m_Gear = value
            End Set
        End Property

        Public Property SpareB() As Int32
            Get
                Return m_SpareB
            End Get
            Private Set(ByVal value As Int32)
                m_SpareB = value
            End Set
        End Property

        Public Property Speed() As Single
            Get
                Return m_Speed
            End Get
            Private Set(ByVal value As Single)
                m_Speed = value
            End Set
        End Property

        Public Property RPM() As Single
            Get
                Return m_RPM
            End Get
            Private Set(ByVal value As Single)
                m_RPM = value
            End Set
        End Property

        Public Property Turbo() As Single
            Get
                Return m_Turbo
            End Get
            Private Set(ByVal value As Single)
                m_Turbo = value
            End Set
        End Property

        Public Property EngTemp() As Single
            Get
                Return m_EngTemp
            End Get
            Private Set(ByVal value As Single)
                m_EngTemp = value
            End Set
        End Property

        Public Property Fuel() As Single
            Get
                Return m_Fuel
            End Get
            Private Set(ByVal value As Single)
                m_Fuel = value
            End Set
        End Property

        Public Property OilPressure() As Single
            Get
                Return m_OilPressure
            End Get
            Private Set(ByVal value As Single)
                m_OilPressure = value
            End Set
        End Property

        Public Property OilTemp() As Single
            Get
                Return m_OilTemp
            End Get
            Private Set(ByVal value As Single)
                m_OilTemp = value
            End Set
        End Property

        Public Property DashLights() As DashLightFlags
            Get
                Return m_DashLights
            End Get
            Private Set(ByVal value As DashLightFlags)
                m_DashLights = value
            End Set
        End Property

        Public Property ShowLights() As DashLightFlags
            Get
                Return m_ShowLights
            End Get
            Private Set(ByVal value As DashLightFlags)
                m_ShowLights = value
            End Set
        End Property

        Public Property Throttle() As Single
            Get
                Return m_Throttle
            End Get
            Private Set(ByVal value As Single)
                m_Throttle = value
            End Set
        End Property

        Public Property Brake() As Single
            Get
                Return m_Brake
            End Get
            Private Set(ByVal value As Single)
                m_Brake = value
            End Set
        End Property

        Public Property Clutch() As Single
            Get
                Return m_Clutch
            End Get
            Private Set(ByVal value As Single)
                m_Clutch = value
            End Set
        End Property

        Public Property Display1() As String
            Get
                Return m_Display1
            End Get
            Private Set(ByVal value As String)
                m_Display1 = value
            End Set
        End Property

        Public Property Display2() As String
            Get
                Return m_Display2
            End Get
            Private Set(ByVal value As String)
                m_Display2 = value
            End Set
        End Property

        Public Property ID() As Integer
            Get
                Return m_ID
            End Get
            Private Set(ByVal value As Integer)
                m_ID = value
            End Set
        End Property

        ''' <summary>
        ''' Requires at least 92 bytes, because the last fixed field ends at offset 91. A shorter
        ''' array makes BitConverter or GetString throw. Multi-byte fields are read in the host's
        ''' byte order.
        ''' </summary>
        Public Sub New(data() As Byte)
            ' The value is in unsigned milliseconds, so 90000 becomes 00:01:30.
            Time = TimeSpan.FromMilliseconds(BitConverter.ToUInt32(data, 0))
            ' Four ASCII bytes with trailing null padding trimmed, so a three-letter name padded
            ' with one null yields three characters.
            Car = Encoding.ASCII.GetString(data, 4, 4).TrimEnd(vbNullChar)
            ' Two bytes are widened into the enum. Bits not named in OutGaugeFlags are kept in the
            ' value.
            Flags = BitConverter.ToUInt16(data, 8)
            ' This is a single unsigned byte, so Gear is always 0 to 255.
            Gear = data(10)
            SpareB = data(11)
            Speed = BitConverter.ToSingle(data, 12)
            RPM = BitConverter.ToSingle(data, 16)
            Turbo = BitConverter.ToSingle(data, 20)
            EngTemp = BitConverter.ToSingle(data, 24)
            Fuel = BitConverter.ToSingle(data, 28)
            OilPressure = BitConverter.ToSingle(data, 32)
            OilTemp = BitConverter.ToSingle(data, 36)
            ' DashLights and ShowLights share the bit layout of DashLightFlags.
            DashLights = BitConverter.ToUInt32(data, 40)
            ShowLights = BitConverter.ToUInt32(data, 44)
            Throttle = BitConverter.ToSingle(data, 48)
            Brake = BitConverter.ToSingle(data, 52)
            Clutch = BitConverter.ToSingle(data, 56)
            ' Each display is a fixed 16-byte field, at offsets 60 and 76. Null padding is trimmed
            ' as for Car.
            Display1 = Encoding.ASCII.GetString(data, 60, 16).TrimEnd(vbNullChar)
            Display2 = Encoding.ASCII.GetString(data, 76, 16).TrimEnd(vbNullChar)

            ' in older versions of OutGauge the ID is discarded by LFS
            If data.Length = 96 Then
                ' Only a packet of exactly 96 bytes carries the ID at offset 92. For any other
                ' length ID stays 0.
                ID = BitConverter.ToInt32(data, 92)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Flags enum, so members combine with Or and are tested with And.
    ''' </summary>
    <Flags()> _
    Private Enum OutGaugeFlags
        ''' <summary>
        ''' Only the three highest bits of the 16-bit field are named.
        ''' </summary>
        OG_TURBO = &H2000   ' show turbo gauge
        OG_KM = &H4000      ' if not set - user prefers MILES
        OG_BAR = &H8000     ' if not set - user prefers PSI
    End Enum

    <Flags()> _
    Private Enum DashLightFlags
        ''' <summary>
        ''' Bit 0, the only bit OutGaugePacketReceived tests.
        ''' </summary>
        DL_SHIFT = &H1          ' shift light
        DL_FULLBEAM = &H2       ' full beam
        DL_HANDBRAKE = &H4      ' handbrake
        DL_PITSPEED = &H8       ' pit speed
        DL_TC = &H10            ' TC active or switched off
        DL_SIGNAL_L = &H20      ' left turn signal
        DL_SIGNAL_R = &H40      ' right turn signal
        DL_SIGNAL_ANY = &H80    ' shared turn signal
        DL_OILWARN = &H100      ' oil pressure warning
        DL_BATTERY = &H200      ' battery warning
        DL_ABS = &H400          ' ABS active or switched off
        DL_SPARE = &H800
    End Enum

    ''' <summary>
    ''' Receive blocks until a datagram arrives. The loop ends on a zero-byte datagram, which is
    ''' reported as a lost connection. It also ends on a SocketException, which is raised when a
    ''' datagram is larger than the 1024-byte buffer.
    ''' </summary>
    Public Shared Sub Main()

        ' Open a socket to listen for LFS OutGauge data
        Dim LFS = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

        ' Create a buffer to store incoming data
        Dim buffer(BufferSize - 1) As Byte

        ' Try to connect to Live for Speed and receive data from OutGauge
        Try

            ' Create a new UDP end point on which to listen to OutGauge
            Dim LFSUDP As New IPEndPoint(IPAddress.Parse(Host), Port)

            ' Bind the socket to this end point to start listening
            LFS.Bind(LFSUDP)

            ' Loop infinitely to receive data from LFS
            While True

                ' Receive data from the socket
                Dim bytesReceived As Integer = LFS.Receive(buffer)

                ' Check if any data was actually received
                If bytesReceived > 0 Then

                    ' Create a data array with the actual data length
                    Dim data(bytesReceived - 1) As Byte

                    ' Copy the data in the array
                    System.Buffer.BlockCopy(buffer, 0, data, 0, bytesReceived)

                    ' Create a complete packet with the data
                    Dim packet As New OutGaugePack(data)

                    ' Handle the packet received
                    OutGaugePacketReceived(packet)

                Else

                    ' We lost connection to Live for Speed, inform the user
                    Console.WriteLine("Lost connection to OutGauge")

                    ' Stop attempting to receive data
                    Exit While

                End If

            End While

        Catch ex As SocketException

            ' Inform the user of the socket exception that occured
            Console.WriteLine("Socket Error: {0}", ex.Message)

        End Try

    End Sub

    ' Handle OutGauge packets received
    Private Shared Sub OutGaugePacketReceived(packet As OutGaugePack)

        ' Check if the shift light is on
        If (packet.ShowLights And DashLightFlags.DL_SHIFT) > 0 Then
            ' The And keeps only bit 0, so any nonzero result means the shift bit is set in
            ' ShowLights. DashLights is not consulted.
            Console.WriteLine("Shift-light on!")
        Else
            Console.WriteLine("Shift-light off!")
        End If

    End Sub

End Class

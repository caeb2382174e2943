' Sends and receives Art-Net style UDP packets on port &H1936 (6454). The constructor starts a
' background thread that listens on that port. Each datagram that does not come from
' LocalIPAddress is raised as DataArrival, which is wired to ArtRecieve. ArtRecieve checks the
' fixed header and then, by opcode, either raises DMX_Recieved or answers a poll through
' Send_ArtPollReply. Outgoing packets are built from the network, subnet, universe and port fields
' that the properties set, and are broadcast through the single UDP_Client until CloseSocket
' closes both sockets.
Option Compare Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ArtNet
    Implements IDisposable
    ''' <summary>
    ''' Created only in UDP_Listen and used only for receiving.
    ''' </summary>
    Dim UDP_Server As UdpClient
    ''' <summary>
    ''' Every outgoing packet goes through this one client, which is pointed at the destination
    ''' again on each send.
    ''' </summary>
    Dim UDP_Client As New UdpClient
    Dim RecieveThread As Threading.Thread

    ''' <summary>
    ''' Raised for socket failures. Because it is Private, only handlers inside this class can
    ''' receive it.
    ''' </summary>
    Private Event NetworkError(ByVal ErrorStr As String)
    ''' <summary>
    ''' Universe is the 16-bit value read from bytes 14 (low) and 15 (high). DMX is always a
    ''' 513-byte array, whatever length was received.
    ''' </summary>
    Public Event DMX_Recieved(ByVal Universe As Integer, ByVal DMX() As Byte)
    ''' <summary>
    ''' Raised on the receive thread, so ArtRecieve and any DMX_Recieved subscriber also run on that
    ''' background thread.
    ''' </summary>
    Private Event DataArrival(ByVal data() As Byte)

    Const OemUser As Short = &HFF
    Const ProtocolVersion As Short = 14
    Const DefaultPort As Short = &H1936
    ''' <summary>
    ''' Opcodes go into packets low byte first, so OpOutput &amp;H5000 becomes byte 8 = &amp;H00 and
    ''' byte 9 = &amp;H50.
    ''' </summary>
    Const OpPoll As Short = &H2000
    Const OpPollReply As Short = &H2100
    Const OpPollFpReply As Short = &H2200
    Const OpOutput As Short = &H5000
    Const OpAddress As Short = &H6000
    Const OpInput As Short = &H7000

    Const StyleNode As Short = 0
    Const StyleServer As Short = 1

    ''' <summary>
    ''' The port setters derive each output state from its port mode. Both values are copied into
    ''' the poll reply.
    ''' </summary>
    Private shrtPortMode1, shrtPortMode2, shrtPortMode3, shrtPortMode4 As Short
    Private shrtPortOutState1, shrtPortOutState2, shrtPortOutState3, shrtPortOutState4 As Short
    Private shrtArtNetNetwork, shrtArtNetSubnet As Short
    ''' <summary>
    ''' Indexed 0-3, one per port. SendDMX's Universe argument is an index into this array.
    ''' </summary>
    Private shrtArtNetUniverse(3) As Short

    Const MaxNumPorts As Short = 1
    Const MaxExNumPorts As Short = 32
    Const ShortNameLength As Short = 18
    Const LongNameLength As Short = 64
    Const PortNameLength As Short = 32
    Const MaxDataLength As Short = 511 'real limit is 512

    ''' <summary>
    ''' Copied to the start of every outgoing packet and compared byte by byte against every
    ''' received one.
    ''' </summary>
    Dim ArtNetHead() As Byte = {65, 114, 116, 45, 78, 101, 116, 0}
    ''' <summary>
    ''' Holds four address bytes followed by the port, low byte then high (&amp;H36, &amp;H19). It
    ''' is copied into the poll reply at offset 10 and at bytes 207-210.
    ''' </summary>
    Dim ArtAddr() As Byte = {127, 0, 0, 1, LoByte(DefaultPort), HiByte(DefaultPort)}
    Dim LocalIPAddress As String

    Dim ArtShortName As String = "FreeStyler"
    Dim ArtLongName As String = "Freestyler DMX controller"
    Dim ArtNodeReport As String = ""
    Dim ArtDetected As Boolean
    Public Structure NodeInfoStruct
        Public Name As String
        Public ShortName As String
        Public NodeReport As String
        Public NumberOfPorts As String
        Public IPAddress As String
    End Structure

    ''' <summary>
    ''' Mode &amp;H40 clears the output state, and &amp;H80 or &amp;HC0 sets it to &amp;H80. Any
    ''' other value leaves the previous output state as it was. The next three port properties
    ''' follow the same mapping.
    ''' </summary>
    Public Property SetPort1() As Short
        Get
            Return shrtPortMode1
        End Get
        Set(ByVal inShort As Short)
            shrtPortMode1 = inShort
            Select Case shrtPortMode1
                Case &H40
                    shrtPortOutState1 = 0
                Case &H80
                    shrtPortOutState1 = &H80
                Case &HC0
                    shrtPortOutState1 = &H80
            End Select
        End Set
    End Property
    Public Property SetPort2() As Short
        Get
            Return shrtPortMode2
        End Get
        Set(ByVal inShort As Short)
            shrtPortMode2 = inShort
            Select Case shrtPortMode2
                Case &H40
                    shrtPortOutState2 = 0
                Case &H80
                    shrtPortOutState2 = &H80
                Case &HC0
                    shrtPortOutState2 = &H80
            End Select
        End Set
    End Property
    Public Property SetPort3() As Short
        Get
            Return shrtPortMode3
        End Get
        Set(ByVal inShort As Short)
            shrtPortMode3 = inShort
            Select Case shrtPortMode3
                Case &H40
                    shrtPortOutState3 = 0
                Case &H80
                    shrtPortOutState3 = &H80
                Case &HC0
                    shrtPortOutState3 = &H80
            End Select
        End Set
    End Property
    Public Property SetPort4() As Short
        Get
            Return shrtPortMode4
        End Get
        Set(ByVal inShort As Short)
            shrtPortMode4 = inShort
            Select Case shrtPortMode4
                Case &H40
                    shrtPortOutState4 = 0
                Case &H80
                    shrtPortOutState4 = &H80
                Case &HC0
                    shrtPortOutState4 = &H80
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Written to byte 15 of DMX packets and byte 18 of the poll reply. A value outside 0-255 makes
    ''' the Byte cast throw when a packet is built.
    ''' </summary>
    Public Property SetNetwork() As Short
        Get
            Return shrtArtNetNetwork
        End Get
        Set(ByVal inShort As Short)
            shrtArtNetNetwork = inShort
        End Set
    End Property
    ''' <summary>
    ''' Combined with the port universe into one byte: subnet 2 and universe 3 give 2*16+3 = 35
    ''' (&amp;H23).
    ''' </summary>
    Public Property SetSubnet() As Short
        Get
            Return shrtArtNetSubnet
        End Get
        Set(ByVal inShort As Short)
            shrtArtNetSubnet = inShort
        End Set
    End Property
    Public Property SetUniverse1() As Short
        Get
            Return shrtArtNetUniverse(0)
        End Get
        Set(ByVal inShort As Short)
            shrtArtNetUniverse(0) = inShort
        End Set
    End Property
    Public Property SetUniverse2() As Short
        Get
            Return shrtArtNetUniverse(1)
        End Get
        Set(ByVal inShort As Short)
            shrtArtNetUniverse(1) = inShort
        End Set
    End Property
    Public Property SetUniverse3() As Short
        Get
            Return shrtArtNetUniverse(2)
        End Get
        Set(ByVal inShort As Short)
            shrtArtNetUniverse(2) = inShort
        End Set
    End Property
    Public Property SetUniverse4() As Short
        Get
            Return shrtArtNetUniverse(3)
        End Get
        Set(ByVal inShort As Short)
            shrtArtNetUniverse(3) = inShort
        End Set
    End Property
    ''' <summary>
    ''' Destination of every packet this class sends. The setter keeps at most 18 characters.
    ''' </summary>
    Public BroadcastAddress As String = "255.255.255.255"
    Public Property SetBroadcastAddr() As String
        Get
            Return BroadcastAddress
        End Get
        Set(ByVal inString As String)
            BroadcastAddress = Left(inString, 18)
        End Set
    End Property

    Public Property SetLocalIPAddr() As String
        Get
            Return LocalIPAddress
        End Get
        Set(ByVal value As String)
            LocalIPAddress = Left(value, 18)
            Dim AddressParts As String() = Split(value, ".", , CompareMethod.Text)
            If UBound(AddressParts) = 3 Then
                ArtAddr = {CByte(AddressParts(0)), CByte(AddressParts(1)), CByte(AddressParts(2)), CByte(AddressParts(3)), CByte(LoByte(DefaultPort)), CByte(HiByte(DefaultPort))}
            End If
        End Set
    End Property

    ''' <summary>
    ''' Universe is a 0-3 index into shrtArtNetUniverse, not a universe number. DataLength must be
    ''' 0-512; anything else returns without sending.
    ''' </summary>
    Public Sub SendDMX(ByVal Universe As Short, ByVal Data() As Byte, ByVal DataLength As Short)


        If DataLength > 512 Then Exit Sub
        If DataLength < 0 Then Exit Sub

        ' VB bounds are inclusive, so the packet is 18 header bytes plus DataLength. For example,
        ' 512 channels give 530 bytes.
        Dim PacketData(17 + DataLength) As Byte

        Buffer.BlockCopy(ArtNetHead, 0, PacketData, 0, ArtNetHead.Length)
        PacketData(8) = CType(LoByte(OpOutput), Byte)
        PacketData(9) = CType(HiByte(OpOutput), Byte)
        PacketData(10) = CType(&H0, Byte)
        PacketData(11) = CType(ProtocolVersion, Byte)
        PacketData(12) = CType(&H0, Byte)
        PacketData(13) = CType(&H0, Byte)
        PacketData(14) = CType(shrtArtNetSubnet * 16 + shrtArtNetUniverse(Universe), Byte)
        PacketData(15) = CType(shrtArtNetNetwork, Byte)
        ' The length is written high byte first, unlike the opcode: 512 gives byte 16 = &H02 and
        ' byte 17 = &H00.
        PacketData(16) = CType(HiByte(DataLength), Byte)
        PacketData(17) = CType(LoByte(DataLength), Byte)


        'data
        Try
            ' Throws if Data holds fewer than DataLength bytes. The catch then returns without
            ' sending anything.
            Buffer.BlockCopy(Data, 0, PacketData, 18, DataLength)
        Catch ex As Exception
            Debug.WriteLine("blockcopy failure! " + ex.Message)
            Exit Sub
        End Try

        UDP_Send(BroadcastAddress, DefaultPort, PacketData)
    End Sub

    ''' <summary>
    ''' Runs on the receive thread. A datagram shorter than the bytes read throws
    ''' IndexOutOfRangeException, which the outer Try swallows.
    ''' </summary>
    Private Sub ArtRecieve(ByVal Data() As Byte)

        Try
            For i As Short = 0 To ArtNetHead.Length - 1
                If Data(i) <> ArtNetHead(i) Then Exit Sub
            Next

            ArtDetected = True
            ' Little-endian read: bytes &H00, &H50 give &H5000, which is OpOutput.
            Dim ArtOpCode As Short = MakeInt16(Data(8), Data(9))

            Select Case ArtOpCode
                Case OpOutput
                    Dim inProto As Byte = Data(11)
                    If inProto <> ProtocolVersion Then Debug.WriteLine("Possible Version Conflict!")
                    Dim inUniverse As Short = MakeInt16(Data(14), Data(15))
                    ' The arguments are swapped because the length is stored high byte first:
                    ' bytes 16 = &H02 and 17 = &H00 give 512.
                    Dim inDMXSize As Short = MakeInt16(Data(17), Data(16))
                    Dim inDMXData(512) As Byte

                    ' Drops packets claiming more than 512 channels or more data than the datagram
                    ' actually holds.
                    If inDMXSize > 512 OrElse inDMXSize + 18 > Data.Length Then Exit Sub

                    For index As Short = 0 To inDMXSize
                        inDMXData(index) = Data(index + 17)
                    Next

                    RaiseEvent DMX_Recieved(inUniverse, inDMXData)

                Case OpPoll
                    ' The reply is broadcast to BroadcastAddress, not sent back to the poller.
                    Send_ArtPollReply()
                    Debug.WriteLine("Recieved Poll, Sent Reply")
                Case OpPollReply
                    Debug.WriteLine("Recieved Art Poll Reply")
                Case Else
                    Debug.WriteLine("Unknown/NYI OpCode: " & ArtOpCode)
            End Select

        Catch ex As Exception
            Debug.WriteLine(ex.ToString)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Builds a 14-byte poll: the header, the opcode at 8-9, the protocol version as bytes 10 = 0
    ''' and 11 = 14, and two zero bytes.
    ''' </summary>
    Private Sub Send_ArtPoll()
        Dim ArtPoll(13) As Byte
        Buffer.BlockCopy(ArtNetHead, 0, ArtPoll, 0, ArtNetHead.Length)
        ArtPoll(8) = CType(LoByte(OpPoll), Byte)
        ArtPoll(9) = CType(HiByte(OpPoll), Byte)
        ArtPoll(10) = CType(&H0, Byte)
        ArtPoll(11) = CType(ProtocolVersion, Byte)
        ArtPoll(12) = CType(&H0, Byte)
        ArtPoll(13) = CType(&H0, Byte)
        UDP_Send(BroadcastAddress, DefaultPort, ArtPoll)
    End Sub

    ''' <summary>
    ''' Builds a 240-byte reply. It holds the address and port at 10-15, names at 26, 44 and 108,
    ''' port modes at 174-177, output states at 182-185 and universes at 190-193. Each name
    ''' character is written as one byte through Asc.
    ''' </summary>
    Private Sub Send_ArtPollReply()
        Dim ArtReply(239) As Byte
        Buffer.BlockCopy(ArtNetHead, 0, ArtReply, 0, ArtNetHead.Length)
        ArtReply(8) = CType(LoByte(OpPollReply), Byte)
        ArtReply(9) = CType(HiByte(OpPollReply), Byte)
        Buffer.BlockCopy(ArtAddr, 0, ArtReply, 10, ArtAddr.Length)
        ArtReply(16) = CType(&H0, Byte)
        ArtReply(17) = CType(MaxNumPorts, Byte)



        'types:
        'OEMUser = 0x00FF

        'Version:
        ArtReply(18) = CType(shrtArtNetNetwork, Byte)
        ArtReply(19) = CType(shrtArtNetSubnet, Byte)

        'OEM
        ArtReply(20) = CType(HiByte(OemUser), Byte)
        ArtReply(21) = CType(LoByte(OemUser), Byte)

        'uptime
        ArtReply(22) = CType(&H0, Byte)
        ArtReply(23) = CType(&H0, Byte)
        ArtReply(24) = CType(&H0, Byte)
        ArtReply(25) = CType(&H0, Byte)

        Dim ID As Byte
        ' ID is a Byte, which is enough because the name limits keep every index below 256. An
        ' 18-character short name ends at 43, just before the long name at 44.
        For ID = 26 To 26 + ArtShortName.Length - 1
            ArtReply(ID) = CType(Asc(ArtShortName.ToCharArray(ID - 26, 1)), Byte)
        Next

        For ID = 44 To 44 + ArtLongName.Length - 1
            ArtReply(ID) = CType(Asc(ArtLongName.ToCharArray(ID - 44, 1)), Byte)
        Next

        ' ArtNodeReport is empty, so this loop does not run.
        For ID = 108 To 108 + ArtNodeReport.Length - 1
            ArtReply(ID) = CType(Asc(ArtNodeReport.ToCharArray(ID - 108, 1)), Byte)
        Next

        ArtReply(172) = CType(&H0, Byte)
        ArtReply(173) = CType(4, Byte) 'port # hi
        ArtReply(174) = CType(shrtPortMode1, Byte)
        ArtReply(175) = CType(shrtPortMode2, Byte)
        ArtReply(176) = CType(shrtPortMode3, Byte)
        ArtReply(177) = CType(shrtPortMode4, Byte)
        ArtReply(178) = CType(&H8, Byte)
        ArtReply(179) = CType(&H8, Byte)
        ArtReply(180) = CType(&H8, Byte)
        ArtReply(181) = CType(&H8, Byte)
        ArtReply(182) = CType(shrtPortOutState1, Byte)
        ArtReply(183) = CType(shrtPortOutState2, Byte)
        ArtReply(184) = CType(shrtPortOutState3, Byte)
        ArtReply(185) = CType(shrtPortOutState4, Byte)
        ArtReply(186) = CType(&H1, Byte)
        ArtReply(187) = CType(&H2, Byte)
        ArtReply(188) = CType(&H3, Byte)
        ArtReply(189) = CType(&H4, Byte)
        ArtReply(190) = CType(shrtArtNetUniverse(0), Byte)
        ArtReply(191) = CType(shrtArtNetUniverse(1), Byte)
        ArtReply(192) = CType(shrtArtNetUniverse(2), Byte)
        ArtReply(193) = CType(shrtArtNetUniverse(3), Byte)

        'filler
        ArtReply(194) = CType(&H0, Byte)
        ArtReply(195) = CType(&H0, Byte)
        ArtReply(196) = CType(&H0, Byte)

        For ID = 197 To 199
            ArtReply(ID) = CType(&H0, Byte)
        Next


        ArtReply(200) = CType(&H0, Byte) 'status?
        ArtReply(201) = CType(&H0, Byte) 'ESTA code
        ArtReply(202) = CType(&H0, Byte)
        ArtReply(203) = CType(&H0, Byte)
        ArtReply(204) = CType(&H0, Byte)
        ArtReply(205) = CType(&H0, Byte)
        ArtReply(206) = CType(&H0, Byte)
        ArtReply(207) = ArtAddr(0)
        ArtReply(208) = ArtAddr(1)
        ArtReply(209) = ArtAddr(2)
        ArtReply(210) = ArtAddr(3)
        ArtReply(211) = CType(&H0, Byte)
        ArtReply(212) = CType(&H8, Byte) 'style code

        For ID = 213 To 239
            ArtReply(ID) = ID
        Next

        ArtReply(239) = CType(&HFF, Byte)

        UDP_Send(BroadcastAddress, DefaultPort, ArtReply)
    End Sub


    ''' <summary>
    ''' Binds UDP_Server to Port and starts the receive loop on a background thread, which does not
    ''' keep the process alive. If binding fails, NetworkError is raised and no thread starts.
    ''' </summary>
    Private Function UDP_Listen(ByVal Port As Integer) As Boolean

        Try
            UDP_Server = New UdpClient(Port)
            RecieveThread = New Thread(AddressOf UDP_Recieve)
            RecieveThread.IsBackground = True
            RecieveThread.Start()

        Catch ex As Exception
            RaiseEvent NetworkError(ex.ToString)

        End Try

    End Function

    Private Sub UDP_Send(ByVal Host As String, ByVal Port As Integer, ByVal Data() As Byte)
        Try
            ' Connect only sets the default remote endpoint for the client. Calling it before each
            ' send retargets the shared client to Host.
            UDP_Client.Connect(Host, Port)
            UDP_Client.Send(Data, Data.Length)
        Catch ex As Exception
            RaiseEvent NetworkError(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Receive blocks until a datagram arrives and fills Remote with its sender. DataArrival is
    ''' raised synchronously, so handling finishes before the next Receive. Exceptions raise
    ''' NetworkError and the loop continues.
    ''' </summary>
    Private Sub UDP_Recieve()

        While UDP_Server.Client IsNot Nothing
            Try
                Dim Remote As New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, 0)
                Dim data() As Byte = UDP_Server.Receive(Remote)

                ' Drops datagrams whose sender equals the configured local address. When
                ' LocalIPAddress was never set, nothing matches and every datagram passes.
                If LocalIPAddress <> Remote.Address.ToString Then
                    RaiseEvent DataArrival(data)
                End If
                Thread.Sleep(0)
            Catch ex As Exception
                RaiseEvent NetworkError(ex.ToString)
            End Try
        End While

    End Sub

    ''' <summary>
    ''' If the listener was never created, UDP_Server.Close throws. The catch reports it, and the
    ''' thread step is skipped.
    ''' </summary>
    Public Sub CloseSocket() Implements IDisposable.Dispose

        Try
            ' Closing makes a blocked Receive return with an exception, and the receive loop ends
            ' once the socket is closed. Abort is not supported on .NET and throws, which is caught.
            UDP_Client.Close()
            UDP_Server.Close()
            RecieveThread.Abort()

        Catch ex As Exception
            RaiseEvent NetworkError(ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Integer division by 256 keeps the upper byte: &amp;H1936 gives &amp;H19. There is no
    ''' declared return type, so callers convert the result.
    ''' </summary>
    Private Function HiByte(ByVal wParam As Integer)
        HiByte = (wParam \ &H100) And &HFF&

    End Function

    ''' <summary>
    ''' Masks off the upper bits: &amp;H1936 gives &amp;H36.
    ''' </summary>
    Private Function LoByte(ByVal wParam As Integer)
        LoByte = wParam And &HFF&
    End Function

    ''' <summary>
    ''' Swaps the two bytes of a 16-bit value: &amp;H1234 gives &amp;H3412.
    ''' </summary>
    Private Function End16(ByVal iNum As Short) As Short
        End16 = (iNum And &HFF) * 256.0
        End16 = End16 Or ((iNum And -256) / 256.0)
        End16 = End16 - IIf(End16 > 32767, &H10000, 0)
    End Function

    ''' <summary>
    ''' Builds a value from a little-endian pair: lsb &amp;H00 and msb &amp;H50 give &amp;H5000.
    ''' </summary>
    Private Function MakeInt16(ByVal lsb As Byte, ByVal msb As Byte) As Short
        Dim shrt As Short = msb
        shrt = shrt << 8
        shrt += lsb
        Return shrt
    End Function
    ''' <summary>
    ''' Default universes are 1-4 for ports 1-4. The handler is attached before the listener starts,
    ''' so no datagram can arrive unhandled.
    ''' </summary>
    Public Sub New()
        'Load Defaults
        shrtArtNetUniverse(0) = 1
        shrtArtNetUniverse(1) = 2
        shrtArtNetUniverse(2) = 3
        shrtArtNetUniverse(3) = 4

        ' DataArrivalEventHandler is the delegate type VB generates for the DataArrival event.
        AddHandler DataArrival, New DataArrivalEventHandler(AddressOf ArtRecieve)
        UDP_Listen(DefaultPort)
    End Sub


    ''' <summary>
    ''' Becomes True once any datagram with the correct header arrives from another address, and is
    ''' never reset.
    ''' </summary>
    Public ReadOnly Property Detected() As Boolean
        Get
            Return ArtDetected
        End Get
    End Property
    Public Property ShortName() As String
        Get
            Return ArtShortName
        End Get
        Set(ByVal Value As String)
            ' Eighteen characters fit reply bytes 26-43.
            ArtShortName = Left(Value, ShortNameLength)

        End Set
    End Property

    Public Property LongName() As String
        Get
            Return ArtLongName
        End Get
        Set(ByVal Value As String)
            ' Sixty-four characters fit reply bytes 44-107.
            ArtLongName = Left(Value, LongNameLength)
        End Set
    End Property
End Class

' The tests share one node, as only one ArtNet in a process can bind port 6454, and xunit runs
' the tests of one class one after another. Other devices are UdpClient sockets on 127.0.0.2.
Public Class ArtNetTests
    ''' <summary>
    ''' Datagrams from this address reach the node from an address other than its local IP, unless a
    ''' test sets SetLocalIPAddr to it.
    ''' </summary>
    Const Device As String = "127.0.0.2"
    ''' <summary>
    ''' Filled by the node's DMX_Recieved handler, read one event at a time by NextHeard and emptied
    ''' by ForgetHeard.
    ''' </summary>
    Shared ReadOnly Heard As New BlockingCollection(Of (Universe As Integer, DMX As Byte()))
    ''' <summary>
    ''' Not ReadOnly, because CloseSocket_ReleasesThePortForANewNode replaces it.
    ''' </summary>
    Shared Node As ArtNet = StartNode()
    ''' <summary>
    ''' Read once, when the class is set up, before any test has sent anything, so the check holds
    ''' whatever order the tests run in.
    ''' </summary>
    Shared ReadOnly DetectedAtStart As Boolean = Node.Detected

    Shared Function StartNode() As ArtNet
        Dim created As New ArtNet
        created.SetBroadcastAddr = "127.0.0.1"
        AddHandler created.DMX_Recieved, Sub(universe, dmx) Heard.Add((universe, dmx))
        Return created
    End Function

    Shared Function ArtNetPacket(opCodeHi As Byte, size As Integer) As Byte()
        ' Bytes 0-7 hold "Art-Net" and a zero terminator; byte 8, the opcode low byte, stays 0,
        ' and byte 11 is protocol version 14.
        Dim packet(size - 1) As Byte
        Encoding.ASCII.GetBytes("Art-Net").CopyTo(packet, 0)
        packet(9) = opCodeHi
        packet(11) = 14
        Return packet
    End Function

    ' An ArtDmx datagram as another device sends it, claiming length levels.
    Shared Function ArtDmx(subUni As Byte, net As Byte, length As Integer, ParamArray levels As Byte()) As Byte()
        ' Bytes 12-13 stay zero; 16-17 carry the claimed length big-endian, e.g. 513 gives 2 and
        ' 1, and it may differ from levels.Length.
        Dim packet = ArtNetPacket(&H50, 18 + levels.Length)
        packet(14) = subUni
        packet(15) = net
        packet(16) = CByte(length >> 8)
        packet(17) = CByte(length And &HFF)
        levels.CopyTo(packet, 18)
        Return packet
    End Function

    Shared Sub SendFromDevice(packet As Byte())
        ' Port 0 takes any free port, and the source address is the device address.
        Using client As New UdpClient(New IPEndPoint(IPAddress.Parse(Device), 0))
            client.Send(packet, packet.Length, "127.0.0.1", 6454)
        End Using
    End Sub

    Shared Function NextHeard() As (Universe As Integer, DMX As Byte())
        Dim item As (Universe As Integer, DMX As Byte()) = Nothing
        ' Waits up to 5 seconds for an event, then fails the test.
        Assert.True(Heard.TryTake(item, 5000), "DMX_Recieved was not raised")
        Return item
    End Function

    Shared Sub ForgetHeard()
        Dim item As (Universe As Integer, DMX As Byte()) = Nothing
        While Heard.TryTake(item)
        End While
    End Sub

    ' The node holds port 6454, so what it sends there is read through a raw socket (needs root):
    ' the payload of the first datagram to 127.0.0.1:6454 with the given opcode high byte.
    Shared Function Capture(opCodeHi As Byte, send As Action) As Byte()
        ' A raw UDP socket sees each datagram with its IPv4 header, which is why the offsets below
        ' are computed.
        Using raw As New Socket(AddressFamily.InterNetwork, SocketType.Raw, ProtocolType.Udp)
            raw.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            raw.ReceiveTimeout = 5000
            send()
            Dim buffer(65535) As Byte
            Do
                Dim received = raw.Receive(buffer)
                ' The header length is the low nibble of the first byte times 4, e.g. &H45 gives
                ' 20.
                Dim udp = (buffer(0) And &HF) * 4
                ' The UDP destination port &H1936 is 6454; udp + 17 is payload byte 9, the opcode
                ' high byte.
                If buffer(udp + 2) = &H19 AndAlso buffer(udp + 3) = &H36 AndAlso buffer(udp + 17) = opCodeHi Then
                    ' Other datagrams are skipped; if none matches, Receive times out after 5
                    ' seconds and the test fails.
                    Return buffer.Skip(udp + 8).Take(received - udp - 8).ToArray()
                End If
            Loop
        End Using
    End Function

    <Fact>
    Sub SendDMX_PutsArtDmxOnTheWire_AndSendsNothingForBadLengths()
        ' Differs from every sender here, so all datagrams, the node's own included, raise the
        ' event.
        Node.SetLocalIPAddr = "127.1.2.3"
        ForgetHeard()
        Node.SetNetwork = 1
        Node.SetSubnet = 2
        Node.SetUniverse2 = 3
        ' 258 levels: 0 to 255, then 0 and 1.
        Dim levels = Enumerable.Range(0, 258).Select(Function(i) CByte(i Mod 256)).ToArray()
        Dim packet = Capture(&H50, Sub()
                                       ' Capture returns the first ArtDmx, so matching the last
                                       ' call shows that these three bad lengths send nothing.
                                       Node.SendDMX(1, New Byte(599) {}, 513)
                                       Node.SendDMX(1, New Byte(599) {}, -1)
                                       Node.SendDMX(1, New Byte(9) {}, 11)
                                       Node.SendDMX(1, levels, 258)
                                   End Sub)
        ' SubUni &H23 is subnet 2 and universe 3, with Net 1; SendDMX port 1 uses SetUniverse2.
        Assert.Equal(ArtDmx(&H23, 1, 258, levels), packet)
        ' The node hears it back: waiting for that leaves no event for the next test.
        NextHeard()
    End Sub

    <Fact>
    Sub ArtPoll_GetsPollReplyWithTheNodeSettings()
        Node.SetLocalIPAddr = "127.1.2.3"
        Node.SetNetwork = 5
        Node.SetSubnet = 6
        Node.ShortName = "Short name cut at 18"
        Node.LongName = New String("L"c, 60) & "ong name"
        ' SetPort1 is set twice, and the reply shows the later value, &H40.
        Node.SetPort1 = &H80
        Node.SetPort1 = &H40
        Node.SetPort2 = &H80
        Node.SetPort3 = &HC0
        Node.SetPort4 = &H80
        Node.SetPort4 = &H20
        Node.SetUniverse1 = 11
        Node.SetUniverse2 = 12
        Node.SetUniverse3 = 13
        Node.SetUniverse4 = 14
        Dim reply = Capture(&H21, Sub() SendFromDevice(ArtNetPacket(&H20, 14)))
        Assert.Equal(240, reply.Length)
        ' Bytes 14-15 hold port 6454 low byte first.
        Assert.Equal(New Byte() {127, 1, 2, 3, &H36, &H19}, reply.Skip(10).Take(6))
        Assert.Equal(New Byte() {127, 1, 2, 3}, reply.Skip(207).Take(4))
        Assert.Equal(New Byte() {5, 6}, reply.Skip(18).Take(2))
        ' The 20-character name fills the 18-byte field with no terminator.
        Assert.Equal("Short name cut at ", Encoding.ASCII.GetString(reply, 26, 18))
        ' 68 characters are cut to 64, and byte 108 after the field is 0.
        Assert.Equal(New String("L"c, 60) & "ong ", Encoding.ASCII.GetString(reply, 44, 64))
        Assert.Equal(0, reply(108))
        ' Bytes 174-177 are the port types, 182-185 the output status, and 190-193 the universes.
        Assert.Equal(New Byte() {&H40, &H80, &HC0, &H20}, reply.Skip(174).Take(4))
        Assert.Equal(New Byte() {0, &H80, &H80, &H80}, reply.Skip(182).Take(4))
        Assert.Equal(New Byte() {11, 12, 13, 14}, reply.Skip(190).Take(4))
    End Sub

    <Fact>
    Sub ArtDmxFromAnotherDevice_RaisesDMX_Recieved_AndBadDatagramsRaiseNothing()
        Node.SetLocalIPAddr = "127.1.2.3"
        ForgetHeard()
        ' Claims 513 levels.
        SendFromDevice(ArtDmx(1, 0, 513, New Byte(512) {}))
        ' Claims 10 levels but carries 5.
        SendFromDevice(ArtDmx(1, 0, 10, 1, 2, 3, 4, 5))
        Dim noHeader = ArtDmx(1, 0, 3, 1, 2, 3)
        ' Breaks the "Art-Net" header.
        noHeader(3) = 0
        SendFromDevice(noHeader)
        SendFromDevice(ArtDmx(&H23, 1, 3, 7, 8, 9))
        ' The first event is from the valid datagram, so the three before it raised nothing.
        Dim heardBack = NextHeard()
        ' 1 * 256 + &H23 = &H123.
        Assert.Equal(&H123, heardBack.Universe)
        ' The array is always 513 long, with level 1 at index 1.
        Assert.Equal(513, heardBack.DMX.Length)
        Assert.Equal(New Byte() {7, 8, 9}, heardBack.DMX.Skip(1).Take(3))

        ' The node hears its own SendDMX, as network*256 + subnet*16 + the port's universe.
        Node.SetNetwork = 0
        Node.SetSubnet = 2
        Node.SetUniverse1 = 1
        Node.SendDMX(0, {10, 20, 30}, 3)
        ' 0 * 256 + 2 * 16 + 1 = &H21.
        Assert.Equal(&H21, NextHeard().Universe)
    End Sub

    <Fact>
    Sub Detected_IsFalseUntilArtNetArrives()
        Assert.False(DetectedAtStart)
        Node.SetLocalIPAddr = "127.1.2.3"
        ForgetHeard()
        SendFromDevice(ArtDmx(1, 0, 1, 1))
        NextHeard()
        Assert.True(Node.Detected)
    End Sub

    <Fact>
    Sub OwnDatagrams_RaiseNothing()
        ' The device's datagrams now come from the node's own address.
        Node.SetLocalIPAddr = Device
        ForgetHeard()
        SendFromDevice(ArtDmx(1, 0, 1, 1))
        Node.SendDMX(0, {2}, 1)
        ' The first event carries level 2 from SendDMX, so the device's level 1 raised nothing.
        Assert.Equal(2, NextHeard().DMX(1))
    End Sub

    <Fact>
    Sub CloseSocket_ReleasesThePortForANewNode()
        Node.CloseSocket()
        ' Binding port 6454 throws if the old node still holds it; Using frees it at once.
        Using rebound As New UdpClient(6454)
        End Using
        ' The other tests go on with a new node.
        Node = StartNode()
    End Sub
End Class

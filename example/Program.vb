' Sends two ports of DMX to 127.0.0.1 and prints what the node hears back.
Module Program
    Sub Main()
        Dim node As New ArtNet
        node.SetBroadcastAddr = "127.0.0.1"
        node.ShortName = "Example node"
        node.SetSubnet = 1
        ' Skip(1) drops element 0 of the received array, so the four values printed are the first
        ' four levels sent.
        AddHandler node.DMX_Recieved, Sub(universe, dmx) Console.WriteLine("Received universe " & universe & ": " & String.Join(" ", dmx.Skip(1).Take(4)))

        Console.WriteLine("Sending port 0: 255 128 64")
        node.SendDMX(0, {255, 128, 64}, 3)
        Console.WriteLine("Sending port 1: 10 20 30 40")
        node.SendDMX(1, {10, 20, 30, 40}, 4)
        ' The pause gives the node time to hear its own two datagrams back before Detected is
        ' read.
        Thread.Sleep(500)
        Console.WriteLine("Detected: " & node.Detected)
        ' Closing frees port 6454 for another ArtNet.
        node.CloseSocket()
    End Sub
End Module

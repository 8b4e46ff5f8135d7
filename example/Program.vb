' Uses the library as a program does: counts the boards, reads the first serial number, connects,
' then switches each named relay of an 8- or 4-channel board on and off again.
' Arguments: the board type (8 or 4), then the relays, for example: 8 1 3
Module Program
    Function Main(Args As String()) As Integer
        Dim Board As New FT245RLRelayControl()
        Console.WriteLine("Boards connected: " & Board.GetNoOfDeviceConnected())
        Console.WriteLine("First serial number: " & Board.GetDeviceSerialNo())
        If Board.ConnectDevice() = 0 Then
            Console.WriteLine("Could not connect to the board.")
            Return 1
        End If
        Console.WriteLine("Connected.")
        For Each Relay In Args.Skip(1)
            For Each State In {"ON", "OFF"}
                Dim Name = "Relay" & Relay & State & "_" & Args(0) & "Ch"
                Console.WriteLine(Name & ": " & CallByName(Board, Name, CallType.Method))
            Next
        Next
        Return 0
    End Function
End Module

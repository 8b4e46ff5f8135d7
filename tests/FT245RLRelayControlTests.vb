' Runs the library against the stand-in driver in stubs/. Each test plugs in boards of its own,
' since a connected board stays open and FT_Handle is shared for the whole process.
Public Class FT245RLRelayControlTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test writes to a trace file of its own.
    ''' </summary>
    Private ReadOnly TraceFile As String = Path.GetTempFileName()

    Private Sub Plug(Serials As String)
        ' The comma-separated serial numbers decide which boards the calls below see:
        ' CountsTheBoards expects 2 for "C1,C2" and 0 for "".
        Environment.SetEnvironmentVariable("FT245R_BOARDS", Serials)
        Environment.SetEnvironmentVariable("FT245R_TRACE", TraceFile)
        ' Emptying the trace here means Traced returns only the calls made since this Plug.
        File.WriteAllText(TraceFile, "")
    End Sub

    Private Function Traced() As String()
        Return File.ReadAllLines(TraceFile)
    End Function

    Private Function Connected(Serial As String) As FT245RLRelayControl
        Plug(Serial)
        Dim Board As New FT245RLRelayControl()
        Assert.Equal(1, Board.ConnectDevice())
        ' The trace is cleared after connecting, so a test's assertions see only the calls it
        ' makes itself.
        File.WriteAllText(TraceFile, "")
        Return Board
    End Function

    <Fact>
    Public Sub CountsTheBoards()
        Plug("C1,C2")
        Assert.Equal(2, New FT245RLRelayControl().GetNoOfDeviceConnected())
        Plug("")
        Assert.Equal(0, New FT245RLRelayControl().GetNoOfDeviceConnected())
    End Sub

    <Fact>
    Public Sub ReadsTheFirstSerialNumber()
        Plug("S1,S2")
        Assert.Equal("S1", New FT245RLRelayControl().GetDeviceSerialNo())
        Plug("")
        Assert.Equal("0", New FT245RLRelayControl().GetDeviceSerialNo())
    End Sub

    <Fact>
    Public Sub ConnectOpensAndSetsUpTheBoard()
        Plug("K1")
        Assert.Equal(1, New FT245RLRelayControl().ConnectDevice())
        Assert.Equal({"K1 open", "K1 reset", "K1 purge 3", "K1 baud 115200", "K1 data 8 stop 0 parity 0",
                      "K1 flow 256", "K1 rts", "K1 dtr", "K1 bitmode 255 4"}, Traced())
    End Sub

    <Fact>
    Public Sub ConnectFailsWithNoBoardOrWhenItIsOpen()
        Plug("")
        Assert.Equal(0, New FT245RLRelayControl().ConnectDevice())
        Connected("K2")
        ' The "Failed to open device." branch: with no display, MsgBox throws and the Catch returns 0.
        Assert.Equal(0, New FT245RLRelayControl().ConnectDevice())
        ' Connected emptied the trace, and the failed second connect adds nothing to it.
        Assert.Empty(Traced())
        ' A step after the open fails: the board is closed again, so the next connect opens it.
        Plug("K3")
        Environment.SetEnvironmentVariable("FT245R_FAIL", "FT_SetBaudRate")
        Assert.Equal(0, New FT245RLRelayControl().ConnectDevice())
        ' Environment variables hold for the whole process, so FT245R_FAIL is cleared before the
        ' next connect and before other tests run.
        Environment.SetEnvironmentVariable("FT245R_FAIL", Nothing)
        Assert.Equal(1, New FT245RLRelayControl().ConnectDevice())
    End Sub

    <Fact>
    Public Sub SetsTheBaudRate()
        Dim Board = Connected("B1")
        Assert.Equal(1, Board.SetBaudrate(9600))
        ' Zero is traced as 115200, so a rate of 0 falls back to that default.
        Assert.Equal(1, Board.SetBaudrate(0))
        Assert.Equal({"B1 baud 9600", "B1 baud 115200"}, Traced())
    End Sub

    <Fact>
    Public Sub ResetsTheBoard()
        Dim Board = Connected("R1")
        Assert.Equal(1, Board.ResetDevice())
        Assert.Equal({"R1 reset"}, Traced())
    End Sub

    ' Switches each relay on in turn, then off in turn; the others keep their state.
    Private Sub SwitchesRelays(Serial As String, Channels As Integer, Bits As Integer())
        Dim Board = Connected(Serial)
        Dim Expected As New List(Of String)
        ' Pins keeps the expected pin byte: ON sets the relay's bit and OFF clears it. On a
        ' 4-channel board, the pins read 00000010 after relay 1 is on, 10101010 after all four are
        ' on, and 00000000 at the end.
        Dim Pins = 0
        For Each State In {"ON", "OFF"}
            For Relay = 1 To Channels
                Pins = If(State = "ON", Pins Or Bits(Relay - 1), Pins And Not Bits(Relay - 1))
                Assert.Equal(1, CallByName(Board, "Relay" & Relay & State & "_" & Channels & "Ch", CallType.Method))
                ' The trace shows the pins as 8 binary digits, so Pins is padded with leading
                ' zeros to match.
                Expected.Add(Serial & " pins " & Convert.ToString(Pins, 2).PadLeft(8, "0"c))
            Next
        Next
        Assert.Equal(Expected, Traced())
    End Sub

    <Fact>
    Public Sub SwitchesTheRelaysOfAn8ChannelBoard()
        SwitchesRelays("E1", 8, {1, 2, 4, 8, 16, 32, 64, 128})
    End Sub

    <Fact>
    Public Sub SwitchesTheRelaysOfA4ChannelBoard()
        ' The 4-channel board uses bits 1, 3, 5 and 7 (values 2, 8, 32 and 128), not the low four
        ' bits.
        SwitchesRelays("F1", 4, {2, 8, 32, 128})
    End Sub

    <Fact>
    Public Sub CallsFailOnceTheBoardIsUnplugged()
        Dim Board = Connected("U1")
        ' Plug("") removes the board while its handle is still held, so each later call returns 0.
        Plug("")
        Assert.Equal(0, Board.GetNoOfDeviceConnected())
        Assert.Equal(0, Board.SetBaudrate(9600))
        Assert.Equal(0, Board.ResetDevice())
        Assert.Equal(0, Board.Relay1ON_8Ch())
        Assert.Equal(0, Board.Relay1ON_4Ch())
    End Sub
End Class

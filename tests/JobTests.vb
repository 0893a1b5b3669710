Imports System.Drawing.Design

' One test a job, each through ABCom on a shown form against the stand-in PLC.
Public Class JobTests

    ''' <summary>
    ''' The size asked for is ignored: SizeRes with 200 by 100 still leaves the control at 40 by 37,
    ''' and it loads hidden even on a shown form.
    ''' </summary>
    <Fact>
    Public Sub LoadsHiddenAtItsFixedSizeWithItsBitmaps()
        Using b As New Bench(Open:=False)
            Assert.False(b.Com.Visible)
            b.Com.SizeRes(200, 100)
            Assert.Equal(New Size(40, 37), b.Com.Size)
            Assert.NotNull(b.Com.BackgroundImage)
            Dim Toolbox As ToolboxBitmapAttribute = CType(ComponentModel.TypeDescriptor.GetAttributes(GetType(ABCom))(GetType(ToolboxBitmapAttribute)), ToolboxBitmapAttribute)
            Assert.NotNull(Toolbox.GetImage(GetType(ABCom)))
        End Using
    End Sub

    <Fact>
    Public Sub SetsTheLinkAndOpensItOnce()
        ' The port is left closed so that each link setting can be changed and read back before
        ' PortOpen is set.
        Using b As New Bench("COM2", Open:=False)
            b.Com.CommBaudRate = 19200
            b.Com.CommDataBits = 7
            b.Com.CommParity = IO.Ports.Parity.Even
            b.Com.CommStopBits = IO.Ports.StopBits.Two
            b.Com.CommHandshaking = IO.Ports.Handshake.RequestToSend
            b.Com.CommDTREnable = False
            b.Com.CommRTSEnable = False
            b.Com.CommSettings = "19200,E,7,2"
            Assert.Equal({19200, 7}, {b.Com.CommBaudRate, b.Com.CommDataBits})
            Assert.Equal(IO.Ports.Parity.Even, b.Com.CommParity)
            Assert.Equal(IO.Ports.StopBits.Two, b.Com.CommStopBits)
            Assert.Equal(IO.Ports.Handshake.RequestToSend, b.Com.CommHandshaking)
            Assert.False(b.Com.CommDTREnable Or b.Com.CommRTSEnable)
            Assert.Equal("19200,E,7,2", b.Com.CommSettings)
            Assert.False(b.Com.PortOpen)
            b.Com.PortOpen = True
            Assert.True(b.Com.PortOpen)
            ' Setting PortOpen a second time does not throw; it shows one modal dialog, which
            ' DialogWatch answers so that the test is not blocked.
            Using Watch As New DialogWatch(b.Host)
                b.Com.PortOpen = True
                Assert.Contains("port already open", Assert.Single(Watch.Said))
            End Using
            ' While the port is open, CommPort refuses a new name with InvalidOperationException.
            Assert.Throws(Of InvalidOperationException)(Sub() b.Com.CommPort = "COM3")
            b.Com.ClearCommPort()
        End Using
    End Sub

    <Fact>
    Public Sub ReadsWordsFloatsBitsTimerWordsAndStrings()
        Using b As New Bench
            ' Value arrays start at index 1; index 0 is padding, so a count of 2 writes only 308
            ' and -2 to N7:20 and N7:21.
            b.Com.WritePLC("N7:20", {0, 308, -2}, 2)
            b.Com.WritePLC("F8:1", {0, 2.5, -1.25}, 2)
            b.Com.WritePLC("B3:0", {0, 33}, 1)
            ' The three timer words are written in order as 0, 100 and 42, and the ACC read below
            ' gets the third one back.
            b.Com.WritePLC("T4:0", {0, 0, 100, 42}, 3)
            b.Com.WriteStringPLC("ST9:0", {"", "Hello"}, 1)
            b.Settle()
            Dim Words(2), Floats(2), Bit(1), Acc(1) As Double
            Assert.Equal(-1S, b.Com.ReadPLC("N7:20", Words, 2))
            Assert.Equal({0.0, 308.0, -2.0}, Words)
            Assert.Equal(-1S, b.Com.ReadPLC("F8:1", Floats, 2))
            Assert.Equal({0.0, 2.5, -1.25}, Floats)
            ' B3:0 holds 33, which is binary 100001, so bit 5 reads as 1.
            Assert.Equal(-1S, b.Com.ReadPLC("B3:0/5", Bit, 1))
            Assert.Equal(1.0, Bit(1))
            Assert.Equal(-1S, b.Com.ReadPLC("T4:0.ACC", Acc, 1))
            Assert.Equal(42.0, Acc(1))
            Dim Text As String = "ST9:0"
            ' A string read takes Nothing for its values and hands the text back through the
            ' address argument, which is why the variable Text changes from "ST9:0" to "Hello".
            Assert.Equal(-1S, b.Com.ReadPLC(Text, Nothing, 1))
            Assert.Equal("Hello", Text)
        End Using
    End Sub

    <Fact>
    Public Sub ReportsNonBlockingReadsByEvent()
        Using b As New Bench
            b.Com.WritePLC("N7:30", {0, 7, 9}, 2)
            b.Com.WriteStringPLC("ST9:1", {"", "Pump"}, 1)
            b.Settle()
            b.Completed.Clear()
            Dim Threads As New List(Of Integer)
            ' This handler runs after the Bench's own handler, so Threads records the thread each
            ' completion arrives on.
            AddHandler b.Com.CommCompleteEx, Sub() Threads.Add(Threading.Thread.CurrentThread.ManagedThreadId)
            ' The non-blocking read returns 0 at once; its values come later through ReadData,
            ' starting at index 1.
            Assert.Equal(0S, b.Com.ReadPLCNW("N7:30", Nothing, 2))
            Assert.True(b.WaitFor(Function() b.Completed.Count = 1))
            ' The event comes on the thread of the form that holds the control.
            Assert.Equal({Threading.Thread.CurrentThread.ManagedThreadId}, Threads)
            ' A good reply gives an empty error text and a status of -1.
            Assert.Equal({"", -1S}, {b.Completed(0)(3), b.Completed(0)(4)})
            Assert.Equal({7.0, 9.0}, {b.Com.ReadData(1), b.Com.ReadData(2)})
            Assert.Equal("", b.Com.ReadErrors())
            b.Settle()
            ' Settle comes first because a new read is started only after the last transfer is
            ' over.
            Assert.Equal(0S, b.Com.ReadDevice("ST9:1", 1))
            Assert.True(b.WaitFor(Function() b.Completed.Count = 2))
            Assert.Equal("Pump", b.Com.ReadString(1))
        End Using
    End Sub

    <Fact>
    Public Sub WritesBitsAndTextPackedIntoWords()
        Using b As New Bench
            Dim Word(1), Words(3) As Double
            ' Writing 1 to the whole word sets B3:1 to 1, and setting bit 3 adds 8, giving 9;
            ' clearing bit 0 then leaves 8.
            b.Com.WritePLC("B3:1", {0, 1}, 1)
            b.Com.WritePLC("B3:1/3", {0, 1}, 1)
            b.Settle()
            Assert.Equal(-1S, b.Com.ReadPLC("B3:1", Word, 1))
            Assert.Equal(9.0, Word(1))
            b.Com.WritePLC("B3:1/0", {0, 0}, 1)
            b.Settle()
            b.Com.ReadPLC("B3:1", Word, 1)
            Assert.Equal(8.0, Word(1))
            ' The text is packed two characters to a word, high byte first: "AB" gives 65 × 256 +
            ' 66 = 16706, and "C" followed by a zero byte gives 67 × 256 = 17152.
            Assert.Equal(-1S, b.Com.WritePLCString("N7:10", "ABC"))
            b.Settle()
            Assert.Equal(-1S, b.Com.ReadPLC("N7:10", Words, 3))
            Assert.Equal({0.0, 16706.0, 17152.0, 0.0}, Words)
        End Using
    End Sub

    <Fact>
    Public Sub UsesTagNamesFromTheTagFile()
        Using b As New Bench
            ' mains loads the tag table; names that are not in it give Nothing rather than an
            ' error.
            b.Com.mains()
            Assert.Equal("F8:0", b.Com.TagAddressFromName("Speed"))
            Assert.Equal("Delay", b.Com.TagNameFromAddress("T4:0.ACC"))
            Assert.Null(b.Com.TagAddressFromName("Nowhere"))
            b.Com.WritePLC("Count", {0, 77}, 1)
            b.Settle()
            Dim Value(1) As Double
            Assert.Equal(-1S, b.Com.ReadPLC("Count", Value, 1))
            Assert.Equal(77.0, Value(1))
            ' A tag's name that holds the letters ST names a word all the same.
            ABDriver.MESS(1).name = "Stock"
            ' Unlike the string read above, reading a word through a tag name leaves the name
            ' variable unchanged.
            Dim Name As String = "Stock"
            Dim Stock(1) As Double
            Assert.Equal(-1S, b.Com.ReadPLC(Name, Stock, 1))
            Assert.Equal({"Stock", 77.0}, {Name, Stock(1)})
        End Using
    End Sub

    <Fact>
    Public Sub PutsAddressAndNodeInTheHeaderAndControlsTheRS485Line()
        ' Station 16 is set for COM4 before the Bench opens it, to match Address 16 set below.
        Df1Plc.At("COM4").Station = 16
        Using b As New Bench("COM4")
            b.Com.Address = 16
            b.Com.Node = 5
            b.Com.RS485Mode = ABCom.EnRS485Mode.RTS
            Dim Value(1) As Double
            Assert.Equal(-1S, b.Com.ReadPLC("N7:0", Value, 1))
            ' Station 16 is a DLE, which the frame doubles.
            Assert.Equal(New Byte() {16, 2, 16, 16, 5, 15}, b.Sent(0).Take(6))
            ' The frame ends with DLE ETX followed by the two CRC bytes, which is why the slice
            ' starts four bytes from the end.
            Assert.Equal(New Byte() {16, 3}, b.Sent(0).Skip(b.Sent(0).Length - 4).Take(2))
            ' In RTS mode the line is dropped again once the read is over.
            Assert.False(b.Com.CommRTSEnable)
            b.Com.RS485Mode = ABCom.EnRS485Mode.DTR
            b.Com.CommDTREnable = False
            b.Com.ReadPLC("N7:0", Value, 1)
            ' In DTR mode the read raises DTR even though it was just cleared.
            Assert.True(b.Com.CommDTREnable)
        End Using
    End Sub

    <Fact>
    Public Sub WatchdogReportsAReadNobodyAnswers()
        Using b As New Bench
            b.Com.Address = 9
            Dim Value(1) As Double
            ' Nothing answers at address 9, so the read returns 92 and leaves the control busy;
            ' the watchdog then raises the event with "Read error" and status 0 and clears the
            ' busy flag.
            Assert.Equal(92S, b.Com.ReadPLC("N7:0", Value, 1))
            Assert.True(b.Com.DataCommBusy)
            Assert.True(b.WaitFor(Function() b.Completed.Count > 0))
            Assert.Equal({"Read error", 0S}, {b.Completed(0)(3), b.Completed(0)(4)})
            Assert.False(b.Com.DataCommBusy)
        End Using
    End Sub

    <Fact>
    Public Sub TalksToTheModemAndReadsTheRawPort()
        Using b As New Bench
            ' The modem's reply arrives whole through CommEventModem, not through a PLC
            ' completion.
            b.Com.SendToCommMod("ATZ" & vbCr)
            Assert.True(b.WaitFor(Function() b.Modem.Count > 0))
            Assert.Equal(vbCrLf & "OK" & vbCrLf, b.Modem(0))
            ' After a frame the port waits for 8 bytes before it raises an event, so the
            ' modem's answer stays for ReceiveCommAB and ReceiveComm.
            b.Com.ReadPLC("N7:0", New Double(1) {}, 1)
            b.Com.SendToComm("AT" & vbCr)
            ' The reply is split between the two readers: ReceiveCommAB returns text and
            ' ReceiveComm returns one character code, and once nothing is left ReceiveComm throws
            ' TimeoutException.
            Assert.Equal(vbCr, b.Com.ReceiveCommAB())
            Assert.Equal(AscW("O"), b.Com.ReceiveComm())
            Assert.Equal("K" & vbCr, b.Com.ReceiveCommAB())
            Assert.Throws(Of TimeoutException)(Function() b.Com.ReceiveComm())
        End Using
    End Sub

    <Fact>
    Public Sub ConvertsFloatsWordsAndBytes()
        Using b As New Bench(Open:=False)
            Dim High, Low As Integer
            b.Com.DecToLongFloatMod(-2.5, High, Low)
            ' -2.5 as an IEEE single is C0200000 hex, so the high word is C020 hex = 49184 and the
            ' low word is 0.
            Assert.Equal({49184, 0}, {High, Low})
            Assert.Equal(-2.5F, b.Com.LongFloatToDecMod(High, Low))
            ' 16256 is 3F80 hex, and with a low word of 1 this gives 3F800001 hex, the single just
            ' above 1.
            Assert.Equal(1.00000012F, b.Com.LongFloatToDec(16256, 1))
            Dim Unsigned As Double
            ' FF FF FF FE hex is -2 as a signed value and 4294967294 as an unsigned one, which is
            ' returned through the second argument.
            Assert.Equal(-2, b.Com.ByteToLong({255, 255, 255, 254}, Unsigned))
            Assert.Equal(4294967294.0, Unsigned)
            Dim Bytes(3) As Byte
            b.Com.LongToByte(305419896, Bytes, 0)
            ' 305419896 is 12345678 hex; the low word comes first, with each word's high byte
            ' before its low byte.
            Assert.Equal(New Byte() {&H56, &H78, &H12, &H34}, Bytes)
            Dim Words(1) As Integer
            b.Com.LongToUInteger(70000, Words, 0)
            ' 70000 is 11170 hex, which is stored as high word 1 and then low word 1170 hex =
            ' 4464.
            Assert.Equal({1, 4464}, Words)
            Dim Word, Signed As Integer
            b.Com.SignedIntToLongMod(-1, Word)
            b.Com.LongToSIgnedIntMod(Word, Signed)
            Assert.Equal({65535, -1}, {Word, Signed})
            ' The hex pairs 01 and 02 sum to 3, and negating that in eight bits gives FD.
            Assert.Equal("FD", b.Com.MakeLRC(":0102"))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsAndClosesTheAboutBox()
        Using b As New Bench(Open:=False)
            Using Watch As New DialogWatch(b.Host)
                b.Com.ShowAboutBox()
                Assert.Contains("About ABComNet", Assert.Single(Watch.Said))
                Assert.Contains("Version 1.0.0.0", Watch.Said(0))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OffersTheBaudRatesInAPropertyGrid()
        Dim Editor As New SelectedEditor
        ' The stub editor service selects 19200 from whatever list the editor drops down, and it
        ' records every choice offered.
        Dim Editing As New GridEditing("CommBaudRate", 19200)
        Assert.Equal(UITypeEditorEditStyle.DropDown, Editor.GetEditStyle(Editing))
        Assert.Equal(19200, Editor.EditValue(Editing, Editing, 9600))
        Assert.Contains(9600, Editing.Offered)
        Assert.Contains(115200, Editing.Offered)
    End Sub

    <Fact>
    Public Sub StopsReadsAndWritesTwoHoursAfterLoad()
        Using b As New Bench
            ' Moving the load time three hours back puts it past the two-hour limit, so each read
            ' or write shows a dialog and nothing reaches the port.
            ABDriver.DemoTime = Now.AddHours(-3)
            Using Watch As New DialogWatch(b.Host)
                ' A read that is refused returns 0 rather than an error code.
                Assert.Equal(0S, b.Com.ReadPLC("N7:0", New Double(1) {}, 1))
                b.Com.WritePLCString("N7:10", "ABC")
                Assert.Equal(2, Watch.Said.Count)
                Assert.All(Watch.Said, Sub(Said) Assert.Contains("DEMO TIMED OUT", Said))
            End Using
            Assert.Empty(b.Sent)
        End Using
    End Sub

    <Fact>
    Public Sub KeepsTheRegisterTable()
        Using b As New Bench(Open:=False)
            b.Com.SetModData(0, 5)
            b.Com.SetModData(1, 6)
            b.Com.SetModData(2, 7)
            b.Com.SetModData(65535, 9)
            Dim Registers(3) As Object
            ' The table is copied into the array from index 1 on, so registers 0 to 2 land in
            ' indexes 1 to 3 and index 0 stays Nothing.
            b.Com.ReadModData(0, Registers, 3)
            Assert.Equal({Nothing, 5, 6, 7}, Registers)
            Dim FirstTwo(2) As Object
            b.Com.IOData(FirstTwo, 2)
            Assert.Equal({Nothing, 5, 6}, FirstTwo)
            ' Register 65535 is accepted as an index and keeps its value.
            b.Com.ReadModData(65535, Registers, 1)
            Assert.Equal(9, Registers(1))
        End Using
    End Sub

End Class

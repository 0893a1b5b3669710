' The rules the jobs rest on: frame checks, addresses, the PLC types and check modes on the
' wire, and the error codes of reads and writes.
Public Class RuleTests

    <Fact>
    Public Sub FramesDoubleEachDleAndCarryTheCrcOfBodyAndEtx()
        Dim Request() As Byte = {16, 2, 1, 0, 15, 0, 16, 0, 162, 2, 7, 137, 0, 0}
        Dim Wire(20) As Byte
        Dim Length As Short
        Dim Crc1, Crc2 As Byte
        ' The request is 14 bytes and comes out as 15 on the wire, because the DLE at body index 6
        ' is doubled while the leading DLE STX is not.
        ABDriver.MakeBCCBytes2(Request, Wire, 14, Length, Crc1, Crc2)
        Assert.Equal(New Byte() {16, 2, 1, 0, 15, 0, 16, 16, 0, 162, 2, 7, 137, 0, 0}, Wire.Take(Length))
        Assert.Equal({162, 224}, {Crc1, Crc2})
        ' The CRC-16 check value: "123456789" gives BB3D hex.
        Dim Reply() As Byte = Text.Encoding.ASCII.GetBytes(" 123456789")
        ' The reply is read from index 1, so with a count of 10 the leading space is not part of
        ' the CRC.
        Assert.Equal(&HBB3D, ABDriver.MakeCsCRCBin(Reply, 10, Crc1, Crc2))
        ' The CRC comes back low byte first.
        Assert.Equal({&H3D, &HBB}, {Crc1, Crc2})
    End Sub

    <Fact>
    Public Sub BccIsTheNegatedSumOfTheBody()
        Dim Reply() As Byte = {0, 0, 1, &H4F, 0, 16, 0, 52, 1, 3, 107}
        ' The body bytes 1, 79, 0, 16, 0, 52 and 1 sum to 149, and 256 - 149 = 107, the last byte
        ' of the reply.
        Assert.Equal(107S, ABDriver.MakeCsBin(Reply, 10))
        Dim Check As String = ""
        ' "AB" sums to 65 + 66 = 131, and 256 - 131 = 125 is appended and also returned through
        ' Check.
        Assert.Equal("AB" & Chr(125), ABDriver.MakeBCC("AB", Check))
        Assert.Equal(Chr(125), Check)
    End Sub

    <Fact>
    Public Sub ParsesTheAddressFormsAndRefusesOthers()
        Dim Forms() As String = {"N7:10", "B3/21", "I:0/3", "ST9:2", "T4:1.ACC", "C5:0.PRE"}
        ' Each row holds MemType, FileNum, Element, Bit and WordIndex; B3/21 counts bits across
        ' words (21 = 16 + 5, so element 1, bit 5), and 99 marks an address that has no bit.
        Dim Expected(,) As Integer = {{7, 7, 10, 99, 0}, {3, 3, 1, 5, 0}, {1, 1, 0, 3, 0}, {13, 9, 2, 99, 0}, {4, 4, 1, 99, 3}, {5, 5, 0, 99, 2}}
        Dim MemType As Short
        Dim FileNum, Element, Bit, WordIndex As Integer
        For i As Integer = 0 To Forms.Length - 1
            Assert.Equal(-1S, ABDriver.ParseAdd(Forms(i), MemType, FileNum, Element, Bit, WordIndex))
            Assert.Equal({Expected(i, 0), Expected(i, 1), Expected(i, 2), Expected(i, 3), Expected(i, 4)}, {MemType, FileNum, Element, Bit, WordIndex})
        Next
        ' The bad forms are an unknown letter, a missing file number, a missing element, a
        ' non-digit element, and a subelement on an integer file; each must give a code other than
        ' -1.
        For Each Bad As String In {"X7:0", "N:0", "N7", "N7:1A", "N7:0.ACC"}
            Assert.NotEqual(-1S, ABDriver.ParseAdd(Bad, MemType, FileNum, Element, Bit, WordIndex))
        Next
    End Sub

    <Fact>
    Public Sub Plc5FramesReachTheWire()
        Using b As New Bench
            ' PLCType is changed after the port is open, and the same writes and reads are
            ' expected to round-trip.
            b.Com.PLCType = ABCom.EnPLCType.EnPLC5
            b.Com.WritePLC("N7:40", {0, 5, -6}, 2)
            b.Com.WritePLC("F8:10", {0, 1.5}, 1)
            b.Com.WritePLC("B3:2/4", {0, 1}, 1)
            b.Settle()
            Dim Words(2), Float(1), Bits(1) As Double
            Assert.Equal(-1S, b.Com.ReadPLC("N7:40", Words, 2))
            Assert.Equal({0.0, 5.0, -6.0}, Words)
            Assert.Equal(-1S, b.Com.ReadPLC("F8:10", Float, 1))
            Assert.Equal(1.5, Float(1))
            Assert.Equal(-1S, b.Com.ReadPLC("B3:2", Bits, 1))
            ' Setting bit 4 leaves B3:2 at 16.
            Assert.Equal(16.0, Bits(1))
        End Using
    End Sub

    <Fact>
    Public Sub Ultra5000FramesReachTheWire()
        Using b As New Bench
            b.Com.PLCType = ABCom.EnPLCType.EnUltra5000
            b.Com.WritePLC("N7:50", {0, -5, 300}, 2)
            b.Com.WritePLC("F8:20", {0, -0.75}, 1)
            b.Settle()
            Dim Words(2), Float(1) As Double
            Assert.Equal(-1S, b.Com.ReadPLC("N7:50", Words, 2))
            Assert.Equal({0.0, -5.0, 300.0}, Words)
            Assert.Equal(-1S, b.Com.ReadPLC("F8:20", Float, 1))
            Assert.Equal(-0.75, Float(1))
        End Using
    End Sub

    <Fact>
    Public Sub BccFramesReachTheWire()
        Df1Plc.At("COM8").Bcc = True
        Using b As New Bench("COM8")
            ' Bench.Dispose sets Mode back to CRC, so the next test does not inherit BCC.
            b.Com.Mode = ABCom.EnMode.EnBCC
            b.Com.WritePLC("N7:60", {0, 16, 4000}, 2)
            b.Settle()
            Dim Words(2) As Double
            Assert.Equal(-1S, b.Com.ReadPLC("N7:60", Words, 2))
            Assert.Equal({0.0, 16.0, 4000.0}, Words)
            ' DLE ETX and one check byte close the frame.
            Assert.Equal(New Byte() {16, 3}, b.Sent(1).Skip(b.Sent(1).Length - 3).Take(2))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsAndWritesGiveTheirErrorCodes()
        Using b As New Bench
            Dim Value(1) As Double
            ' An unknown tag gives 96 on a read, but 0 on either kind of write.
            Assert.Equal(96S, b.Com.ReadPLC("NoSuchTag", Value, 1))
            Assert.Equal(0S, b.Com.WritePLC("NoSuchTag", {0, 5}, 1))
            Assert.Equal(0S, b.Com.WriteStringPLC("NoSuchTag", {"", "A"}, 1))
            ' An element that was never written reads as success with a value of 0.
            Assert.Equal(-1S, b.Com.ReadPLC("N7:99", Value, 1))
            Assert.Equal(0.0, Value(1))
            ' File 10 and element 300 both give 98.
            Assert.Equal(98S, b.Com.ReadPLC("N10:0", Value, 1))
            Assert.Equal(98S, b.Com.ReadPLC("N7:300", Value, 1))
            Assert.NotEqual(-1S, b.Com.ReadPLC("X7:0", Value, 1))
        End Using
        Using Closed As New Bench(Open:=False)
            Dim Value(1) As Double
            ' With the port closed, reads and WritePLCString give 123 while WritePLC gives 0; only
            ' WritePLCString also shows the "Comm port not open" dialog.
            Assert.Equal(123S, Closed.Com.ReadPLC("N7:0", Value, 1))
            Assert.Equal(0S, Closed.Com.WritePLC("N7:0", {0, 1}, 1))
            Using Watch As New DialogWatch(Closed.Host)
                Assert.Equal(123S, Closed.Com.WritePLCString("N7:0", "A"))
                Assert.Contains("Comm port not open", Assert.Single(Watch.Said))
            End Using
        End Using
    End Sub

End Class

' Stand-in (stubs/) for the devices on the far end of a serial line: a DF1 full-duplex PLC at
' station 1, and a modem in command mode that answers each AT line with OK. The PLC serves the
' SLC 500 and MicroLogix typed reads and writes, the PLC-5 word range and bit writes and the
' Ultra5000 reads and writes, from a data table of its own.
Public Class Df1Plc

    Private Shared ReadOnly Lines As New Dictionary(Of String, Df1Plc)

    ' Frames for another station get no answer.
    Public Station As Integer = 1
    ' The channel's check: True for BCC, False for CRC.
    Public Bcc As Boolean

    Private Class DataFile
        Public FileType As Integer
        Public Letter As String
        Public ElementWords As Integer
        Public Words() As Integer
    End Class

    Private ReadOnly Files As New Dictionary(Of Integer, DataFile)
    Private ReadOnly Pending As New List(Of Byte)

    ' The devices on the line of a port name, made when the line is first used.
    Public Shared Function At(ByVal PortName As String) As Df1Plc
        SyncLock Lines
            If Not Lines.ContainsKey(PortName) Then Lines(PortName) = New Df1Plc
            Return Lines(PortName)
        End SyncLock
    End Function

    ' The data table: file number, file type, letter and words an element, 256 elements each.
    Public Sub New()
        AddFile(0, 130, "O", 1)
        AddFile(1, 131, "I", 1)
        AddFile(2, 132, "S", 1)
        AddFile(3, 133, "B", 1)
        AddFile(4, 134, "T", 3)
        AddFile(5, 135, "C", 3)
        AddFile(6, 136, "R", 3)
        AddFile(7, 137, "N", 1)
        AddFile(8, 138, "F", 2)
        AddFile(9, 141, "ST", 42)
    End Sub

    Private Sub AddFile(ByVal FileNum As Integer, ByVal FileType As Integer, ByVal Letter As String, ByVal ElementWords As Integer)
        Dim File As New DataFile With {.FileType = FileType, .Letter = Letter, .ElementWords = ElementWords}
        ReDim File.Words(256 * ElementWords - 1)
        Files(FileNum) = File
    End Sub

    ' Takes the bytes the host sent and gives back the bytes the line answers with.
    Public Function Receive(ByVal Data() As Byte) As Byte()
        Dim Answer As New List(Of Byte)
        SyncLock Pending
            Pending.AddRange(Data)
            Do While Pending.Count > 0
                If Pending(0) = Asc("A") Then
                    ' A modem command runs to the carriage return.
                    Dim LineEnd As Integer = Pending.IndexOf(13)
                    If LineEnd < 0 Then Exit Do
                    If Pending.Count > 1 AndAlso Pending(1) = Asc("T") Then Answer.AddRange(System.Text.Encoding.ASCII.GetBytes(vbCrLf & "OK" & vbCrLf))
                    Pending.RemoveRange(0, LineEnd + 1)
                ElseIf Pending(0) <> 16 Then
                    Pending.RemoveAt(0)
                ElseIf Pending.Count < 2 Then
                    Exit Do
                ElseIf Pending(1) <> 2 Then
                    ' DLE ACK and DLE NAK from the host need no answer.
                    Pending.RemoveRange(0, 2)
                ElseIf Not TakeFrame(Answer) Then
                    Exit Do
                End If
            Loop
        End SyncLock
        Return Answer.ToArray()
    End Function

    ' Takes one frame from DLE STX on; False while it is not all there.
    Private Function TakeFrame(ByVal Answer As List(Of Byte)) As Boolean
        Dim Body As New List(Of Byte)
        Dim i As Integer = 2
        Do
            If i + 1 >= Pending.Count Then Return False
            If Pending(i) <> 16 Then
                Body.Add(Pending(i))
                i += 1
            ElseIf Pending(i + 1) = 16 Then
                Body.Add(16)
                i += 2
            ElseIf Pending(i + 1) = 3 Then
                Exit Do
            Else
                ' A DLE that starts no pair ends the frame as broken.
                Pending.RemoveRange(0, i + 2)
                Answer.AddRange({16, 21})
                Return True
            End If
        Loop
        Dim Check() As Byte = CheckBytes(Body)
        If Pending.Count < i + 2 + Check.Length Then Return False
        Dim Good As Boolean = True
        For c As Integer = 0 To Check.Length - 1
            If Pending(i + 2 + c) <> Check(c) Then Good = False
        Next
        Pending.RemoveRange(0, i + 2 + Check.Length)
        If Not Good Then
            Answer.AddRange({16, 21})
        ElseIf Body.Count >= 6 AndAlso Body(0) = Station Then
            Answer.AddRange({16, 6})
            Answer.AddRange(Frame(Reply(Body)))
        End If
        Return True
    End Function

    ' The BCC of the body, or its CRC-16 (A001 hex, reflected) with ETX, low byte first.
    Private Function CheckBytes(ByVal Body As List(Of Byte)) As Byte()
        If Bcc Then
            Dim Sum As Integer = 0
            For Each b As Byte In Body
                Sum += b
            Next
            Return {CByte((256 - Sum Mod 256) Mod 256)}
        End If
        Dim Crc As Integer = 0
        Dim Covered As New List(Of Byte)(Body)
        Covered.Add(3)
        For Each b As Byte In Covered
            Crc = Crc Xor b
            For k As Integer = 1 To 8
                Crc = If((Crc And 1) = 1, (Crc >> 1) Xor &HA001, Crc >> 1)
            Next
        Next
        Return {CByte(Crc And 255), CByte(Crc >> 8)}
    End Function

    Private Function Frame(ByVal Body As List(Of Byte)) As List(Of Byte)
        Dim Out As New List(Of Byte) From {16, 2}
        For Each b As Byte In Body
            Out.Add(b)
            If b = 16 Then Out.Add(16)
        Next
        Out.AddRange({16, 3})
        Out.AddRange(CheckBytes(Body))
        Return Out
    End Function

    ' The reply body: destination and source swapped, the command with bit 6 set, STS, TNS
    ' and the data of a read.
    Private Function Reply(ByVal Body As List(Of Byte)) As List(Of Byte)
        Dim Answer As New List(Of Byte) From {Body(1), Body(0), CByte(Body(2) Or &H40), 0, Body(4), Body(5)}
        Dim Data As List(Of Byte) = Nothing
        Dim Status As Integer = &H10
        If Body(2) = &HF AndAlso Body.Count > 6 Then Status = Command(Body, Data)
        Answer(3) = CByte(Status)
        If Status = &HF0 Then
            ' EXT STS 6: the address points to nothing in the data table.
            Answer.Add(6)
        ElseIf Data IsNot Nothing Then
            Answer.AddRange(Data)
        End If
        Return Answer
    End Function

    ' Runs the command of a frame and gives its STS: 0 when it was served, 10 hex for an unknown
    ' command, 0F0 hex for an address the data table does not have.
    Private Function Command(ByVal Body As List(Of Byte), ByRef Data As List(Of Byte)) As Integer
        Const NoAddress As Integer = &HF0
        Dim Fnc As Integer = Body(6)
        Dim At As Integer = 7
        Dim File As DataFile = Nothing
        Dim FirstWord As Integer
        Dim Count As Integer
        Select Case Fnc
            Case 162, 170, 171
                ' SLC 500 and MicroLogix: size, file, type, element, sub-element.
                Dim Size As Integer = Body(At)
                At += 1
                Dim FileNum As Integer = Field(Body, At)
                Dim FileType As Integer = Body(At)
                At += 1
                Dim Element As Integer = Field(Body, At)
                Dim SubElement As Integer = Field(Body, At)
                If Not Files.TryGetValue(FileNum, File) OrElse File.FileType <> FileType Then Return NoAddress
                FirstWord = Element * File.ElementWords + SubElement
                If Fnc = 162 Then
                    Count = (Size + 1) \ 2
                ElseIf Fnc = 170 Then
                    Count = (Body.Count - At) \ 2
                Else
                    ' A mask word, then the data words it applies to.
                    Dim Mask As Integer = Body(At) + Body(At + 1) * 256
                    At += 2
                    Count = (Body.Count - At) \ 2
                    If FirstWord + Count > File.Words.Length Then Return NoAddress
                    For w As Integer = 0 To Count - 1
                        Dim NewWord As Integer = Body(At + 2 * w) + Body(At + 2 * w + 1) * 256
                        File.Words(FirstWord + w) = (File.Words(FirstWord + w) And Not Mask) Or (NewWord And Mask)
                    Next
                    Return 0
                End If
            Case 0, 1, 2
                ' PLC-5: packet offset and total (not for a bit write), "$N7:10", then a size
                ' byte for a read, the data words for a write, or the set and reset masks.
                If Fnc <> 2 Then
                    Count = Body(At + 2) + Body(At + 3) * 256
                    At += 4
                End If
                If Body(At) <> 0 Or Body(At + 1) <> Asc("$") Then Return NoAddress
                Dim NameEnd As Integer = Body.IndexOf(0, At + 1)
                If NameEnd < 0 Then Return NoAddress
                Dim Name As String = System.Text.Encoding.ASCII.GetString(Body.GetRange(At + 2, NameEnd - At - 2).ToArray())
                At = NameEnd + 1
                Dim Letters As String = Name.TrimEnd(":"c, "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c)
                Dim Parts() As String = Name.Substring(Letters.Length).Split(":"c)
                Dim FileNum, Element As Integer
                If Parts.Length <> 2 OrElse Not Integer.TryParse(Parts(0), FileNum) OrElse Not Integer.TryParse(Parts(1), Element) Then Return NoAddress
                If Not Files.TryGetValue(FileNum, File) OrElse File.Letter <> Letters Then Return NoAddress
                FirstWord = Element * File.ElementWords
                If Fnc = 2 Then
                    If FirstWord >= File.Words.Length Then Return NoAddress
                    Dim SetMask As Integer = Body(At) + Body(At + 1) * 256
                    Dim ResetMask As Integer = Body(At + 2) + Body(At + 3) * 256
                    File.Words(FirstWord) = (File.Words(FirstWord) Or SetMask) And Not ResetMask
                    Return 0
                End If
            Case 103, 104
                ' Ultra5000: packet offset and total, 7 0 file element, then the element count
                ' of a read, or the type bytes and the data words of a write.
                Count = Body(At + 2) + Body(At + 3) * 256
                If Body(At + 4) <> 7 Or Body(At + 5) <> 0 Then Return NoAddress
                If Not Files.TryGetValue(Body(At + 6), File) Then Return NoAddress
                FirstWord = Body(At + 7) * File.ElementWords
                If Fnc = 104 Then
                    Count = Body(At + 8) * File.ElementWords
                    Data = New List(Of Byte)(UltraType(Body(At + 6)))
                End If
            Case Else
                Return &H10
        End Select
        If FirstWord + Count > File.Words.Length Then Return NoAddress
        If Fnc = 162 Or Fnc = 1 Or Fnc = 104 Then
            If Data Is Nothing Then Data = New List(Of Byte)
            For w As Integer = FirstWord To FirstWord + Count - 1
                Data.Add(CByte(File.Words(w) And 255))
                Data.Add(CByte(File.Words(w) >> 8))
            Next
        Else
            ' The data words close the frame.
            At = Body.Count - 2 * Count
            For w As Integer = 0 To Count - 1
                File.Words(FirstWord + w) = Body(At + 2 * w) + Body(At + 2 * w + 1) * 256
            Next
        End If
        Return 0
    End Function

    ' A one-byte number, or 255 then the number low byte first.
    Private Function Field(ByVal Body As List(Of Byte), ByRef At As Integer) As Integer
        If Body(At) <> 255 Then
            At += 1
            Return Body(At - 1)
        End If
        At += 3
        Return Body(At - 2) + Body(At - 1) * 256
    End Function

    ' The type bytes an Ultra5000 puts before the data it returns: integers, or floats.
    Private Function UltraType(ByVal FileNum As Integer) As Byte()
        If FileNum = 8 Then Return {153, 9, 6, 148, 8}
        Return {153, 9, 3, Asc("B")}
    End Function

End Class

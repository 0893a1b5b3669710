' ABDriver  -----------------------------------
' Shared state of the DF1 link and the helpers ABCom calls: frame checks, address parsing,
' the tag table and the demo limit.
Module ABDriver

    ' DLE STX, DLE ETX and DLE ACK, set in ModCom_Load.
    Public DLESTX As String
    Public DLEETX As String
    Public DLEACK As String
    ' Folder of the tag file ("" is the current folder) and the system folder.
    Public dpath As String
    Public SystemPath As String

    ' PLC type of the frames, EnPLCType as a number.
    Public PubPLCType As Short
    ' EnMode as a number; Mode copies m_Mode here, and both start in CRC mode.
    Public CommErrorMode As Short = ABCom.EnMode.EnCRC
    ' Source byte of every frame, set by Node.
    Public PLCNode As Short

    ' Transaction numbers run from 1 to 49.
    Public TNS As Integer
    Public ReturnedTNS As Integer
    Public ABResult(49) As Short
    ' Reply words by word index (from 1) and TNS.
    Public DataRespArr(300, 49) As Integer
    ' Values of the last reply, from index 1: numbers, or text for type 13.
    Public ResponseValue(300) As Object
    Public PLCLastTransStat As Short
    Public ReadPending As Short

    ' The request DisplayReply parses the reply of.
    Public pReadSize As Short
    Public pABMemType As Short
    Public pABFileNum As Integer
    Public pABStartAdd As Integer
    Public pABBit As Integer
    Public pABWordIndex As Integer
    Public pFloatType As Short
    Public sendCnt As Short

    ' Demo limit: ProtectOn -1 is a demo, stopped 2 hours after DemoTime.
    Public ProtectOn As Short
    Public DemoTime As Date

    ' Tag table  -----------------------------------
    Public Structure Tags
        Dim name As String
        Dim REGAB As String
    End Structure
    ' MESS(0) stays empty, so a failed lookup reads an empty tag.
    Public MESS(0) As Tags

    ' SystemDirectory  -----------------------------------
    Public Function SystemDirectory() As String
        SystemDirectory = Environment.SystemDirectory
    End Function

    ' CheckKeycodes  -----------------------------------
    Public Sub CheckKeycodes()
        ' No key comes with the control, so it runs as a demo.
        ProtectOn = -1
    End Sub

    ' BitToDec  -----------------------------------
    Public Sub BitToDec(ByRef Bit As Integer, ByRef DecVal As Integer)
        ' The mask of the bit: bit 3 gives 8.
        DecVal = CInt(2 ^ Bit)
    End Sub

    ' LongToSignedInt  -----------------------------------
    Public Sub LongToSignedInt(ByRef Lng1 As Integer, ByRef SgnIntr As Integer)
        ' 65535 gives -1. Lng1 and SgnIntr may be the same array element.
        If Lng1 > 32767 Then
            SgnIntr = Lng1 - 65536
        Else
            SgnIntr = Lng1
        End If
    End Sub

    ' CRCByte  -----------------------------------
    Private Sub CRCByte(ByRef CRC As Integer, ByVal DataByte As Integer)
        ' One byte of the DF1 CRC-16, polynomial A001 hex, reflected.
        Dim i As Short
        CRC = CRC Xor DataByte
        For i = 1 To 8
            If (CRC And 1) = 1 Then
                CRC = (CRC \ 2) Xor &HA001
            Else
                CRC = CRC \ 2
            End If
        Next
    End Sub

    ' MakeBCCBytes2  -----------------------------------
    Public Sub MakeBCCBytes2(ByRef AcknackID() As Byte, ByRef bufa1() As Byte, ByRef ind As Short, ByRef bufIdx As Short, ByRef CheckSum1 As Byte, ByRef CheckSum2 As Byte)
        ' AcknackID holds DLE STX and the body up to ind - 1. The body goes into bufa1 with each
        ' 16 doubled, and bufIdx ends just past it. The CRC covers the body and ETX.
        Dim CRC As Integer
        Dim i As Short
        bufa1(0) = AcknackID(0)
        bufa1(1) = AcknackID(1)
        bufIdx = 2
        For i = 2 To ind - 1
            bufa1(bufIdx) = AcknackID(i)
            bufIdx = bufIdx + 1
            If AcknackID(i) = 16 Then
                bufa1(bufIdx) = 16
                bufIdx = bufIdx + 1
            End If
            CRCByte(CRC, AcknackID(i))
        Next
        CRCByte(CRC, 3)
        CheckSum1 = CByte(CRC And 255)
        CheckSum2 = CByte(CRC \ 256)
    End Sub

    ' MakeCsCRCBin  -----------------------------------
    Public Function MakeCsCRCBin(ByRef buf() As Byte, ByRef cellcnt As Short, ByRef XSUM1 As Byte, ByRef XSUM2 As Byte) As Integer
        ' CRC of a received reply: buf(1 to cellcnt - 1) is the body and ETX.
        Dim CRC As Integer
        Dim i As Short
        For i = 1 To cellcnt - 1
            CRCByte(CRC, buf(i))
        Next
        XSUM1 = CByte(CRC And 255)
        XSUM2 = CByte(CRC \ 256)
        MakeCsCRCBin = CRC
    End Function

    ' MakeCsBin  -----------------------------------
    Public Function MakeCsBin(ByRef buf() As Byte, ByRef cellcnt As Short) As Short
        ' BCC of a received reply: the body is buf(1 to cellcnt - 2).
        Dim Sum As Integer
        Dim i As Short
        For i = 1 To cellcnt - 2
            Sum = Sum + buf(i)
        Next
        MakeCsBin = CShort((Sum * -1) And 255)
    End Function

    ' MakeBCC  -----------------------------------
    Public Function MakeBCC(ByRef Message As String, ByRef Check As String) As String
        ' The BCC of the message's bytes goes into Check as one character, and follows the
        ' message in the result.
        Dim Sum As Integer
        Dim i As Integer
        For i = 1 To Len(Message)
            Sum = Sum + Asc(Mid(Message, i, 1))
        Next
        Check = Chr((Sum * -1) And 255)
        MakeBCC = Message + Check
    End Function

    ' ValHex  -----------------------------------
    Public Function ValHex(ByRef HexStr As String) As Integer
        ValHex = CInt(Val("&H" & HexStr))
    End Function

    ' ParseAdd  -----------------------------------
    Public Function ParseAdd(ByRef Address As String, ByRef ABMemType As Short, ByRef ABFileNum As Integer, ByRef ABStartAdd As Integer, ByRef ABBit As Integer, ByRef WordIndex As Integer) As Short
        ' Splits an address such as N7:10, B3:0/5, B3/21, I:0/3, ST9:0 or T4:0.ACC. Returns -1
        ' when it parses and 94 when it does not. Bit 99 means no bit; a word index of 2 or 3
        ' picks .PRE or .ACC of a timer or counter.
        Dim Addr As String
        Dim Letters As String
        Dim Rest As String
        Dim FilePart As String
        Dim ElemPart As String
        Dim BitPart As String
        Dim p As Integer
        ParseAdd = 94
        Addr = UCase(Trim(Address))
        WordIndex = 0
        p = InStr(Addr, ".")
        If p > 0 Then
            Select Case Mid(Addr, p + 1)
                Case "PRE"
                    WordIndex = 2
                Case "ACC"
                    WordIndex = 3
                Case Else
                    Exit Function
            End Select
            Addr = Left(Addr, p - 1)
        End If
        p = 1
        Do While p <= Len(Addr) AndAlso Char.IsLetter(Addr, p - 1)
            p = p + 1
        Loop
        Letters = Left(Addr, p - 1)
        Rest = Mid(Addr, p)
        Select Case Letters
            Case "O" : ABMemType = 0 : ABFileNum = 0
            Case "I" : ABMemType = 1 : ABFileNum = 1
            Case "S" : ABMemType = 2 : ABFileNum = 2
            Case "B" : ABMemType = 3
            Case "T" : ABMemType = 4
            Case "C" : ABMemType = 5
            Case "R" : ABMemType = 6
            Case "N" : ABMemType = 7
            Case "F" : ABMemType = 8
            Case "A" : ABMemType = 9
            Case "D" : ABMemType = 10
            Case "ST" : ABMemType = 13
            Case Else
                Exit Function
        End Select
        If WordIndex > 0 And ABMemType <> 4 And ABMemType <> 5 Then Exit Function
        ' The file number, then ":element", then "/bit".
        BitPart = ""
        p = InStr(Rest, "/")
        If p > 0 Then
            BitPart = Mid(Rest, p + 1)
            Rest = Left(Rest, p - 1)
        End If
        p = InStr(Rest, ":")
        If p > 0 Then
            FilePart = Left(Rest, p - 1)
            ElemPart = Mid(Rest, p + 1)
        ElseIf BitPart <> "" Then
            FilePart = Rest
            ElemPart = "0"
        Else
            Exit Function
        End If
        If FilePart <> "" Then
            If Not IsWholeNumber(FilePart) Then Exit Function
            ABFileNum = CInt(FilePart)
        ElseIf ABMemType > 2 Then
            Exit Function
        End If
        If Not IsWholeNumber(ElemPart) Then Exit Function
        ABStartAdd = CInt(ElemPart)
        ABBit = 99
        If BitPart <> "" Then
            If Not IsWholeNumber(BitPart) Then Exit Function
            ABBit = CInt(BitPart)
            ' Without an element the bit counts on from word 0: B3/21 is word 1, bit 5.
            ABStartAdd = ABStartAdd + ABBit \ 16
            ABBit = ABBit Mod 16
        End If
        ParseAdd = -1
    End Function

    ' IsWholeNumber  -----------------------------------
    Private Function IsWholeNumber(ByVal Digits As String) As Boolean
        IsWholeNumber = Digits <> "" AndAlso Len(Digits) < 6 AndAlso Not Digits Like "*[!0-9]*"
    End Function

    ' ParseABAdd  -----------------------------------
    Public Function ParseABAdd(ByRef Address As String, ByRef ABMemType As Short, ByRef ABFileNum As Integer, ByRef ABStartAdd As Integer, ByRef ABBit As Integer) As Short
        Dim WordIndex As Integer
        ParseABAdd = ParseAdd(Address, ABMemType, ABFileNum, ABStartAdd, ABBit, WordIndex)
    End Function

    ' ColTagName  -----------------------------------
    Public Function ColTagName(ByRef TagName As Object) As Object
        ' The index of the tag in MESS, or Nothing.
        ColTagName = FindTag(TagName, False)
    End Function

    ' ColTagAddress  -----------------------------------
    Public Function ColTagAddress(ByRef TagAddress As Object) As Object
        ' The index of the first tag with this address, or Nothing.
        ColTagAddress = FindTag(TagAddress, True)
    End Function

    ' FindTag  -----------------------------------
    Private Function FindTag(ByVal Key As Object, ByVal ByAddress As Boolean) As Object
        Dim i As Integer
        FindTag = Nothing
        For i = 1 To UBound(MESS)
            If StrComp(If(ByAddress, MESS(i).REGAB, MESS(i).name), CStr(Key), CompareMethod.Text) = 0 Then Return i
        Next
    End Function

    ' Main  -----------------------------------
    Public Sub Main()
        ' Loads the tag table from ABTags.txt in dpath, one "name,address" a line.
        Dim Lines() As String
        Dim Fields() As String
        Dim i As Integer
        Lines = IO.File.ReadAllLines(dpath & "ABTags.txt")
        ReDim MESS(0)
        For i = 0 To UBound(Lines)
            Fields = Split(Lines(i), ",")
            If UBound(Fields) = 1 Then
                ReDim Preserve MESS(UBound(MESS) + 1)
                MESS(UBound(MESS)).name = Trim(Fields(0))
                MESS(UBound(MESS)).REGAB = Trim(Fields(1))
            End If
        Next
    End Sub

End Module

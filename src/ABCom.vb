' Drives PLC communication over the serial port MSComm2. LclReadPLC builds a request framed by DLE
' STX, ends it with a checksum tail and sends it. When bytes arrive, MSComm2_DataReceived hands
' them to ReadMRegResp, which waits for the DLE ACK in ReadAck, decodes the reply in DisplayReply
' and raises CommCompleteEx. Blocking reads (ReadPLC, ReadPLCV, ABReadPLC, ReadPLCP) store the
' parsed address parts in the shared p* fields that the reply code decodes with, then pump
' messages in ABReadPLCWait until Rdone returns to -1 or about 710 ms pass; ReadPLCNW and
' ReadDevice send and return at once. Writes go through WritePLC, ABWritePLC (float and
' signed-word conversion) and ABWritePLC2 into the same frame builder, while Rdone, Wnext,
' ReadPending and ReadLockOut mark an exchange in progress and Timer1 resets them after a stall of
' about two seconds.
Imports VB = Microsoft.VisualBasic
Imports System.Text

<System.Drawing.ToolboxBitmap(GetType(ABCom), "ABComNet.bmp")> _
Public Class ABCom

    Private Sub ABCom_InitProperties(ByVal Sender As Object, ByVal e As EventArgs) Handles Me.InitProperties

    End Sub

    ' Events  -----------------------------------------------------
    Public Event RS485ModeChange()
    Public Event ComHandshakingChange()
    Public Event SettingsChange()
    Public Event EnabledChange()
    Public Event RTSEnableChange()
    Public Event DTREnableChange()
    Public Event CommPortChange()
    Public Event ModBusModeChange()
    Public Event AddressChange()
    Public Event PLCTypeChange()
    Public Event PortOpenChange()
    Public Event NumOfReadRetriesChange()
    Public Event NumOfWriteRetriesChange()
    ''' <summary>
    ''' ModCom_Load fills each field from the enIODataType member of the same name, so each field
    ''' holds its own member's number (ioFloatLowByteFirst holds 3, for instance).
    ''' </summary>
    Public WordOrder As WordOrderStruct
    ''' <summary>
    ''' These are the working copies that the retry checks in ABReadPLC, ReadPLCP and ABWritePLC
    ''' read. Only the NumOfReadRetries and NumOfWriteRetries setters write them, so the defaults of
    ''' 2 held in the m_ fields reach these fields only once a setter has run.
    ''' </summary>
    Private vNumOfReadRetries As Short
    Private vNumOfWriteRetries As Short
    Public Structure WordOrderStruct
        Dim ioWord As Short                   ' data I/O word order   
        Dim ioDWord As Short            ' data I/O dword order
        Dim ioFloatHighByteFirst As Short ' data I/O float word order
        Dim ioFloatLowByteFirst As Short ' data I/O float word order
        Dim ioDFloatHighByteFirst As Short ' data I/O DFloat word order     
        Dim ioDFloatLowByteFirst As Short ' data I/O DFloat word order  
        Dim ioString As Short                ' data I/O string byte order    

    End Structure
    Enum enIODataType
        ioWord = 0             ' data I/O word order   
        ioDWord = 1
        ioFloatHighByteFirst = 2
        ioFloatLowByteFirst = 3
        ioDFloatHighByteFirst = 4
        ioDFloatLowByteFirst = 5
        ioString = 6               ' data I/O string byte order 
        ioScaledWord = 20             ' data I/O scaled word order : not supported      
        ioScaledDWord = 21
        ioScaledFloat = 22
        ioScaledDFloat = 23
        ioScaledString = 24
    End Enum
    ''' <summary>
    ''' Both values equal the float entries of enIODataType: HighByteFirst is 2 like
    ''' ioFloatHighByteFirst, and LowByteFirst is 3 like ioFloatLowByteFirst.
    ''' </summary>
    Friend Enum enWordOrder
        HighByteFirst = 2
        LowByteFirst = 3
    End Enum
    Public Enum EnModBusMode
        Rtu = 1
        Ascii = 2
        SlaveRtu = 3
        SlaveAscii = 4
    End Enum
    ''' <summary>
    ''' SendString and SendBytes act only on RTS and DTR, raising that line before each write. OFF,
    ''' Mode3 and Mode4 leave both lines untouched.
    ''' </summary>
    Public Enum EnRS485Mode
        OFF = 0
        RTS = 1
        DTR = 2
        Mode3 = 3
        Mode4 = 4
    End Enum
    ''' <summary>
    ''' LclReadPLC builds a file-type frame for any type other than EnPLC5 and EnUltra5000, and a
    ''' frame built around address text for those two. EnPLC5 also pairs float words in the opposite
    ''' order in DisplayReply, ABReadPLCWait and ABWritePLC.
    ''' </summary>
    Public Enum EnPLCType
        EnSLC500 = 1
        EnMicroLogix = 2
        EnPLC5 = 3
        EnUltra5000 = 4
    End Enum
    ''' <summary>
    ''' The Mode property copies this into CommErrorMode. EnBCC ends a frame with one checksum byte
    ''' from MakeBCC; EnCRC ends it with the two bytes from MakeBCCBytes2, and DisplayReply checks
    ''' replies the same way.
    ''' </summary>
    Public Enum EnMode
        EnBCC = 1
        EnCRC = 2
    End Enum
    Public Enum EnCommPorts
        COM1 = 0
        COM2 = 1
        COM3 = 2
        COM4 = 3
        COM5 = 4
        COM6 = 5
        COM7 = 6
        COM8 = 7
    End Enum
    Public Enum EnHandshake
        comNone = 0
        comXOnXoff = 1
        comRTS = 2
        comRTSXOnXOff = 3
    End Enum

    ''' <summary>
    ''' When True, ABReadPLCWait, ReadPLCNW, ReadDevice, WritePLC and WriteStringPLC send no frame.
    ''' They only set pBufPending, and the write entry points also store the request in the pBuf
    ''' fields.
    ''' </summary>
    Dim ScanReadEnable As Boolean
    Dim m_ScanWriteEnable As Boolean
    ''' <summary>
    ''' When True, SendBytes raises CommSendBytes with each outgoing frame and its length before
    ''' writing it.
    ''' </summary>
    Dim m_TriggerSendRecMessageEvent As Boolean = False

    ' Property Variables:
    Dim m_ModBusMode As EnModBusMode = EnModBusMode.Rtu
    Dim m_RS485Mode As EnRS485Mode = EnRS485Mode.OFF
    Dim m_PLCType As EnPLCType = EnPLCType.EnMicroLogix
    ''' <summary>
    ''' This is copied into PLCAdd, which LclReadPLC writes as the first byte after DLE STX.
    ''' File-type frames store it as a single byte, so values above 255 fail there.
    ''' </summary>
    Dim m_Address As Integer = 1
    ''' <summary>
    ''' This field is untyped. The Node property stores a Short here and copies it to PLCNode, which
    ''' becomes the second header byte of every frame.
    ''' </summary>
    Dim m_Node
    Dim m_NumOfReadRetries As Short = 2
    Dim m_NumOfWriteRetries As Short = 2
    ''' <summary>
    ''' Only the PortOpen setter writes this field; the getter reports MSComm2.IsOpen instead.
    ''' </summary>
    Dim m_PortOpen As Boolean = False
    ''' <summary>
    ''' The CommSettings property stores this text only. The port itself is configured through
    ''' CommBaudRate, CommParity, CommDataBits and CommStopBits.
    ''' </summary>
    Dim m_Settings As String
    Dim m_CommPort As String = "COM1"
    Dim m_Appearance As Short
    Dim m_BackColor As Integer
    Dim m_ForeColor As Integer
    Dim m_Enabled As Boolean
    Dim m_Font As Font
    Dim m_BackStyle As Short
    Dim m_BorderStyle As Short

    ''' <summary>
    ''' ReadMRegResp raises CommCompleteEx with the decoded values, start address, count, status
    ''' text and status code; Timer1 raises it with a one-element error report. CommEventModem comes
    ''' from MSComm2_DataReceived in modem mode, and CommSendBytes comes from SendBytes.
    ''' </summary>
    Event CommComplete(ByVal MdataMess As Object, ByVal ModNumType As Integer, ByVal MessQuan As Short)
    Event CommCompleteEx(ByVal CModData As Object, ByVal ModNumType As Integer, ByVal RegQuan As Short, ByVal ErrorStr As String, ByVal RespStatus As Short)
    Event CommEventModem(ByVal Eventstr As String, ByVal ModemData As Object, ByVal ModemDataStatus As Boolean)
    Event CommSendBytes(ByVal MdataMess As Object, ByVal MessQuan As Short)
    Event CommRecBytes(ByVal MdataMess As Object, ByVal MessQuan As Short)
    Event DblClick(ByVal Sender As Object, ByVal e As EventArgs)
    Event InitProperties(ByVal Sender As Object, ByVal e As EventArgs)

    Dim ErrorStr As String
    Dim RespStatus As Short
    Dim RespExpectedRetQuan As Short
    ''' <summary>
    ''' Holds the status text of the last exchange: ERRORBCC, ERRORSTATUS, ERRORTIMEOUT or
    ''' ERRORWaitForPLCReply from DisplayReply, Error no ACK from ReadMRegResp, or empty after a
    ''' good reply. ReadErrors returns it.
    ''' </summary>
    Dim MsgResp As String
    Dim ModBusModePub As Short
    Dim g(10) As Tags
    ''' <summary>
    ''' Set to each reply TNS that DisplayReply accepts. ABReadPLCWait reads result words from the
    ''' DataRespArr column this value names.
    ''' </summary>
    Dim LastLclTNS As Integer
    Dim m_Mode As Short = EnMode.EnCRC
    Dim CModData(500) As Object
    ''' <summary>
    ''' Register image indexed directly by register address, so addresses 0 to 65535 fit.
    ''' SetModData, ReadModData and IOData use it.
    ''' </summary>
    Dim ModData(65535) As Integer  ' reading response array variable
    Dim FloatReadWrite As Boolean = False
    Dim FuncName As String
    Dim MainProgramName As String
    Dim reply As String
    ''' <summary>
    ''' Rdone is 0 while a frame sent by LclReadPLC awaits its reply, and -1 when idle.
    ''' ReadMRegResp, Timer1, the wait in WritePLC and the DataCommBusy setter return it to -1.
    ''' </summary>
    Dim Rdone As Short
    Dim Wdone As Short
    ''' <summary>
    ''' Wnext is -1 while a write is in flight. WritePLC, WriteStringPLC and WritePLCString set it,
    ''' ReadMRegResp clears it, and ABReadPLCWait abandons its wait with 88 when it sees -1.
    ''' </summary>
    Dim Wnext As Short
    ''' <summary>
    ''' LclReadPLC stamps this just before a frame goes out, and Timer1 stamps it after a reset.
    ''' Timer1 measures its two-second stall from it.
    ''' </summary>
    Dim RWdoneTimer As Date
    Dim WriteWaitTimer As Date
    Dim Rpending As Short
    Dim Rnext As Short
    Dim gl As Short
    Dim debug1
    Dim Pub_ioType As Short
    Dim Offset As Integer
    Dim MOD_FUNC As Short
    Dim ModExAddMode As Boolean
    Dim ModFuncEx As Short
    Dim ModAdr As Short
    Dim ModAdd As Short
    Dim resp(100) As Integer
    Dim NumOfPtsToRead As Short
    Dim PLCAdd As Short
    ''' <summary>
    ''' Set when a request is queued instead of sent; ReadMRegResp clears it after raising
    ''' CommCompleteEx.
    ''' </summary>
    Dim pBufPending As Boolean
    Dim ReStartScan As Boolean
    Dim BuffAddress(50)
    Dim BuffValue(50) As Integer
    Dim BuffIncr As Short
    Dim BuffPtr As Short
    Dim GES
    Dim Current_Part_Num
    Dim Fault As Short
    Dim ClrFlt As Short
    Dim FAULT_PART As Short
    Dim failure_reason
    Dim NumOfWrites As Integer
    Dim NumOfWResps As Integer
    Dim NumOfRResps As Integer
    Dim NumOfReads As Integer
    Dim loop_knt As Short
    ''' <summary>
    ''' Counts stalled or timed-out exchanges. ReadPLC, ReadPLCV and ABReadPLCWait add to it and
    ''' wrap it at 999. Timer1 adds to it on each reset; once it passes 4, Timer1 reports a read
    ''' error and sets it to 0.
    ''' </summary>
    Dim RWdoneCnts As Short
    Dim ModbusPlus As Short
    Dim PLC_Type As Short
    Dim RWTimer As Date
    Dim RespTimer As Date
    Dim RespDiffTime As Double
    Dim RWTimerT As Date
    Dim RespTimerT As Date
    Dim RespDiffTimeT As Double
    Dim dumtsts As Short
    Dim dumtstr As Short
    ''' <summary>
    ''' WritePLCString sets this for the length of a string write; ReadMRegResp clears it only when
    ''' ReStartScan is set.
    ''' </summary>
    Dim StopScan As Boolean
    Dim LogEnabled As Short
    Dim ModCommComplete As Boolean
    ''' <summary>
    ''' Busy flag for the blocking entry points. ReadPLC and ReadPLCV wait up to 710 ms for it to
    ''' clear, ReadPLCP returns 95 while it is set, and WritePLC waits on Rdone when it is set.
    ''' </summary>
    Dim ReadLockOut As Boolean
    Dim RespModErr As Short
    Dim pBufAddress
    Dim pBufReadValue
    Dim pBufReadSize As Short
    Dim gsctmr As Single
    ''' <summary>
    ''' While this is False, ReadMRegResp raises CommCompleteEx, and DisplayReply reduces each value
    ''' to one bit when a bit was addressed.
    ''' </summary>
    Dim ReadScanLast As Boolean
    ''' <summary>
    ''' These are passed in the error report Timer1 raises through CommCompleteEx. On a reset,
    ''' Timer1 also copies ReadLastDevice into ReadDeviceError.
    ''' </summary>
    Dim ReadLastDevice As Short
    Dim ReadLastAddress
    Dim ReadDeviceError
    Dim ModemConnectedStatus As Boolean
    Dim ModemCarrierDetectStatus As Boolean
    ''' <summary>
    ''' Element 0 holds the last string written by SendString or the last text received in modem
    ''' mode. The array is the ModemData argument of CommEventModem.
    ''' </summary>
    Dim ModemData(20)
    ''' <summary>
    ''' Routes MSComm2_DataReceived: True sends incoming text to CommEventModem, and False sends it
    ''' to ReadMRegResp. SendToComm and SendToCommMod set it, and LclReadPLC clears it before each
    ''' frame.
    ''' </summary>
    Dim ModemInitMode As Boolean
    Dim StartTme As Double

    ' ModCom_Load Event -------------------------------------------------------
    Private Sub ModCom_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' These are DLE pairs used in framing. SendACK writes DLEACK after each reply is handled.
        DLESTX = Chr(16) & Chr(2)
        DLEETX = Chr(16) & Chr(3)
        DLEACK = Chr(16) & Chr(6)

        WordOrder.ioWord = enIODataType.ioWord
        WordOrder.ioFloatLowByteFirst = enIODataType.ioFloatLowByteFirst
        WordOrder.ioFloatHighByteFirst = enIODataType.ioFloatHighByteFirst
        WordOrder.ioDFloatLowByteFirst = enIODataType.ioDFloatLowByteFirst
        WordOrder.ioDFloatHighByteFirst = enIODataType.ioDFloatHighByteFirst
        WordOrder.ioString = enIODataType.ioString
        ' PubPLCType and PLCAdd are working copies of the PLCType and Address properties, and the
        ' property setters keep them in step after load.
        PubPLCType = m_PLCType
        PLCAdd = m_Address

        Rdone = -1

        ModBusModePub = m_ModBusMode
        dpath = ""


        SystemPath = SystemDirectory()
        CheckKeycodes()
        ' DemoTime starts the clock for the demo check in the read and write entry points. When
        ' ProtectOn is -1, they refuse with a message once DateDiff counts more than two hour
        ' boundaries since this time; starting at 10:59, that first happens at 13:00.
        DemoTime = VB.Now


        ' UserControl_Initialize disables all three timers, so it must run before the design-mode
        ' check below, which turns Timer1 back on at run time.
        Call UserControl_Initialize()

        ' With these settings, SerialPort Read and Write calls throw TimeoutException after 500
        ' ms. ReceiveComm and ReceiveCommAB rely on this bound.
        MSComm2.ReadTimeout = 500
        MSComm2.WriteTimeout = 500

        ' At run time the control is hidden and Timer1 runs as the stall watchdog. In the designer
        ' no timer runs.
        If Me.DesignMode = False Then
            Visible = False
            Timer1.Enabled = True
        Else
            Timer1.Enabled = False
            Timer2.Enabled = False
            Timer3.Enabled = False
        End If

        Rdone = -1
        Wdone = -1
        ClrFlt = 0


    End Sub

    ' ReadModRegs_rtu  -----------------------------------
    Private Function ReadModRegs_rtu(ByRef slave As Short, ByRef Add As Object, ByRef NumOfRegs As Short) As Short
    End Function

    ' this variable is utilized to wait for the completition of a previous call before allowing another read or write



    ' DataCommBusyProperty -----------------------------------
    Public Property DataCommBusy() As Boolean
        Get
            ' Reports busy unless Rpending is 0, Rdone and Wdone are idle and Wnext is 0. Reading
            ' the property also stores the answer in ReadLockOut, so a get while everything is
            ' idle clears a lockout left set.
            If Rpending = 0 And Rdone = -1 And Wdone = -1 And Wnext = 0 Then
                ReadLockOut = False
            Else
                ReadLockOut = True
            End If
            DataCommBusy = ReadLockOut
        End Get
        Set(ByVal New_ReadLockOut As Boolean)
            ' Setting False forces every marker to idle, which ends the Rdone and ReadLockOut
            ' waits in ReadPLC, ReadPLCV and WritePLC. Setting True only sets ReadLockOut.
            ReadLockOut = New_ReadLockOut
            If New_ReadLockOut = False Then
                Rpending = 0
                Rdone = -1
                Wdone = -1
                Wnext = 0
            End If
        End Set
    End Property

    ' CommPortProperty -----------------------------------
    <System.ComponentModel.Description("Comm port name "), _
     System.ComponentModel.Editor(GetType(SelectedEditor), GetType(System.Drawing.Design.UITypeEditor)), _
     System.ComponentModel.Category("Settings for Comm Port")> _
    Public Property CommPort() As String
        Get
            CommPort = m_CommPort
        End Get
        Set(ByVal New_CommPort As String)
            ' m_CommPort changes and CommPortChange is raised before PortName is assigned.
            ' SerialPort refuses a new PortName while the port is open, and by then the field
            ' already holds the new name.
            m_CommPort = New_CommPort
            RaiseEvent CommPortChange()
            MSComm2.PortName = m_CommPort
        End Set
    End Property

    ' Data Transfer PLCTypeProperty
    Public Property PLCType() As EnPLCType
        Get
            PLCType = m_PLCType
        End Get
        Set(ByVal ct As EnPLCType)
            ' PubPLCType keeps a copy for the code that builds frames and decodes replies.
            m_PLCType = ct
            PubPLCType = m_PLCType
        End Set
    End Property
    ' PortOpenProperty
    Public Property PortOpen() As Boolean
        Get
            ' Reports the real port state rather than m_PortOpen.
            PortOpen = MSComm2.IsOpen

        End Get
        Set(ByVal NewPortOpen As Boolean)
            m_PortOpen = NewPortOpen
            ' Setting True opens the port, or shows a message if it is already open. Setting False
            ' only records the value and leaves the port as it is.
            If m_PortOpen = True Then
                If MSComm2.IsOpen = False Then
                    MSComm2.Open()
                Else
                    MsgBox("port already open")
                End If
            End If
        End Set
    End Property
    ' ModeProperty of data mode CRC or BCC
    Public Property Mode() As EnMode
        Get
            ' Both get and set copy the mode into CommErrorMode, which LclReadPLC and DisplayReply
            ' test when building and checking checksums.
            Mode = m_Mode
            CommErrorMode = m_Mode
        End Get
        Set(ByVal New_Mode As EnMode)
            m_Mode = New_Mode
            CommErrorMode = m_Mode
        End Set
    End Property
    ' NumOfReadRetriesProperty
    Public Property NumOfReadRetries() As Short
        Get
            NumOfReadRetries = m_NumOfReadRetries
        End Get
        Set(ByVal NewNumOfReadRetries As Short)
            ' The event is raised before vNumOfReadRetries is updated, so a handler that starts a
            ' read still works with the old retry count.
            m_NumOfReadRetries = NewNumOfReadRetries
            RaiseEvent NumOfReadRetriesChange()
            vNumOfReadRetries = m_NumOfReadRetries
        End Set
    End Property
    ' NumOfWriteRetriesProperty
    Public Property NumOfWriteRetries() As Short
        Get
            NumOfWriteRetries = m_NumOfWriteRetries
        End Get
        Set(ByVal NewNumOfWriteRetries As Short)
            ' As for reads, the event comes before vNumOfWriteRetries takes the new count.
            m_NumOfWriteRetries = NewNumOfWriteRetries
            RaiseEvent NumOfWriteRetriesChange()
            vNumOfWriteRetries = m_NumOfWriteRetries
        End Set
    End Property
    ' CommBaudRateProperty
    <System.ComponentModel.Editor(GetType(SelectedEditor), GetType(System.Drawing.Design.UITypeEditor)), _
     System.ComponentModel.Description("Comm Baudrate "), _
     System.ComponentModel.Category("Settings for Comm Port")> _
    Public Property CommBaudRate() As Integer
        Get
            ' The port properties here read and write MSComm2 directly, so they take effect at
            ' once, also on an open port, and always report the port's current values.
            CommBaudRate = MSComm2.BaudRate
        End Get
        Set(ByVal Rate As Integer)
            MSComm2.BaudRate = Rate
            RaiseEvent SettingsChange()
        End Set
    End Property

    'CommStopBitsProperty
    <System.ComponentModel.Description("Comm StopBits "), _
     System.ComponentModel.Category("Settings for Comm Port")> _
    Public Property CommStopBits() As System.IO.Ports.StopBits
        Get
            CommStopBits = MSComm2.StopBits
        End Get
        Set(ByVal Cstopbits As System.IO.Ports.StopBits)
            MSComm2.StopBits = Cstopbits
            RaiseEvent SettingsChange()
        End Set
    End Property
    ' CommParityProperty
    <System.ComponentModel.Description("Comm Parity "), _
     System.ComponentModel.Category("Settings for Comm Port")> _
    Public Property CommParity() As System.IO.Ports.Parity
        Get
            CommParity = MSComm2.Parity
        End Get
        Set(ByVal CParity As System.IO.Ports.Parity)
            MSComm2.Parity = CParity
            RaiseEvent SettingsChange()
        End Set
    End Property
    ' CommDataBitsProperty
    <System.ComponentModel.Category("Settings for Comm Port"), _
     System.ComponentModel.Description("Comm DataBits "), _
     System.ComponentModel.Editor(GetType(SelectedEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property CommDataBits() As Integer

        Get
            CommDataBits = MSComm2.DataBits
        End Get
        Set(ByVal CDataBits As Integer)
            MSComm2.DataBits = CDataBits
            RaiseEvent SettingsChange()
        End Set
    End Property
    ' CommDTREnableProperty
    Public Property CommDTREnable() As Boolean
        Get
            CommDTREnable = MSComm2.DtrEnable
        End Get
        Set(ByVal newValue As Boolean)
            MSComm2.DtrEnable = newValue
            RaiseEvent DTREnableChange()
        End Set
    End Property
    ' CommSettingsProperty
    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.Description("Comm port Settings "), _
     System.ComponentModel.Editor(GetType(SelectedEditor), GetType(System.Drawing.Design.UITypeEditor)), _
     System.ComponentModel.Category("Settings for Comm Port")> _
    Public Property CommSettings() As String
        Get
            CommSettings = m_Settings
        End Get
        Set(ByVal New_Settings As String)
            ' The value is stored only; nothing in this class applies it to the port.
            m_Settings = New_Settings
        End Set
    End Property
    ' CommRTSEnableProperty
    Public Property CommRTSEnable() As Boolean
        Get
            CommRTSEnable = MSComm2.RtsEnable
        End Get
        Set(ByVal newValue As Boolean)
            ' In RS485 RTS mode, SendString and SendBytes also switch RTS around each write,
            ' overriding the value set here.
            MSComm2.RtsEnable = newValue
            RaiseEvent RTSEnableChange()
        End Set
    End Property

    Public Property TriggerSendRecMessageEvent() As Boolean
        Get
            TriggerSendRecMessageEvent = m_TriggerSendRecMessageEvent
        End Get
        Set(ByVal RecSend As Boolean)
            m_TriggerSendRecMessageEvent = RecSend
        End Set
    End Property
    ' CommHandshakingProperty
    <System.ComponentModel.Category("Settings for Comm Port"), _
     System.ComponentModel.Description("Comm HandshakingType ")> _
    Public Property CommHandshaking() As System.IO.Ports.Handshake
        Get
            CommHandshaking = MSComm2.Handshake

        End Get
        Set(ByVal NewHandshaking As System.IO.Ports.Handshake)
            MSComm2.Handshake = NewHandshaking
            RaiseEvent ComHandshakingChange()
        End Set
    End Property

    ' AddressProperty
    Public Property Address() As Integer
        Get
            Address = m_Address
        End Get
        Set(ByVal ad As Integer)
            ' The AddressChange event is raised first; PLCAdd then takes the new address for the
            ' next frame.
            m_Address = ad
            RaiseEvent AddressChange()
            PLCAdd = m_Address
        End Set
    End Property
    ' NodeProperty 
    Public Property Node() As Short
        Get
            Node = m_Node
        End Get
        Set(ByVal newValue As Short)
            ' The value is copied to PLCNode, which LclReadPLC places after the address byte.
            m_Node = newValue
            PLCNode = m_Node
        End Set
    End Property
    'RS485ModeProperty 
    Public Property RS485Mode() As EnRS485Mode
        Get
            RS485Mode = m_RS485Mode
        End Get
        Set(ByVal rs485sel As EnRS485Mode)
            ' Takes effect on the next SendString or SendBytes; nothing else is switched here.
            m_RS485Mode = rs485sel
            RaiseEvent RS485ModeChange()

        End Set
    End Property

    '  ====================================
    '  CONTROL VERIFICATION ROUTINES
    '  ====================================
    Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
        ' Watchdog driven by Timer1. It first reports a read error through CommCompleteEx once
        ' more than four stalls have been counted. Then, if an exchange is outstanding and
        ' RWdoneTimer is two DateDiff seconds old, it returns Rdone, Wdone, Rpending and Rnext to
        ' idle, drops unread input and reports another read error. DateDiff counts second
        ' boundaries, so a stall starting at 10:00:00.9 can be reset at 10:00:02.0, 1.1 s later.
        ' Wnext and ReadLockOut are left as they are.
        Dim BuffAdd() As Object
        Dim GFIL As Integer
        Dim CurrTime As Date
        ReDim BuffAdd(10)
        If Me.DesignMode = True Then Exit Sub
        Dim ErrStr As String
        Dim ssc4 As Short
        Dim devz As Short
        ErrStr = "Read error" : devz = 0
        ' Each error report carries ReadLastDevice in element 1, ReadLastAddress as the address, a
        ' count of 1, the text Read error and status 0.
        If RWdoneCnts > 4 Then
            RWdoneCnts = 0
            ErrStr = "Read error"
            ErrorStr = "Read error"
            BuffAdd(1) = ReadLastDevice
            GFIL = ReadLastAddress
            RaiseEvent CommCompleteEx(BuffAdd, GFIL, 1, ErrStr, devz)
        End If
        CurrTime = Now
        If Rdone = -1 And Wdone = -1 Then Exit Sub
        If DateDiff(DateInterval.Second, RWdoneTimer, CurrTime) >= 2 Then
            ' Keep from locking everything up in case "Rdone" never gets set back to -1
            ReadDeviceError = ReadLastDevice
            RWdoneCnts += 1
            Rdone = -1
            Wdone = -1
            Rpending = 0
            Rnext = 0
            ' Restarting RWdoneTimer makes the next reset wait another two seconds if the markers
            ' are set again.
            RWdoneTimer = Now

            ssc4 = MSComm2.BytesToRead
            MSComm2.DiscardInBuffer()
            BuffAdd(1) = ReadLastDevice
            GFIL = ReadLastAddress
            ErrStr = "Read error"
            ErrorStr = "Read error"
            RaiseEvent CommCompleteEx(BuffAdd, GFIL, 1, ErrStr, devz)
        End If
        Exit Sub
    End Sub

    Private Sub Timer2_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer2.Tick

    End Sub

    Private Sub Timer3_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer3.Tick

    End Sub

    Private Sub ModCom_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Enter

    End Sub

    Private Sub ModCom_GotFocus(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.GotFocus


    End Sub


    '  ====================================
    '  CONTROL EVENT ROUTINES
    '  ====================================

    ' UserControl_Initialize Event -------------------------------------------------------
    Private Sub UserControl_Initialize()
        ' Called from ModCom_Load before Timer1 is started. The 40 by 37 size matches Paint,
        ' Resize and SizeRes, which all pin it.
        Timer1.Enabled = False
        Timer2.Enabled = False
        Timer3.Enabled = False
        Me.Width = 40
        Me.Height = 37
        Rdone = -1
        Wdone = -1
        ClrFlt = 0
        PLCAdd = m_Address
    End Sub

    ' UserControl_InitProperties Event -------------------------------------------------------
    Private Sub UserControl_InitProperties()

    End Sub
    ''' <summary>
    ''' Paint and Resize both force the 40 by 37 size, so the host cannot resize the control.
    ''' </summary>
    Private Sub ModCom_Paint(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Me.Width = 40
        Me.Height = 37
    End Sub
    '' UserControl_ReadProperties Event -------------------------------------------------------
    Private Sub UserControl_ReadProperties(ByRef PropBag)


    End Sub

    Private Sub ModCom_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
        Me.Width = 40
        Me.Height = 37
    End Sub
    Private Sub UserControl_Show()
        Timer1.Enabled = False
        Timer2.Enabled = False
        Timer3.Enabled = False
    End Sub

    '' UserControl_WriteProperties Event -------------------------------------------------------
    Private Sub UserControl_WriteProperties(ByRef PropBag)

    End Sub
    Public Function ReadPLCMod(ByRef Address As String, ByRef ReadValue() As Double, Optional ByRef ReadSize As Object = Nothing, Optional ByRef ioType As Short = 0) As Short

    End Function
    Public Function ReadPLCString(ByRef Address As String, ByRef ReadValueStr As String, Optional ByRef ReadSize As Object = Nothing) As Short

    End Function
    Public Function ReadDeviceMod(ByRef Address As String, Optional ByRef ReadSize As Short = 0, Optional ByRef ioType As Short = 0) As Short

    End Function


    Private Sub start()

    End Sub

    ' SizeRes Subroutine

    Public Sub SizeRes(ByRef Width As Single, ByRef Height As Single)
        ' The requested width and height are ignored, and the size stays 40 by 37.
        Me.Width = 40
        Me.Height = 37

    End Sub
    ''' <summary>
    ''' Writes one character. With SerialPort's default ASCII encoding, codes above 127 go out as
    ''' question marks.
    ''' </summary>
    Private Function SendChar(ByRef Channel As Object, ByRef ch As Short)
        MSComm2.Write(Chr(ch))
        SendChar = 0

    End Function
    Private Sub SendString(ByRef Channel As Object, ByRef line1 As String)
        ' Records the text in ModemData(0) and, in RS485 mode, raises RTS or DTR before writing.
        ' RTS is dropped again only if BytesToWrite reads 0 right after Write returns; if bytes
        ' are still queued, it stays raised. DTR is not dropped in this method.
        ModemData(0) = line1
        If m_RS485Mode = EnRS485Mode.RTS Then
            MSComm2.RtsEnable = True
        ElseIf m_RS485Mode = EnRS485Mode.DTR Then
            MSComm2.DtrEnable = True
        End If
        MSComm2.Write(line1)
        If m_RS485Mode = EnRS485Mode.RTS AndAlso MSComm2.BytesToWrite < 1 Then
            MSComm2.RtsEnable = False
        End If
    End Sub
    Private Sub SendBytes(ByRef Channel As Object, ByRef msgb() As Byte, ByVal bytSize As Integer)
        ' Handles the lines the same way as SendString, but for a byte buffer. Only the first
        ' bytSize bytes of msgb are written, and CommSendBytes, when enabled, receives the whole
        ' array with that count.
        If m_TriggerSendRecMessageEvent = True Then
            RaiseEvent CommSendBytes(msgb, bytSize)
        End If

        If m_RS485Mode = EnRS485Mode.RTS Then
            MSComm2.RtsEnable = True
        ElseIf m_RS485Mode = EnRS485Mode.DTR Then
            MSComm2.DtrEnable = True
        End If
        MSComm2.Write(msgb, 0, bytSize)
        If m_RS485Mode = EnRS485Mode.RTS AndAlso MSComm2.BytesToWrite < 1 Then
            MSComm2.RtsEnable = False
        End If
    End Sub
    Public Function WritePLCMod(ByRef pstr As String, ByRef ABValue As Object, Optional ByRef ReadSize As Short = 0, Optional ByRef ioType As Short = 0) As Short

    End Function
    ''' <summary>
    ''' Packs the string into 16-bit words with the first character in the high byte, appends a
    ''' zero word, and writes them as words. ASCIIEncoding turns characters outside 0 to 127
    ''' into "?".
    ''' </summary>
    Public Function WritePLCString(ByRef pstr As String, ByRef WriteValueStr As String, Optional ByRef ReadSize As Short = 0) As Short
        Dim ColNum As Integer
        Dim AnB() As Byte
        Dim Adat As Integer
        Dim AnB2() As Object
        Dim encoding1 As ASCIIEncoding
        Dim temp1 As Integer
        Dim i As Integer
        Dim temp2 As Integer
        Dim tsTTime As String
        Dim ANB1 As Short
        ' A closed port returns 123 before any flag is touched.
        If MSComm2.IsOpen = False Then
            MsgBox("Comm port not open")
            Return 123
        End If
        ' StopScan and Wnext mark the write, and Wnext at -1 also makes a blocking read in
        ' ABReadPLCWait give up with 88. StopScan is cleared after the write, and Wnext is cleared
        ' by ReadMRegResp when the reply is handled.
        StopScan = True
        Wnext = -1
        ' When ProtectOn is -1 and the demo period has passed, the write is refused with a message
        ' and the function returns 0.
        If ProtectOn = -1 AndAlso DateDiff(DateInterval.Hour, DemoTime, Now) > 2 Then
            tsTTime = "DEMO TIMED OUT,  please contact Vender: "
            MsgBox(tsTTime)
        Else
            encoding1 = New ASCIIEncoding
            AnB = encoding1.GetBytes(WriteValueStr)
            ColNum = encoding1.GetByteCount(WriteValueStr)
            ' Counts words, rounding up. For ABC, ColNum is 3 and ANB1 is 2: word 1 is 65 * 256 +
            ' 66 = 16706, word 2 is 67 * 256 + 0 = 17152, and the terminating zero is word 3.
            ANB1 = CShort(ColNum \ 2 + ColNum Mod 2)
            Adat = 1
            ' Words start at index 1, so the 201-element array holds at most 199 data words plus
            ' the terminator, which is 398 characters.
            ReDim AnB2(200)
            For i = 1 To ANB1
                temp1 = AnB(2 * i - 2)
                temp1 = temp1 * 256
                If 2 * i - 1 < ColNum Then
                    temp2 = AnB(2 * i - 1)
                Else
                    temp2 = 0
                End If
                AnB2(Adat) = temp1 + temp2
                Adat = Adat + 1
            Next
            AnB2(Adat) = 0
            ' ReadSize is ByRef, so the caller receives the word count including the terminator, 3
            ' for ABC.
            ReadSize = CShort(Adat)
            ' ABWritePLC2 reports -1 once the frame is handed to the port, so on success this
            ' result is -1 before any reply arrives.
            WritePLCString = ABWritePLC(pstr, AnB2, ReadSize)
            StopScan = False
        End If

    End Function


    ' WriteModMulReg_Rtu subroutine  -----------------------------------
    ' writes multiple registers using function code 10
    Private Function WriteModMulReg_Rtu(ByRef slave As Short, ByRef Add As Object, ByRef values As Object, ByRef NumOfRegs As Short)

    End Function

    ' WriteModReg_Rtu subroutine  -----------------------------------
    ' uses function code 6 to write 1 value to one register
    Private Function WriteModReg_Rtu(ByRef slave As Short, ByRef Add As Object, ByRef value As Integer) As Short

    End Function

    ' LongFloatToDecMod  -----------------------------------
    Public Function LongFloatToDecMod(ByRef dlong1 As Integer, ByRef dlong2 As Integer) As Single
        ' Rebuilds an IEEE 754 single from two 16-bit words. dlong1 carries the sign in bit 15,
        ' the biased exponent in bits 14 to 7 and the top 7 fraction bits; dlong2 carries the low
        ' 16 fraction bits. The implied leading 1 is added as bit 7, and each set bit contributes
        ' 2 to the power (exponent - 127 - position). For 1.0, dlong1 is 16256 and dlong2 is 0:
        ' the exponent is 127, only the implied bit is set, and the sum is 2^0 = 1.
        Dim BitVal As Integer
        Dim Fexp As Integer
        Dim ExpPwr As Short
        Dim Twoexp As Double
        Dim i As Short
        Dim mtemp As Integer
        Dim MqQuan As Short
        Dim Signflag As Short

        ' Two zero words give 0. Any other input, including exponent 0 or 255, goes through the
        ' same sum with the implied bit added.
        If dlong1 = 0 And dlong2 = 0 Then
            LongFloatToDecMod = 0.0
            Exit Function
        End If
        LongFloatToDecMod = 0.0
        If (dlong1 And 32768) > 0 Then   '  bit  15
            Signflag = -1
        Else
            Signflag = 1
        End If
        ' Mask 32640 selects bits 14 to 7, and dividing by 128 shifts them down. For -2.5, dlong1
        ' is 49184: the exponent is 128, the fraction bits give mtemp 160 (bits 7 and 5), the sum
        ' is 2^1 + 2^-1 = 2.5, and the sign makes it -2.5.
        Fexp = (dlong1 And 32640) \ 128

        mtemp = dlong1 And 127
        mtemp = mtemp Or 128

        ExpPwr = CShort(Fexp - 127)
        i = 0
        Do While i < 8
            MqQuan = ExpPwr - i
            BitVal = CInt(mtemp And Math.Pow(2, (7 - i)))
            If BitVal > 0 Then
                Twoexp = Math.Pow(2, MqQuan)
                LongFloatToDecMod = LongFloatToDecMod + Twoexp
            End If
            i = i + 1
        Loop
        i = 0
        ' The low word continues the same powers. Its bit 15 follows the last fraction bit of the
        ' high word, so position i here is worth 2^(ExpPwr - 8 - i).
        Do While i < 16
            MqQuan = ExpPwr - (i + 8)
            BitVal = CInt(dlong2 And Math.Pow(2, (15 - i)))
            If BitVal > 0 Then
                Twoexp = Math.Pow(2, MqQuan)
                LongFloatToDecMod = LongFloatToDecMod + Twoexp
            End If
            i = i + 1
        Loop
        LongFloatToDecMod = LongFloatToDecMod * Signflag
    End Function

    ' ReadFloatPLCMod  -----------------------------------
    Private Function ReadFloatPLCMod(ByRef addr As Object, ByRef ReadValue As Object, Optional ByRef ReadSize As Object = Nothing) As Short

    End Function

    Private Sub ReadMRegRespMod()

    End Sub

    Private Sub ReadMRegRespmbp()

    End Sub

    Private Function writemodreg_wait(ByRef slave As Short, ByRef Address As Object, ByRef value As Object, ByRef ReadSize As Short) As Short

    End Function
    Private Function WritePLC_Mod(ByRef Address As Object, ByRef w_data As Object, Optional ByRef ReadSize As Short = 0, Optional ByRef ioType As Short = 0) As Short

    End Function
    ' MakeLRC Function
    Public Function MakeLRC(ByRef msg As String) As String
        ' Sums the ValHex values of the two-character pairs from position 2 onward, so a
        ' one-character prefix is skipped. It returns the two's complement of the low byte as two
        ' hex digits. If the pairs give 1 and 3, the sum 4 becomes (-4 And 255) = 252, written FC.
        ' Right with the 00 prefix keeps a leading zero, so a sum of 246 gives 0A.
        Dim i As Integer
        Dim kp As Short
        Dim StoreLRC As Integer
        i = 2
        For kp = i To Len(msg) Step 2
            StoreLRC = StoreLRC + ValHex(Mid(msg, kp, 2))
        Next kp
        MakeLRC = VB.Right("00" + Hex$((StoreLRC * -1) And 255), 2)
    End Function
    ' WriteFloatPLCMod  -----------------------------------
    Private Function WriteFloatPLCMod(ByRef pstr As String, ByRef ABValue As Object, Optional ByRef ReadSize As Object = Nothing) As Short

    End Function
    'ReadPLCValueMod Function
    Public Function ReadPLCValueMod(ByRef Address As String, ByRef ResponseValue() As Double, Optional ByRef NumOfRegs As Short = 0, Optional ByRef ioType As Short = 0, Optional ByRef IOIdx As Integer = 0) As Short
    End Function
    ''' <summary>
    ''' Puts the control in modem mode so replies go to CommEventModem, and lowers the receive
    ''' threshold to 1 so each arriving byte can raise DataReceived. LclReadPLC leaves modem mode
    ''' again.
    ''' </summary>
    Public Sub SendToCommMod(ByRef line1 As String)
        ModemInitMode = True
        MSComm2.ReceivedBytesThreshold = 1 ' raise event after 1 byte(s)
        MSComm2.Write(line1)
    End Sub
    ''' <summary>
    ''' Drops both port buffers, so any reply bytes not yet handled are lost.
    ''' </summary>
    Public Sub ClearCommPort()
        MSComm2.DiscardInBuffer()
        MSComm2.DiscardOutBuffer()
    End Sub
    ' MakeLRCBytes Function
    Private Function MakeLRCBytes(ByRef num() As Byte, ByRef quan As Short) As Integer
        ' Sums num(0) to num(quan / 2 - 2) and returns the two's complement of the low byte; for
        ' quan 10 that covers bytes 0 to 3. For bytes 1, 2, 3 and 4, the sum 10 gives (-10 And
        ' 255) = 246.
        Dim StoreLRC As Integer
        Dim kp As Short
        For kp = 0 To (quan / 2 - 2)
            StoreLRC = StoreLRC + num(kp)
        Next kp
        MakeLRCBytes = (StoreLRC * -1) And 255
    End Function
    ' ReceiveComm  -----------------------------------
    Public Function ReceiveComm()
        ' Returns one byte as an Integer. ReadByte waits up to ReadTimeout (500 ms) and then
        ' throws TimeoutException.
        Dim cRead As Object
        cRead = MSComm2.ReadByte
        ReceiveComm = cRead
    End Function
    ' ForceModData Subroutine
    Public Sub ForceModData(ByRef Add As Object, ByRef value As Integer)

    End Sub
    ' WriteQuePLC Subroutine
    Private Sub WriteQuePLC(ByRef qBuffAddress As Object, ByRef qBuffValue As Integer)

    End Sub
    ' ReadModSlvResp  -----------------------------------
    Private Sub ReadModSlvResp()

    End Sub


    ' RespModSlv_rtu subroutine  -----------------------------------
    Private Sub RespModSlv_rtu(ByRef Address As Integer, ByRef NumOfRegs As Short, ByRef DataMod As Integer, ByRef WriteType As Boolean, ByRef WModFunc As Short)

    End Sub

    ' ReadModData Function
    Public Function ReadModData(ByRef Address As Object, ByRef MData As Object, Optional ByRef NumOfReg As Short = 0) As Object
        ' Copies NumOfReg registers from ModData, starting at Address, into MData(1) onward; a
        ' count of 0 means one register. Address 100 with 3 registers fills MData(1) to MData(3)
        ' from registers 100 to 102. The address plus the count must stay within 0 to 65535.
        Dim IndxStp As Short
        Dim Indx As Integer
        Dim IOffset As Integer
        IOffset = CInt(Address)
        If IsNothing(NumOfReg) Then NumOfReg = 1
        If NumOfReg = 0 Then NumOfReg = 1
        For IndxStp = 1 To NumOfReg
            Indx = (IndxStp - 1)
            IOffset = CInt(Address) + Indx
            MData(IndxStp) = ModData(IOffset)
        Next
    End Function
    ' SetModData Function
    Public Function SetModData(ByRef Address As Object, ByRef MData As Object)
        ' Address must lie in 0 to 65535, and MData must convert to Integer; CInt rounds a
        ' fraction to the nearest even number, so 2.5 stores 2.
        Dim IOffset As Integer
        IOffset = CInt(Address)
        ' ModData holds every register address, 0 to 65535.
        ModData(IOffset) = CInt(MData)
    End Function
    ' IOData Subroutine

    Public Sub IOData(ByRef DataArr() As Object, ByRef Size_Renamed As Short)
        Dim IIndx As Short
        ' DataArr is 1-based and the register table 0-based, so DataArr(1) gets register 0.
        For IIndx = 1 To Size_Renamed
            DataArr(IIndx) = ModData(IIndx - 1)
        Next
    End Sub
    ' DecToLongFloatMod Function
    Public Function DecToLongFloatMod(ByRef Dec As Single, ByRef dlong1 As Integer, ByRef dlong2 As Integer) As Short
        ' Inverse of LongFloatToDecMod: splits a Single into the high word dlong1 (sign, biased
        ' exponent, top 7 fraction bits) and the low word dlong2 (low 16 fraction bits). The
        ' exponent is floor(log2 |Dec|). The 24-bit significand TCount is the integer part shifted
        ' left by 23 minus the exponent, plus that many fraction bits made by repeated doubling.
        ' Fraction bits beyond these are dropped, not rounded, and 0 returns two zero words at
        ' once.
        Dim Twoexp As Double
        Dim mtemp As Integer
        Dim i As Short = 0
        Dim ltemp As Integer
        Dim DecRetnr As Object
        Dim FracQ As Object
        Dim IntPart As Short
        If Dec = 0.0 Then
            dlong1 = 0
            dlong2 = 0
            Exit Function
        End If
        DecRetnr = Math.Abs(CDec(Dec))
        Twoexp = Math.Log(DecRetnr) / Math.Log(2)
        IntPart = CShort(Int(Twoexp))
        ' Moves the biased exponent to bits 14 to 7 of the high word: for 2.5, 127 + 1 = 128,
        ' times 128, gives 16384.
        mtemp = IntPart + 127
        mtemp = (mtemp * 128)
        Dim tintp As Integer
        tintp = CInt(Int(CDbl(DecRetnr)))
        FracQ = DecRetnr - tintp
        Dim SetOff As Short
        ' For values below 1 the integer part is 0 and more fraction bits are made. For 0.5,
        ' IntPart is -1, 24 doublings leave ltemp = 2^23, and the result is dlong1 = 126 * 128 =
        ' 16128 with dlong2 = 0.
        SetOff = CShort(23 - IntPart)
        Dim intD As Short = 0
        ' For 2.5, IntPart is 1 and SetOff is 22. The first doubling turns 0.5 into bit 1, and the
        ' remaining 21 only shift it, so ltemp ends as 2^21.
        For i = 1 To SetOff
            intD = CShort(intD + 1)
            FracQ = FracQ * 2.0
            ltemp = CInt(ltemp * 2 + Int(CDbl(FracQ)))
            FracQ = FracQ - Int(CDbl(FracQ))


        Next
        Dim SetAdd As Object
        ' Places the integer part above the fraction bits: for 2.5, 2 * 2^22 = 2^23, and TCount =
        ' 2^23 + 2^21 = 10485760.
        SetAdd = tintp * Math.Pow(2, intD)
        Dim TCount As Integer
        TCount = CInt(SetAdd + ltemp)
        ' Takes bits 23 to 16 of TCount and shifts them down; masking with 127 then drops bit 23,
        ' the implied leading 1. For 2.5 this gives 160 And 127 = 32, Or 16384 = 16416, with
        ' dlong2 = 0. LongFloatToDecMod turns that pair back into 2.5.
        dlong1 = TCount And 16711680  ' bits 23 to 16
        dlong1 = dlong1 \ 65536
        dlong2 = TCount And 65535   ' bits 0 to 15
        dlong1 = (dlong1 And 127)
        dlong1 = mtemp Or dlong1
        If Dec < 0.0 Then dlong1 = dlong1 Or 32768
        Exit Function

    End Function
    ' ByteToLong  ---------------------------------
    Public Function ByteToLong(ByRef ByteArr() As Byte, ByRef UnsignedLong As Double) As Integer
        ' Reads four bytes big-endian, with ByteArr(0) most significant. UnsignedLong receives the
        ' value from 0 to 4294967295, and the result holds the same bits as a signed Integer,
        ' found by subtracting 2^32 when the top bit is set. Bytes 255, 255, 255 and 254 give
        ' 4294967294 and -2.
        Dim dM3 As Double
        Dim dM2 As Double
        Dim dM1 As Double
        Dim dM0 As Double
        Dim dM As Double
        Dim dS As Double
        Dim dNETM As Double
        Dim dNM As Double
        Dim dProd As Double
        dM3 = 256 ^ 1
        dM2 = 256 ^ 2
        dM1 = 256 ^ 3

        dM0 = ByteArr(3)
        dM = ByteArr(2) * dM3
        dS = ByteArr(1) * dM2
        dProd = ByteArr(0) * dM1
        dNM = dProd + dS + dM + dM0
        If (ByteArr(0) And 128) <> 0 Then
            dNETM = dNM - 256 ^ 4
        Else
            dNETM = dNM
        End If
        UnsignedLong = dNM

        ByteToLong = CInt(dNETM)
    End Function
    ' LongToByte  -----------------------------------
    Public Sub LongToByte(ByRef LongVar As Integer, ByRef ByteArr() As Byte, ByRef StartByteIndex As Short)
        ' Writes the four bytes of LongVar from StartByteIndex with the low 16-bit word first and
        ' each word high byte first. 16909060, whose bytes from the top are 1, 2, 3 and 4, is
        ' stored as 3, 4, 1, 2. Negative values are first moved into the range 0 to 2^32 - 1, so
        ' -1 gives four 255s.
        Dim dM3 As Double
        Dim dM2 As Double
        Dim dM1 As Double
        Dim dM0 As Double
        Dim d1 As Double
        Dim d2 As Double
        Dim p0 As Double
        Dim p1 As Double
        Dim p2 As Double

        Dim P3 As Double
        Dim p4 As Double
        Dim p5 As Double
        Dim p6 As Double

        dM3 = 256 ^ 1
        dM2 = 256 ^ 2
        dM1 = 256 ^ 3
        dM0 = 256 ^ 4
        d1 = LongVar
        If d1 < 0 Then
            d2 = d1 + dM0
        Else
            d2 = d1
        End If
        d1 = d2 / dM1
        p0 = Fix(d1)
        ByteArr(StartByteIndex + 2) = CByte(p0)
        p1 = p0 * dM1
        d1 = d2 - p1
        d2 = d1 / dM2
        p2 = Fix(d2)
        ByteArr(StartByteIndex + 3) = CByte(p2)
        P3 = p2 * dM2
        d1 = d1 - P3
        d2 = d1 / dM3
        p4 = Fix(d2)
        ByteArr(StartByteIndex + 0) = CByte(p4)
        p5 = p4 * dM3
        p6 = d1 - p5
        ByteArr(StartByteIndex + 1) = CByte(p6)

    End Sub
    ' LongToUInteger  -----------------------------------
    Public Sub LongToUInteger(ByRef LongVar As Integer, ByRef UIntegerArr() As Integer, ByRef StartByteIndex As Short)
        ' Splits LongVar into two 16-bit words, the high word at StartByteIndex and the low word
        ' at the next index, each from 0 to 65535. Negative values are taken as unsigned first, so
        ' -2 gives 65535 and 65534.
        Dim dM2 As Double
        Dim dM0 As Double
        Dim d1 As Double
        Dim d2 As Double
        Dim p7 As Double
        Dim p8 As Double


        dM2 = 256 ^ 2
        dM0 = 256 ^ 4
        d1 = LongVar
        If d1 < 0 Then
            d2 = d1 + dM0
        Else
            d2 = d1
        End If
        d1 = d2 / dM2
        p7 = Fix(d1)
        p8 = p7 * (dM2)
        d1 = d2 - p8
        UIntegerArr(StartByteIndex) = CInt(p7)
        UIntegerArr(StartByteIndex + 1) = CInt(d1)

    End Sub
    ' SignedIntToLongMod  -----------------------------------
    Public Sub SignedIntToLongMod(ByRef SgnIntr As Object, ByRef Lng1 As Integer)
        ' Maps a signed 16-bit value to its unsigned word: -1 becomes 65535, -32768 becomes 32768,
        ' and non-negative values pass unchanged.
        If SgnIntr < 0 Then
            Lng1 = CInt(65536 + SgnIntr)
        Else
            Lng1 = CInt(SgnIntr)
        End If
    End Sub
    ' LongToSIgnedIntMod  -----------------------------------
    Public Sub LongToSIgnedIntMod(ByRef Lng1 As Object, ByRef SgnIntr As Integer)
        ' The reverse mapping: 65535 becomes -1, 32768 becomes -32768, and values up to 32767 pass
        ' unchanged.
        If Lng1 > 32767 Then
            SgnIntr = CInt(Lng1 - 65536)
        Else
            SgnIntr = CInt(Lng1)
        End If
    End Sub


    ' RespModSlv_rtuFMTR subroutine  -----------------------------------
    Private Sub RespModSlv_rtuFMTR(ByRef DeviceAddress As Short, ByRef Address As Integer, ByRef NumOfRegs As Short, ByRef DataMod As Integer, ByRef WriteType As Boolean, ByRef WModFunc As Short, ByRef LclModFuncEx As Short)

    End Sub
    ''' <summary>
    ''' SerialPort raises this on a worker thread. Once the control has a window, it is handed
    ''' on to that window's thread, so the reply and the events are handled there.
    ''' </summary>
    Private Sub MSComm2_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles MSComm2.DataReceived
        Dim BytesRead As Integer
        Dim rcvString1 As String
        If Me.InvokeRequired Then
            Me.BeginInvoke(New System.IO.Ports.SerialDataReceivedEventHandler(AddressOf MSComm2_DataReceived), sender, e)
            Exit Sub
        End If
        ' In protocol mode the threshold is raised to 500 before ReadMRegResp reads the reply
        ' itself by polling, so the reply's remaining bytes raise no further event unless 500 are
        ' waiting. DisplayReply sets the threshold back to 8, and LclReadPLC sets it to 2.
        If ModemInitMode = False Then
            MSComm2.ReceivedBytesThreshold = 500
            ReadMRegResp()
            Exit Sub
        Else
            ' In modem mode, everything buffered is taken as text, the carrier-detect state is
            ' sampled and CommEventModem is raised; whatever arrived in the meantime is then
            ' discarded.
            BytesRead = MSComm2.BytesToRead
            If BytesRead > 0 Then
                rcvString1 = MSComm2.ReadExisting()
                ModemData(0) = rcvString1
                ModemCarrierDetectStatus = MSComm2.CDHolding

                RaiseEvent CommEventModem("DataReceived", ModemData, ModemCarrierDetectStatus)
                MSComm2.DiscardInBuffer()
            End If
            Exit Sub
        End If
    End Sub

    Private Sub MSComm2_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles MSComm2.PinChanged

    End Sub
    ''' <summary>
    ''' Goes through SendString, so RS485 line switching applies and ModemData(0) is overwritten
    ''' with the DLE ACK pair.
    ''' </summary>
    Private Sub SendACK()
        SendString(1, DLEACK)
    End Sub

    ' DisplayReply subroutine  -----------------------------------
    Private Function DisplayReply(ByRef RespStr As String, ByRef SecEntry As Short) As Short
        ' Reads the reply one byte at a time through GetByte, each byte with its own 710 ms limit.
        ' Bytes after DLE STX are collected from index 1 in NewListByte with DLE doubling undone.
        ' DLE ETX ends the body, so NewListByte holds the body, ETX and the checksum, and cellcnt
        ' points at the BCC byte or the first CRC byte. The result, also stored in
        ' PLCLastTransStat, is -1 for a good reply, 97 on timeout, 98 for a status error, 99 for a
        ' bad checksum or overflow, or 6, 21 or 5 when that byte follows a DLE.
        Static RespIdx As Short
        Dim vpind As Short
        Dim XSUM1 As Byte
        Dim XSUM2 As Byte
        Dim [CSByte](500) As Byte
        Dim NewListByte(500) As Byte
        Dim BmpRead As Short
        Dim EtxFound As Short
        Dim DleFound As Short
        Dim CRCStat As Short
        Dim StxFound As Short
        Dim ScanDone As Short
        Dim ByteCnt As Short
        Dim bcntr As Byte
        Dim ReadArr(10) As Byte
        Dim cellcnt As Short = 0
        Dim DecVal As Integer
        Dim DecVal1 As Short
        Dim DecVal2 As Short
        Dim TempIBytes As Short = 0
        Dim CRCX As Short
        Dim Temp1 As Short
        Dim Temp2 As Short
        Dim TempInt As Integer
        Dim DataStart As Short
        Dim LongRes As Short
        Dim StartTime As Date
        Dim delta_seconds As Double
        Dim TotalTime As TimeSpan
        Dim ibytes As Short
        Dim ikp As Short
        Dim WI As Short
        Dim idat As Short
        Dim ci As Short
        RespIdx = RespIdx + 1
        ByteCnt = 1
        StartTime = Now
        vpind = -1

        Do
            ibytes = CShort(MSComm2.BytesToRead)


            Do
                ' Guards the 501-byte buffers: a reply that would reach index 499 fails as 99
                ' ERRORBCC before anything is written past the end.
                If vpind >= UBound([CSByte]) - 1 Or cellcnt >= UBound(NewListByte) - 1 Then
                    DisplayReply = 99
                    RespStr = "ERRORBCC"
                    PLCLastTransStat = 99
                    MSComm2.ReceivedBytesThreshold = 8
                    Exit Function
                End If

                ' ByteCnt is 1, so each call reads exactly one byte into ReadArr(0). Any result
                ' other than -1 is a byte timeout (97) and ends the read.
                TempIBytes = GetByte(ReadArr, ByteCnt)
                If TempIBytes <> -1 Then
                    DisplayReply = TempIBytes
                    RespStr = "ERRORWaitForPLCReply"
                    ABResult(ReturnedTNS) = TempIBytes
                    Exit Function
                End If

                vpind = vpind + 1
                [CSByte](vpind) = ReadArr(0)
                bcntr = [CSByte](vpind)
                ' Once DLE STX has been seen, every byte is copied first. The Case 16 code then
                ' removes a DLE again, so a doubled 16 leaves one 16, and the DLE before ETX
                ' leaves none.
                If StxFound = -1 Then
                    cellcnt = cellcnt + 1
                    NewListByte(cellcnt) = [CSByte](vpind)
                End If
                If CRCStat = 0 Then
                    Select Case bcntr
                        Case 16
                            ' The first 16 sets the flag and is taken back out of NewListByte. A
                            ' second 16 while the flag is set clears the flag and stays stored as
                            ' data.
                            If DleFound = 0 Then
                                DleFound = -1
                                If StxFound = -1 Then
                                    NewListByte(cellcnt) = 0
                                    cellcnt = cellcnt - 1
                                End If
                            Else
                                DleFound = 0
                            End If
                        ' DLE ETX ends the body. CRCStat then makes the next byte end the inner
                        ' loop, so that byte (the BCC or the first CRC byte) is stored last and
                        ' cellcnt points at it.
                        Case 3
                            If DleFound = -1 Then
                                EtxFound = -1
                                TempIBytes = 3

                                CRCStat = -1
                            End If
                        ' DLE 6, DLE 21 or DLE 5 inside the reply end the scan. EtxFound
                        ' stays 0, so no checksum or data step runs and the byte value itself
                        ' is returned.
                        Case 6
                            If DleFound = -1 Then
                                TempIBytes = 6
                                ScanDone = -1
                            End If
                        Case 21
                            If DleFound = -1 Then
                                TempIBytes = 21
                                ScanDone = -1
                            End If
                        Case 5
                            If DleFound = -1 Then
                                TempIBytes = 5
                                ScanDone = -1
                            End If
                        ' DLE STX starts collection and clears the DLE flag. The STX byte itself
                        ' is not stored because the copy step above ran before StxFound was set.
                        Case 2
                            If DleFound = -1 Then
                                StxFound = -1
                                DleFound = 0
                            End If
                        Case Else
                            DleFound = 0 ' continue to read

                    End Select
                Else
                    ScanDone = -1
                End If
            Loop While ScanDone = 0

            ' The elapsed time is checked only after the inner loop finishes a frame, so a
            ' complete frame that took more than 710 ms in all is still reported as 97. A negative
            ' difference, from a clock set back, restarts the measurement.
            TotalTime = Now - StartTime
            delta_seconds = TotalTime.TotalMilliseconds
            If delta_seconds < -1 Then
                StartTime = Now
                delta_seconds = 0
            End If
        Loop Until ScanDone = -1 Or delta_seconds > 710
        If delta_seconds > 710 Then
            TempIBytes = 97 : RespStr = "ERRORTIMEOUT"
        ElseIf EtxFound = -1 Then
            ' CRC mode reads the second CRC byte into NewListByte(cellcnt + 1) and compares both
            ' bytes with the values MakeCsCRCBin gives for the collected bytes. Frames with 2 or
            ' fewer collected bytes fail.
            If CommErrorMode = EnMode.EnCRC Then
                vpind = vpind + 1
                TempIBytes = GetByte(ReadArr, ByteCnt)
                If TempIBytes <> -1 Then
                    DisplayReply = TempIBytes
                    RespStr = "ERRORWaitForPLCReply"
                    ABResult(ReturnedTNS) = TempIBytes
                    Exit Function
                End If
                [CSByte](vpind) = ReadArr(0)
                NewListByte(cellcnt + 1) = [CSByte](vpind)
                If cellcnt > 2 Then
                    MakeCsCRCBin(NewListByte, cellcnt, XSUM1, XSUM2)
                    If XSUM1 <> NewListByte(cellcnt) Or XSUM2 <> NewListByte(cellcnt + 1) Then
                        CRCX = 0

                    Else
                        CRCX = -1

                    End If
                Else
                    CRCX = 0
                End If
            ElseIf cellcnt > 2 Then
                ' In BCC mode the checksum byte is NewListByte(cellcnt) itself, which is compared
                ' with the MakeCsBin result over the collected bytes.
                BmpRead = MakeCsBin(NewListByte, cellcnt)
                If BmpRead <> NewListByte(cellcnt) Then
                    CRCX = 0
                Else
                    CRCX = -1
                End If
            Else
                CRCX = 0
            End If
            If CRCX = 0 Then
                TempIBytes = 99 : RespStr = "ERRORBCC"
            Else
                ' Byte 4 of the body is taken as the status. A nonzero status gives 98
                ' ERRORSTATUS, and no data is copied.
                TempIBytes = NewListByte(4)
                If TempIBytes <> 0 Then
                    TempIBytes = 98 : RespStr = "ERRORSTATUS"
                    ABResult(ReturnedTNS) = TempIBytes
                Else

                    TempIBytes = -1
                    ' With at least 8 collected bytes, the TNS comes from byte 5 (low) and byte 6
                    ' (high), so 5 and 0 give TNS 5. The TNS indexes both ABResult and the columns
                    ' of DataRespArr, so a value beyond either range is refused as 98.
                    If cellcnt >= 8 Then
                        Temp1 = NewListByte(5)
                        Temp2 = NewListByte(6)
                        If Temp2 * 256 + Temp1 > UBound(ABResult) Or Temp2 * 256 + Temp1 > UBound(DataRespArr, 2) Then
                            DisplayReply = 98
                            RespStr = "ERRORSTATUS"
                            PLCLastTransStat = 98
                            MSComm2.ReceivedBytesThreshold = 8
                            Exit Function
                        End If
                        ReturnedTNS = Temp2 * 256 + Temp1
                        LastLclTNS = ReturnedTNS
                    End If
                    RespIdx = 0
                    ' Data words need more than 9 collected bytes. Each word is built low byte
                    ' first from pairs starting at byte 7 and ending before ETX and the checksum.
                    ' For 4 data bytes, cellcnt is 12 and the pairs start at 7 and 9, filling rows
                    ' 1 and 2 of this TNS's column.
                    If cellcnt > 9 Then
                        If ABDriver.PubPLCType = EnPLCType.EnUltra5000 Then

                            ' For EnUltra5000, data starts at byte 11 for memory type 7 and at
                            ' byte 12 for type 8.
                            If pABMemType = 7 Then DataStart = 11
                            If pABMemType = 8 Then DataStart = 12
                            For ikp = DataStart To cellcnt - 3 Step 2
                                ' Stops at the last row of DataRespArr so a long reply cannot
                                ' overrun it.
                                If RespIdx >= UBound(DataRespArr, 1) Then Exit For
                                RespIdx = RespIdx + 1
                                DecVal1 = NewListByte(ikp)
                                DecVal2 = NewListByte(ikp + 1)
                                DataRespArr(RespIdx, ReturnedTNS) = DecVal2 * 256 + DecVal1

                                If pABMemType = 7 Then
                                    LongToSignedInt(DataRespArr(RespIdx, ReturnedTNS), DataRespArr(RespIdx, ReturnedTNS))
                                End If
                            Next
                        Else
                            For ikp = 7 To cellcnt - 3 Step 2
                                If RespIdx >= UBound(DataRespArr, 1) Then Exit For
                                RespIdx = RespIdx + 1
                                DecVal1 = NewListByte(ikp)
                                DecVal2 = NewListByte(ikp + 1)
                                DataRespArr(RespIdx, ReturnedTNS) = DecVal2 * 256 + DecVal1
                                ' Memory type 7 words are passed through LongToSignedInt in
                                ' place.
                                If pABMemType = 7 Then
                                    TempInt = DataRespArr(RespIdx, ReturnedTNS)
                                    LongToSignedInt(TempInt, DataRespArr(RespIdx, ReturnedTNS))
                                End If
                            Next ikp
                        End If

                        ' Values are taken from row WI onward, where WI is the word index of the
                        ' parsed address, at least 1. With word index 3 and pReadSize 2,
                        ' ResponseValue(1) and ResponseValue(2) come from rows 3 and 4.
                        If pABWordIndex > 0 Then
                            WI = pABWordIndex
                        Else
                            WI = 1
                        End If
                        ' Floats ignore WI and use two rows each. Except on EnPLC5, the second row
                        ' of each pair is the high word: value 1 is LongFloatToDecMod(row 2, row
                        ' 1), and value 2 uses rows 4 and 3.
                        If pABMemType = 8 Then
                            LongRes = -1
                        End If

                        RespIdx = 0
                        For idat = 1 To pReadSize

                            If LongRes = -1 Then
                                RespIdx = RespIdx + 2
                                If ABDriver.PubPLCType <> EnPLCType.EnPLC5 Then
                                    ResponseValue(idat) = LongFloatToDecMod(DataRespArr(RespIdx, ReturnedTNS), DataRespArr(RespIdx - 1, ReturnedTNS))
                                Else
                                    ResponseValue(idat) = LongFloatToDecMod(DataRespArr(RespIdx - 1, ReturnedTNS), DataRespArr(RespIdx, ReturnedTNS))
                                End If


                            ElseIf pABMemType = 13 Then
                                ResponseValue(idat) = ""
                                For ci = 2 To 42

                                    If (DataRespArr(ci + WI - 1, ReturnedTNS) \ 256) <> 0 Then
                                        ResponseValue(idat) = ResponseValue(idat) + Chr(DataRespArr(ci + WI - 1, ReturnedTNS) \ 256)
                                        If DataRespArr(ci + WI - 1, ReturnedTNS) Mod 256 <> 0 Then
                                            ResponseValue(idat) = ResponseValue(idat) + Chr(DataRespArr(ci + WI - 1, ReturnedTNS) Mod 256)
                                        Else : Exit For
                                        End If
                                    Else
                                        Exit For
                                    End If
                                Next


                            Else
                                ResponseValue(idat) = DataRespArr(idat + WI - 1, ReturnedTNS)
                            End If

                        Next

                        ' With a bit addressed (pABBit not 99), each value becomes 0 or 1 by
                        ' masking with the value BitToDec gives. For a mask of 8, 13 becomes (13
                        ' And 8) \ 8 = 1.
                        If ReadScanLast = False Then
                            For idat = 1 To pReadSize
                                If pABBit <> 99 Then
                                    BitToDec(pABBit, DecVal)
                                    ResponseValue(idat) = ((ResponseValue(idat) And DecVal) \ DecVal)
                                End If
                            Next
                        End If

                    Else
                        ' A reply without data words reads as a single 0.
                        ResponseValue(1) = 0
                    End If
                End If
            End If
        End If

        ' The final status goes to the caller and to PLCLastTransStat for ABReadPLCWait; a good
        ' reply also records -1 in ABResult for its TNS. The threshold returns to 8 for the next
        ' DataReceived.
        DisplayReply = TempIBytes
        If TempIBytes = -1 Then
            ABResult(ReturnedTNS) = TempIBytes
        End If
        PLCLastTransStat = TempIBytes
        MSComm2.ReceivedBytesThreshold = 8
    End Function
    ' LclReadPLC Subroutine
    Private Sub LclReadPLC(ByRef LclTNS As Integer, ByRef ReadSize As Object, ByRef ABWrite As Short, ByRef Value As Object, ByRef ABMemType As Short, ByRef ABFileNum As Integer, ByRef ABStartAdd As Integer, ByRef ABBit As Integer)
        ' Builds one request frame and sends it without waiting for the reply. It starts with DLE
        ' STX, the address and node bytes, a function byte of 15, a zero byte, the two TNS bytes
        ' and a command byte; file-type frames add a length byte. The rest depends on the PLC
        ' type, ABWrite (0 for read, 1 for write), the memory type and whether Value is an array.
        ' The frame is then DLE-stuffed and closed with DLE ETX and the checksum, and ReadMRegResp
        ' handles the reply.
        Dim elem As Short
        Dim ind As Short
        Dim bufIdx As Short
        Dim DecVal As Integer
        Dim DecVal1 As Integer
        Dim DecVal2 As Integer
        Dim LnQua As Short
        Dim PLC_Adr As Short
        Dim MachAdr As Short
        Dim BlkId As Short
        Dim FuncType As Short
        Dim FileT As Short
        Dim Stat As Short
        Dim scSt As String
        Dim Str27 As String
        Dim AckCksum As String
        Dim CheckSum1 As Byte
        Dim CheckSum2 As Byte
        Dim AcknackID() As Byte
        Dim BccBuf1() As Byte
        Dim ApBitL As Integer
        Dim ASCIbccArr(84) As Byte
        Dim Temp1 As Short
        Dim p As Short


        ' AcknackID collects the frame from DLE STX on. Str27 holds the body as a string where a
        ' branch builds one.
        ReDim AcknackID(100)
        ReDim BccBuf1(100)
        elem = 0

        ' Rdone at 0 marks the exchange outstanding until ReadMRegResp or Timer1 sets it back to
        ' -1, and leaving modem mode routes the reply to ReadMRegResp.
        Rdone = 0
        ModemInitMode = False
        ' ApBitL is the sub-element written after the element number, and it stays 0 throughout
        ' this method.
        ApBitL = 0
        PLC_Adr = PLCAdd
        MachAdr = PLCNode
        BlkId = 0
        FuncType = 15

        ' TNS runs from 1 to 49: after 49 it would become 50 and is reset to 1. The caller
        ' receives it through LclTNS, and its ABResult entry starts at 0.
        TNS = TNS + 1
        If TNS = 50 Then TNS = 1
        LclTNS = TNS
        ABResult(LclTNS) = 0
        ' The command byte is 162 for reads and 170 for writes, and some writes change it to 171
        ' below.
        If ABWrite = 0 Then
            Stat = 162
        Else
            Stat = 170
        End If
        ' LnQua starts as the bytes per element: 2, or 4 for floats (type 8), or 42 for type 13.
        ' Unknown memory types fall to Case Else and are treated like type 3.
        LnQua = 2
        Select Case ABMemType
            Case 0
                FileT = 130 : scSt = "O"
            Case 1
                FileT = 131 : scSt = "I"
            Case 2
                FileT = 132 : scSt = "S"
            Case 3
                FileT = 133 : scSt = "B"
            Case 4
                FileT = 134 : scSt = "T"
            Case 5

                FileT = 135 : scSt = "C"

            Case 6
                FileT = 136 : scSt = "R"
            Case 7
                FileT = 137 : scSt = "N"

            Case 8
                FileT = 138 : scSt = "F" : LnQua = 4
            Case 9
                FileT = 142 : scSt = "A"
            Case 10
                FileT = 153 : scSt = "BCD"
            Case 11
                FileT = 136 : scSt = "CC"
            Case 12
                FileT = 135 : scSt = "CCO"
            Case 13
                FileT = 141 : scSt = "ST" : LnQua = 42
            Case 14
                FileT = 141 : scSt = "ST"
            Case 15
                FileT = 141 : scSt = "ST"
            Case Else
                FileT = 133 : scSt = "B"
        End Select

        ' FileT holds a value from 130 to 153 after the Select, so LnQua is always scaled: 3 words
        ' give 6 bytes and 3 floats give 12. It is sent as a single frame byte, so products above
        ' 255 fail there.
        If FileT <> 13 Then LnQua = ReadSize * LnQua

        If ABWrite = 1 Then

            ' A float write sends two words per value, so ReadSize is doubled for the word loop
            ' below: 2 floats keep LnQua at 8 and send 4 words. ReadSize is ByRef, so the caller's
            ' count doubles too.
            If FileT = 138 Then
                ReadSize = ReadSize * 2
            End If
        End If
        ' File-type frames, used for any PLC type other than EnPLC5 and EnUltra5000.
        If ABDriver.PubPLCType <> EnPLCType.EnPLC5 And ABDriver.PubPLCType <> EnPLCType.EnUltra5000 Then
            If ABWrite = 0 Then

                AcknackID(0) = 16
                AcknackID(1) = 2
                AcknackID(2) = PLC_Adr
                AcknackID(3) = MachAdr
                AcknackID(4) = FuncType
                AcknackID(5) = BlkId

                AcknackID(6) = TNS Mod 256
                AcknackID(7) = CByte(TNS \ 256)
                AcknackID(8) = Stat
                AcknackID(9) = LnQua
                elem = 10



                ' Numbers above 254 are sent as 255 followed by the value low byte first, so file
                ' 300 becomes 255, 44, 1. In both forms, the file type byte follows the file
                ' number.
                If ABFileNum > 254 Then
                    AcknackID(elem) = 255
                    elem = elem + 1
                    AcknackID(elem) = ABFileNum Mod 256
                    elem = elem + 1
                    AcknackID(elem) = CByte(ABFileNum \ 256)
                    elem = elem + 1
                    AcknackID(elem) = FileT
                    elem = elem + 1
                Else
                    AcknackID(elem) = CByte(ABFileNum)
                    elem = elem + 1
                    AcknackID(elem) = FileT
                    elem = elem + 1
                End If

                If ABStartAdd > 254 Then
                    AcknackID(elem) = 255
                    elem = elem + 1
                    AcknackID(elem) = ABStartAdd Mod 256
                    elem = elem + 1
                    AcknackID(elem) = CByte(ABStartAdd \ 256)
                    elem = elem + 1
                Else
                    AcknackID(elem) = CByte(ABStartAdd)
                    elem = elem + 1
                End If
                If ApBitL > 254 Then
                    AcknackID(elem) = 255
                    elem = elem + 1
                    AcknackID(elem) = ApBitL Mod 256
                    elem = elem + 1
                    AcknackID(elem) = CByte(ApBitL \ 256)
                    elem = elem + 1
                Else
                    AcknackID(elem) = ApBitL
                    elem = elem + 1
                End If
            Else

                ' A string write uses command 171 with a length of characters + 3, and copies the
                ' characters from index 1 into ASCIbccArr. With the pair swap below, that array
                ' holds up to 83 characters.
                If ABMemType = 13 Then
                    Stat = 171
                    Dim idx As Short
                    Dim arrStrL As Short
                    arrStrL = Len(Value(1))
                    For idx = 1 To arrStrL
                        ASCIbccArr(idx) = Asc(Mid(Value(1), idx, 1))
                    Next

                    LnQua = Len(Value(1)) + 3
                End If


                If VB.IsArray(Value) Then
                    AcknackID(0) = 16
                    AcknackID(1) = 2
                    AcknackID(2) = PLC_Adr
                    AcknackID(3) = MachAdr
                    AcknackID(4) = FuncType
                    AcknackID(5) = BlkId

                    AcknackID(6) = TNS Mod 256
                    AcknackID(7) = CByte(TNS \ 256)
                    ' A bit write to a file of type 133 uses command 171 instead of 170.
                    If ABBit <> 99 And FileT = 133 Then Stat = 171
                    AcknackID(8) = Stat
                    AcknackID(9) = LnQua
                    elem = 10

                    If ABFileNum > 254 Then
                        AcknackID(elem) = 255
                        elem = elem + 1
                        AcknackID(elem) = ABFileNum Mod 256
                        elem = elem + 1
                        AcknackID(elem) = CByte(ABFileNum \ 256)
                        elem = elem + 1
                        AcknackID(elem) = FileT
                        elem = elem + 1
                    Else
                        AcknackID(elem) = CByte(ABFileNum)
                        elem = elem + 1
                        AcknackID(elem) = FileT
                        elem = elem + 1
                    End If

                    If ABStartAdd > 254 Then
                        AcknackID(elem) = 255
                        elem = elem + 1
                        AcknackID(elem) = ABStartAdd Mod 256
                        elem = elem + 1
                        AcknackID(elem) = CByte(ABStartAdd \ 256)
                        elem = elem + 1
                    Else
                        AcknackID(elem) = CByte(ABStartAdd)
                        elem = elem + 1
                    End If
                    If ApBitL > 254 Then
                        AcknackID(elem) = 255
                        elem = elem + 1
                        AcknackID(elem) = ApBitL Mod 256
                        elem = elem + 1
                        AcknackID(elem) = CByte(ApBitL \ 256)
                        elem = elem + 1
                    Else
                        AcknackID(elem) = ApBitL
                        elem = elem + 1
                    End If
                    Str27 = Chr(PLC_Adr) + Chr(MachAdr) + Chr(FuncType) + Chr(BlkId) + Chr(TNS Mod 256) + Chr(TNS \ 256) + Chr(Stat) + Chr(LnQua)

                    If ABFileNum > 254 Then
                        Str27 = Str27 + Chr(255) + Chr(ABFileNum Mod 256) + Chr(ABFileNum \ 256) + Chr(FileT)
                    Else
                        Str27 = Str27 + Chr(ABFileNum) + Chr(FileT)

                    End If

                    If ABStartAdd > 254 Then
                        Str27 = Str27 + Chr(255) + Chr(ABStartAdd Mod 256) + Chr(ABStartAdd \ 256)
                    Else
                        Str27 = Str27 + Chr(ABStartAdd)
                    End If

                    If ApBitL > 254 Then
                        Str27 = Str27 + Chr(255) + Chr(ApBitL Mod 256) + Chr(ApBitL \ 256)
                    Else
                        Str27 = Str27 + Chr(ApBitL)
                    End If

                    ' After 255, 255, the character count and a 0, the characters go out in
                    ' swapped pairs. AB sends 66 then 65, and ABC sends 66, 65, 0, 67, where the 0
                    ' is the empty array slot after the last character.
                    If ABMemType = 13 Then
                        Str27 = Str27 + Chr(255) + Chr(255) + Chr(LnQua - 3) + Chr(0)
                        AcknackID(elem) = 255
                        elem = elem + 1
                        AcknackID(elem) = 255
                        elem = elem + 1
                        AcknackID(elem) = CByte(LnQua - 3)
                        elem = elem + 1
                        AcknackID(elem) = 0
                        elem = elem + 1
                        Dim ids As Short
                        Dim arStrL1 As Short
                        arStrL1 = Len(Value(1))
                        For ids = 1 To arStrL1 Step 2
                            Str27 = Str27 + Chr(ASCIbccArr(ids + 1))
                            Str27 = Str27 + Chr(ASCIbccArr(ids))
                            AcknackID(elem) = ASCIbccArr(ids + 1)
                            elem = elem + 1
                            AcknackID(elem) = ASCIbccArr(ids)
                            elem = elem + 1
                        Next

                    ElseIf FileT <> 133 Then
                        ' Word values go low byte first, so 308 sends 52 then 1. Values must
                        ' be in 0 to 65535; ABWritePLC passes type 7 values through
                        ' SignedIntToLongMod first.
                        For p = 1 To ReadSize

                            Str27 = Str27 + Chr(Value(p) Mod 256) + Chr(Value(p) \ 256)
                            AcknackID(elem) = Value(p) Mod 256
                            elem = elem + 1
                            AcknackID(elem) = Value(p) \ 256
                            elem = elem + 1
                        Next

                    ElseIf ABBit <> 99 And FileT = 133 Then
                        BitToDec(ABBit, DecVal)
                        If Value(1) = 1 Then
                            DecVal1 = DecVal
                            DecVal2 = 255

                            AcknackID(elem) = DecVal1 Mod 256
                            elem = elem + 1
                            AcknackID(elem) = DecVal1 \ 256
                            elem = elem + 1
                            AcknackID(elem) = DecVal1 Mod 256
                            elem = elem + 1
                            AcknackID(elem) = DecVal1 \ 256
                            elem = elem + 1
                        Else
                            DecVal2 = DecVal Xor 255
                            DecVal1 = 0
                            AcknackID(elem) = DecVal Mod 256
                            elem = elem + 1
                            AcknackID(elem) = DecVal \ 256
                            elem = elem + 1
                            AcknackID(elem) = DecVal1 Mod 256
                            elem = elem + 1
                            AcknackID(elem) = DecVal1 \ 256
                            elem = elem + 1
                        End If
                    Else
                        ' A type 133 file with no bit addressed writes whole words, low byte
                        ' first.
                        For p = 1 To ReadSize
                            Str27 = Str27 + Chr(Value(p) Mod 256) + Chr(Value(p) \ 256)
                            AcknackID(elem) = Value(p) Mod 256
                            elem = elem + 1
                            AcknackID(elem) = Value(p) \ 256
                            elem = elem + 1
                        Next
                    End If
                Else


                    ' For scalar values, types 4 and 5 send three words with the value in the
                    ' middle, so LnQua is 6 and 1000 goes out as 0, 0, 232, 3, 0, 0. Other types
                    ' send one word, low byte first.
                    If ABMemType = 5 Or ABMemType = 4 Then LnQua = 6

                    AcknackID(0) = 16
                    AcknackID(1) = 2
                    AcknackID(2) = PLC_Adr
                    AcknackID(3) = MachAdr
                    AcknackID(4) = FuncType
                    AcknackID(5) = BlkId

                    AcknackID(6) = TNS Mod 256
                    AcknackID(7) = CByte(TNS \ 256)
                    AcknackID(8) = Stat
                    AcknackID(9) = LnQua
                    elem = 10


                    If ABFileNum > 254 Then
                        AcknackID(elem) = 255
                        elem = elem + 1
                        AcknackID(elem) = ABFileNum Mod 256
                        elem = elem + 1
                        AcknackID(elem) = CByte(ABFileNum \ 256)
                        elem = elem + 1
                        AcknackID(elem) = FileT
                        elem = elem + 1
                    Else
                        AcknackID(elem) = CByte(ABFileNum)
                        elem = elem + 1
                        AcknackID(elem) = FileT
                        elem = elem + 1
                    End If

                    If ABStartAdd > 254 Then
                        AcknackID(elem) = 255
                        elem = elem + 1
                        AcknackID(elem) = ABStartAdd Mod 256
                        elem = elem + 1
                        AcknackID(elem) = CByte(ABStartAdd \ 256)
                        elem = elem + 1
                    Else
                        AcknackID(elem) = CByte(ABStartAdd)
                        elem = elem + 1
                    End If
                    If ApBitL > 254 Then
                        AcknackID(elem) = 255
                        elem = elem + 1
                        AcknackID(elem) = ApBitL Mod 256
                        elem = elem + 1
                        AcknackID(elem) = CByte(ApBitL \ 256)
                        elem = elem + 1
                    Else
                        AcknackID(elem) = ApBitL
                        elem = elem + 1
                    End If
                    Str27 = Chr(PLC_Adr) + Chr(MachAdr) + Chr(FuncType) + Chr(BlkId) + Chr(TNS Mod 256) + Chr(TNS \ 256) + Chr(Stat) + Chr(LnQua)

                    If ABFileNum > 254 Then
                        Str27 = Str27 + Chr(255) + Chr(ABFileNum Mod 256) + Chr(ABFileNum \ 256) + Chr(FileT)
                    Else
                        Str27 = Str27 + Chr(ABFileNum) + Chr(FileT)

                    End If

                    If ABStartAdd > 254 Then
                        Str27 = Str27 + Chr(255) + Chr(ABStartAdd Mod 256) + Chr(ABStartAdd \ 256)
                    Else
                        Str27 = Str27 + Chr(ABStartAdd)
                    End If

                    If ApBitL > 254 Then
                        Str27 = Str27 + Chr(255) + Chr(ApBitL Mod 256) + Chr(ApBitL \ 256)
                    Else
                        Str27 = Str27 + Chr(ApBitL)
                    End If
                    If ABMemType = 5 Or ABMemType = 4 Then

                        Str27 = Str27 + Chr(0) + Chr(0)
                        Str27 = Str27 + Chr(Value Mod 256) + Chr(Value \ 256)
                        Str27 = Str27 + Chr(0) + Chr(0)

                        AcknackID(elem) = 0
                        elem = elem + 1
                        AcknackID(elem) = 0
                        elem = elem + 1
                        AcknackID(elem) = CByte(Value Mod 256)
                        elem = elem + 1
                        AcknackID(elem) = CByte(Value \ 256)
                        elem = elem + 1
                        AcknackID(elem) = 0
                        elem = elem + 1
                        AcknackID(elem) = 0
                        elem = elem + 1
                    Else
                        Str27 = Str27 + Chr(Value Mod 256) + Chr(Value \ 256)
                        AcknackID(elem) = CByte(Value Mod 256)
                        elem = elem + 1
                        AcknackID(elem) = CByte(Value \ 256)
                        elem = elem + 1

                    End If

                End If

            End If

        Else
            ' This branch builds the body in Str27 only; it is copied into AcknackID below.
            Dim LStr As Integer
            Dim FName As String

            ' LStr is the element count written into the frame, low byte first.
            LStr = ReadSize

            If ABDriver.PubPLCType <> EnPLCType.EnUltra5000 Then
                ' EnPLC5 addresses the data by text: 0, a dollar sign, the file letters, the file
                ' number, a colon, the element and 0. Memory type 7, file 7, element 0 gives
                ' Chr(0) + $N7:0 + Chr(0); Trim$ removes the leading space that Str$ puts before
                ' positive numbers. EnUltra5000 sends 7, 0, then the file and element as single
                ' bytes.
                FName = Chr(0) + "$" + scSt + Trim$(Str$(ABFileNum)) + ":" + Trim$(Str$(ABStartAdd)) + Chr(0)
            Else
                FName = Chr(7) + Chr(0) + Chr(ABFileNum) + Chr(ABStartAdd)
            End If

            If ABWrite = 0 Then

                ' An EnUltra5000 read uses command 104, and LnQua is turned back from bytes into
                ' elements by dividing by 4 for F and by 2 for N.
                If ABDriver.PubPLCType = EnPLCType.EnUltra5000 Then
                    Stat = 104
                    If scSt = "F" Then LnQua = LnQua / 4
                    If scSt = "N" Then LnQua = LnQua / 2
                    Str27 = Chr(PLC_Adr) + Chr(MachAdr) + Chr(FuncType) + Chr(BlkId) + Chr(TNS Mod 256) + _
                        Chr(TNS \ 256) + Chr(Stat) + Chr(0) + Chr(0) + _
                        Chr(LStr Mod 256) + Chr(LStr \ 256) + FName + Chr(LnQua) + Chr(0) + Chr(0)
                Else
                    ' An EnPLC5 read uses command 1, and a float count is doubled into words, so 3
                    ' floats ask for 6.
                    Stat = 1

                    If scSt = "F" Then LStr = LStr * 2
                    Str27 = Chr(PLC_Adr) + Chr(MachAdr) + Chr(FuncType) + Chr(BlkId) + Chr(TNS Mod 256) + _
                        Chr(TNS \ 256) + Chr(Stat) + Chr(0) + Chr(0) + _
                        Chr(LStr Mod 256) + Chr(LStr \ 256) + FName + Chr(LnQua)
                End If
            Else
                Stat = 0
                ' A bit write in this branch sends a set word and a clear word. With mask 8,
                ' setting sends 8, 0, 0, 0 and clearing sends 0, 0, 8, 0.
                If ABBit <> 99 Then
                    Stat = 2

                    If ABBit <> 99 Then BitToDec(ABBit, DecVal)
                    If Value(1) = 1 Then
                        DecVal1 = DecVal
                        DecVal2 = 0
                    Else
                        DecVal2 = DecVal
                        DecVal1 = 0
                    End If
                    Str27 = Chr(PLC_Adr) + Chr(MachAdr) + Chr(FuncType) + Chr(BlkId) + Chr(TNS Mod 256) + Chr(TNS \ 256) + _
                        Chr(Stat) + FName + Chr(DecVal1 Mod 256) + Chr(DecVal1 \ 256) + Chr(DecVal2 Mod 256) + Chr(DecVal2 \ 256)

                Else
                    Dim Fvalue As Double
                    Fvalue = Value(1)
                    If VB.IsArray(Value) Then
                        ' EnUltra5000 array writes use command 103 and append a fixed header for
                        ' files 7 and 8 before the data words.
                        If ABDriver.PubPLCType = EnPLCType.EnUltra5000 Then Stat = 103
                        Str27 = Chr(PLC_Adr) + Chr(MachAdr) + Chr(FuncType) + Chr(BlkId) + Chr(TNS Mod 256) + Chr(TNS \ 256) + _
                            Chr(Stat) + Chr(0) + Chr(0) + Chr(LStr Mod 256) + Chr(LStr \ 256) + FName


                        If ABDriver.PubPLCType = EnPLCType.EnUltra5000 Then
                            If ABFileNum = 7 Then
                                Str27 = Str27 + Chr(153) + Chr(9) + ChrW(3) + "B"
                            End If
                            If ABFileNum = 8 Then
                                Str27 = Str27 + Chr(153) + Chr(9) + ChrW(6) + Chr(148) + Chr(8)
                            End If


                        End If

                        ' Each value is sent low byte first, as in the file-type frames.
                        For p = 1 To ReadSize
                            Str27 = Str27 + Chr(Value(p) Mod 256) + Chr(Value(p) \ 256)

                        Next

                    Else
                        Stat = 0
                        Str27 = Chr(PLC_Adr) + Chr(MachAdr) + Chr(FuncType) + Chr(BlkId) + Chr(TNS Mod 256) + Chr(TNS \ 256) + _
                        Chr(Stat) + Chr(0) + Chr(0) + Chr(LStr Mod 256) + Chr(LStr \ 256) + FName

                        ' A scalar write sends one word built from Value(1).
                        Str27 = Str27 + Chr((Fvalue Mod 256)) + Chr(Fvalue \ 256)
                    End If

                End If


            End If

        End If


        ' A body built in Str27 only goes into AcknackID behind DLE STX.
        If elem = 0 Then
            ' elem is still 0 only after the EnPLC5 and EnUltra5000 branch, because every
            ' file-type path advances it to at least 10.
            AcknackID(0) = 16
            AcknackID(1) = 2
            elem = 2
            For p = 1 To Len(Str27)
                AcknackID(elem) = Asc(Mid(Str27, p, 1))
                elem = elem + 1
            Next
        End If

        ' ind is the number of bytes collected in AcknackID.
        bufIdx = 0
        ind = elem

        ' Holds the stuffed frame plus up to four tail bytes, 126 bytes in all.
        Dim bufa1(125) As Byte
        ' MakeBCCBytes2 copies AcknackID into bufa1 with each 16 doubled and gives its CRC. The
        ' tail below is written from bufIdx on, so bufIdx must come back pointing past the
        ' body. BCC mode replaces the CRC with the BCC of the body, which MakeBCC computes.
        MakeBCCBytes2(AcknackID, bufa1, ind, bufIdx, CheckSum1, CheckSum2)
        If CommErrorMode = EnMode.EnBCC Then
            Str27 = ""
            ' Bytes 2 to ind - 1 of AcknackID are the body without DLE STX and before DLE
            ' doubling.
            For p = 2 To ind - 1
                Str27 = Str27 + Chr(AcknackID(p))
            Next
            MakeBCC(Str27, AckCksum)
            CheckSum1 = Asc(AckCksum)
        End If

        ' The tail is DLE ETX, then CheckSum1 and, in CRC mode, CheckSum2. bufIdx ends as the
        ' total length passed to SendBytes.
        bufa1(bufIdx) = 16
        bufIdx = bufIdx + 1

        bufa1(bufIdx) = 3
        bufIdx = bufIdx + 1
        bufa1(bufIdx) = CheckSum1
        bufIdx = bufIdx + 1


        If CommErrorMode <> EnMode.EnBCC Then
            bufa1(bufIdx) = CheckSum2
            bufIdx = bufIdx + 1
        End If
        ' Both buffers are emptied before sending so stale bytes cannot be read as this reply. A
        ' threshold of 2 lets DataReceived fire once the two-byte DLE ACK has arrived, and
        ' DiscardNull False keeps the zero bytes that frames contain.
        MSComm2.DiscardInBuffer()
        MSComm2.DiscardOutBuffer()
        MSComm2.ReceivedBytesThreshold = 2
        MSComm2.DiscardNull = False

        ' Timer1 measures its two-second stall from this moment.
        RWdoneTimer = Now

        SendBytes(Temp1, bufa1, bufIdx)

    End Sub
    ' ReadMRegResp Subroutine
    Private Sub ReadMRegResp()
        ' This runs from MSComm2_DataReceived, on the thread of the control's window once it
        ' has one. CommCompleteEx handlers raised here run on that thread too.
        Dim OpStatus As Short
        ' Handles one exchange on the receive side. ReadAck waits for DLE ACK (6), and
        ' DisplayReply then reads the data frame. A good reply is acknowledged once. After a bad
        ' reply, or when no ACK came, the input is drained and DLE ACK is sent three times, 110 ms
        ' apart, with the input discarded in between. Each 110 ms pause is a busy loop on the
        ' calling thread.
        Dim TempIBytes As Short = 0
        Dim xbytes As Object
        Dim StartTime As Date
        Dim readstr As String
        Dim delta_seconds As Double
        Dim TotalTime As TimeSpan
        MsgResp = ""

        ' Any status other than 6 skips the data frame and becomes PLCLastTransStat: 97 for a
        ' timeout, or the byte that ended the wait.
        OpStatus = ReadAck(readstr, 0)
        If OpStatus = 6 Then
            OpStatus = DisplayReply(MsgResp, -1)
            If OpStatus = -1 Then
                SendACK()
            Else
                TempIBytes = MSComm2.BytesToRead
                If TempIBytes > 0 Then
                    xbytes = MSComm2.ReadExisting()
                End If
                SendACK()

                StartTime = Now
                Do
                    TotalTime = Now - StartTime
                    delta_seconds = TotalTime.TotalMilliseconds
                    If delta_seconds < -1 Then
                        StartTime = Now
                        delta_seconds = 0
                    End If
                Loop Until delta_seconds > 110

                SendACK()
                TempIBytes = MSComm2.BytesToRead
                If TempIBytes > 0 Then
                    xbytes = MSComm2.ReadExisting()
                End If
                StartTime = Now
                Do
                    TotalTime = Now - StartTime
                    delta_seconds = TotalTime.TotalMilliseconds
                    If delta_seconds < -1 Then
                        StartTime = Now
                        delta_seconds = 0
                    End If
                Loop Until delta_seconds > 110
                SendACK()
                TempIBytes = MSComm2.BytesToRead
                If TempIBytes > 0 Then
                    xbytes = MSComm2.ReadExisting()
                End If

                MSComm2.DiscardInBuffer()
            End If
        Else
            PLCLastTransStat = OpStatus
            MsgResp = "Error no ACK"

            TempIBytes = MSComm2.BytesToRead
            If TempIBytes > 0 Then
                xbytes = MSComm2.ReadExisting()
            End If
            SendACK()
            TempIBytes = MSComm2.BytesToRead
            If TempIBytes > 0 Then
                xbytes = MSComm2.ReadExisting()
            End If

            MSComm2.DiscardInBuffer()
            StartTime = Now
            Do
                TotalTime = Now - StartTime
                delta_seconds = TotalTime.TotalMilliseconds
                If delta_seconds < -1 Then
                    StartTime = Now
                    delta_seconds = 0
                End If
            Loop Until delta_seconds > 110
            SendACK()
            TempIBytes = MSComm2.BytesToRead
            If TempIBytes > 0 Then
                xbytes = MSComm2.ReadExisting()
            End If
            MSComm2.DiscardInBuffer()
            StartTime = Now
            Do
                TotalTime = Now - StartTime
                delta_seconds = TotalTime.TotalMilliseconds
                If delta_seconds < -1 Then
                    StartTime = Now
                    delta_seconds = 0
                End If
            Loop Until delta_seconds > 110
            SendACK()
            TempIBytes = MSComm2.BytesToRead
            If TempIBytes > 0 Then
                xbytes = MSComm2.ReadExisting()
            End If
            MSComm2.DiscardInBuffer()
        End If
        ' Both statements after Then belong to the single-line If, so ReadLockOut is cleared here
        ' only when a write was marked.
        If Wnext = -1 Then Wnext = 0 : ReadLockOut = False

        ' CommCompleteEx goes out before Rdone returns to -1, so a waiting ABReadPLCWait continues
        ' only after the handlers have run and, after a good reply, after ResponseValue is filled.
        If ReadScanLast = False Then

            RaiseEvent CommCompleteEx(ResponseValue, pABStartAdd, pReadSize, MsgResp, OpStatus)
            pBufPending = False

            ' A blocking read in ABReadPLCWait (ReadPending at -1) leaves ReadLockOut for its
            ' caller to clear. Otherwise, as for ReadPLCNW and ReadDevice, the lock is released
            ' here.
            If ReadPending = -1 Then

                ReadPending = 0
            Else
                ReadLockOut = False
            End If

        End If
        ' Both assignments belong to the single-line If on ReStartScan.
        If ReStartScan = True Then ReStartScan = False : StopScan = False
        MSComm2.DiscardInBuffer()
        ' Marks the exchange finished for ABReadPLCWait, DataCommBusy and Timer1.
        Rdone = -1

    End Sub


    ' ReadAck Function
    Private Function ReadAck(ByRef instring As String, ByRef SecEntry As Short) As Short
        ' Waits up to 710 ms for the PLC's answer to a request. A 16 sets the DLE flag, and 6, 21
        ' or 5 end the wait only after it, becoming the status; a 6 on its own is ignored. Any
        ' other byte ends the wait at once and is itself the status, whether a DLE came first or
        ' not: 16 then 7 gives 7, and a stray 0 gives 0. A timeout gives 97.
        Dim TempIBytes As Short
        Dim [CSByte](200) As Byte
        Dim RespByte As Byte
        Dim vpind As Short
        Dim OpStatus As Short
        Dim DleFound As Short
        Dim ScanDone As Short
        Dim EtxFound As Short
        Dim CRCStat As Short
        Dim StartTime As Date
        Dim delta_seconds As Double

        StartTime = Now
        Do
            TempIBytes = MSComm2.BytesToRead
            If TempIBytes > 0 Then
                RespByte = CByte(MSComm2.ReadByte)

                If EtxFound = -1 Then
                    vpind = vpind + 1
                    [CSByte](vpind) = RespByte
                End If

                If CRCStat = 0 Then
                    Select Case RespByte
                        Case 16
                            If DleFound = 0 Then
                                DleFound = -1
                            End If
                        Case 6
                            If DleFound = -1 Then
                                OpStatus = 6

                                ScanDone = -1
                            End If
                        Case 21
                            If DleFound = -1 Then
                                OpStatus = 21

                                ScanDone = -1
                            End If
                        Case 5
                            If DleFound = -1 Then
                                OpStatus = 5

                                ScanDone = -1
                            End If
                        Case 7, 9, 10, 11, 12, 13, 14, 15, 17, 19, 20
                            If DleFound = -1 Then
                                ScanDone = -1 : OpStatus = 97
                            End If
                            ScanDone = -1
                            OpStatus = RespByte
                        Case Else
                            If DleFound = -1 Then
                                ScanDone = -1 : OpStatus = 97
                            End If
                            ScanDone = -1
                            OpStatus = RespByte
                    End Select
                Else
                    ScanDone = -1
                End If
            End If
            ' A negative elapsed time means the clock was set back, and the wait restarts from
            ' now.
            delta_seconds = (Now - StartTime).TotalMilliseconds
            If delta_seconds < -1 Then
                StartTime = Now
                delta_seconds = 0
            End If
        Loop Until ScanDone = -1 Or delta_seconds > 710
        ' A status read in the same pass that crossed 710 ms is replaced by 97.
        If delta_seconds > 710 Then
            OpStatus = 97
        End If

        ReadAck = OpStatus
    End Function
    ' GetByte Function
    Private Function GetByte(ByRef CByteVal() As Byte, ByRef NumOfBytes As Short) As Short
        ' Polls BytesToRead and reads bytes into CByteVal from index 0 until NumOfBytes have
        ' arrived; the loop spins without sleeping. It returns -1 when all bytes arrived and 97
        ' when 710 ms pass first, including when the last byte comes in just after the limit.
        Dim vpind As Short
        Dim TnsSts As Short
        Dim delta_seconds As Double
        Dim StartTime As Date
        Dim TempIBytes As Short
        Dim ibytes As Short

        ibytes = CShort(MSComm2.BytesToRead)
        vpind = -1
        StartTime = Now
        Do
            TempIBytes = MSComm2.BytesToRead

            If TempIBytes > 0 Then
                vpind = vpind + 1
                CByteVal(vpind) = CByte(MSComm2.ReadByte)

            End If
            delta_seconds = (Now - StartTime).TotalMilliseconds
            If delta_seconds < -1 Then
                StartTime = Now
                delta_seconds = 0
            End If
        Loop Until vpind + 1 = NumOfBytes Or delta_seconds > 710
        If delta_seconds > 710 Then TnsSts = 97 Else TnsSts = -1
        GetByte = TnsSts : Exit Function
    End Function
    ' ABReadPLCWait  -----------------------------------
    Private Function ABReadPLCWait(ByRef ResponseValueLcl As Object, ByRef ReadSize As Object, ByRef FloatType As Object, ByRef ABMemType As Short, ByRef ABFileNum As Integer, ByRef ABStartAdd As Integer, ByRef ABBit As Integer, ByRef WordIdx As Integer) As Short
        ' Blocking read: sends the request unless ScanReadEnable queues it, pumps messages until
        ' the reply is handled, then copies the result into ResponseValueLcl. The result comes
        ' from the DataRespArr column of the last reply TNS. The return value is -1 on success, 88
        ' if a write started meanwhile, 92 after about 710 ms, or the reply status. ReadPending at
        ' -1 keeps ReadMRegResp from releasing ReadLockOut.
        Dim Mqf1 As Short
        Dim iTmL As Double
        Dim LclTNS As Integer
        Dim lclpReadSize As Short
        ReadLockOut = True
        ReadPending = -1
        Dim RStat As Short

        ' The request covers the words up to the addressed word index: ReadSize 2 with word index
        ' 3 asks for 6 words, and values are taken from row 3 on.
        If WordIdx > 0 Then RStat = WordIdx Else RStat = 1
        lclpReadSize = ReadSize * RStat

        Dim T3 As Date
        Dim NewT3 As Date
        Dim TtlDiff As TimeSpan
        If ScanReadEnable = True Then
            pBufPending = True
        Else
            ReadScanLast = False
            T3 = Now
            ' Waits for a previous exchange while DateDiff counts no second boundary, which can
            ' last anything up to a second. A wait that ends by time is counted in RWdoneCnts, and
            ' the request is sent anyway.
            Do While Rdone = 0 And iTmL < 1
                iTmL = DateDiff(DateInterval.Second, T3, Now)

                Application.DoEvents()
            Loop
            If iTmL >= 1 Then
                RWdoneCnts = RWdoneCnts + 1
                If RWdoneCnts > 999 Then RWdoneCnts = 0

            End If
            ReadScanLast = False
            LclReadPLC(LclTNS, lclpReadSize, 0, 0, ABMemType, ABFileNum, ABStartAdd, ABBit)
        End If
        NewT3 = Now
        ' iTmL carries the 0 or 1 from the wait above into this loop, which then measures
        ' milliseconds. DoEvents lets DataReceived, marshalled to this thread, run ReadMRegResp
        ' while the loop spins.
        While (Rdone = 0 Or ReadPending = -1) And iTmL < 710
            ' A write marked by WritePLC ends the read at once with 88, and the read's reply is
            ' then handled with no caller waiting for it.
            If Wnext = -1 Then
                ReadPending = 0
                ABReadPLCWait = 88
                Exit Function
            End If


            TtlDiff = (Now - NewT3)
            iTmL = TtlDiff.TotalMilliseconds
            If iTmL < -1 Then NewT3 = Now : iTmL = 0
            Application.DoEvents()
        End While

        If ABResult(LclTNS) = 0 Then Mqf1 = 0
        Dim idxa As Short

        ' Floats take two rows each, in the same order as in DisplayReply. Type 13 copies the
        ' strings DisplayReply built, and other values come from row idxa + RStat - 1.
        If PLCLastTransStat = -1 And iTmL < 710 Then

            Mqf1 = 0

            If VB.IsArray(ResponseValueLcl) Then
                For idxa = 1 To ReadSize
                    If FloatType = True Then
                        Mqf1 = Mqf1 + 2

                        If ABDriver.PubPLCType <> EnPLCType.EnPLC5 Then
                            ResponseValueLcl(idxa) = LongFloatToDecMod(DataRespArr(Mqf1, LastLclTNS), DataRespArr(Mqf1 - 1, LastLclTNS))
                        Else
                            ResponseValueLcl(idxa) = LongFloatToDecMod(DataRespArr(Mqf1 - 1, LastLclTNS), DataRespArr(Mqf1, LastLclTNS))

                        End If
                    ElseIf pABMemType = 13 Then
                        ResponseValueLcl(idxa) = ResponseValue(idxa)
                    Else
                        ResponseValueLcl(idxa) = DataRespArr(idxa + RStat - 1, LastLclTNS)

                    End If
                Next
            Else
                ' A scalar target receives row RStat, or, for floats, the pair in rows 2 and 1
                ' whatever the PLC type.
                If pABMemType = 13 Then
                    ResponseValueLcl = ResponseValue(1)
                Else
                    ResponseValueLcl = DataRespArr(RStat, LastLclTNS)
                End If
                If FloatType = True Then
                    ResponseValueLcl = LongFloatToDecMod(DataRespArr(2, LastLclTNS), DataRespArr(1, LastLclTNS))
                End If

            End If

            ABReadPLCWait = PLCLastTransStat

        Else
            ABReadPLCWait = PLCLastTransStat

            ' A timeout overrides whatever status the last exchange left.
            If iTmL >= 710 Then ABReadPLCWait = 92

        End If
        ReadPending = 0
    End Function
    ' ABWritePLC  -----------------------------------
    Private Function ABWritePLC(ByRef pstrV As Object, ByRef ABValue As Object, Optional ByRef ReadSize As Object = Nothing, Optional ByRef FloatType As Object = Nothing) As Short
        ' Converts the values for the parsed address and sends them through ABWritePLC2, with up
        ' to three attempts as vNumOfWriteRetries allows. A second attempt runs when it is above
        ' 1, and a third when it is above 2 and the second attempt also failed. A missing or 0
        ' ReadSize means 1, and an empty address returns 0 without sending. ReadLockOut is set
        ' here and released by ReadMRegResp.
        Dim DecVal1 As Double
        Dim DecVal3 As Integer
        Dim DecVal4 As Integer
        Dim pstr As String
        Dim ABMemType As Short
        Dim ABFileNum As Integer
        Dim ABStartAdd As Integer
        Dim ABBit As Integer
        Dim ABValue1 As Object
        Dim DataArr1(220) As Integer
        Dim CckVal As Single
        Dim ActionStat As Short
        Dim TempReal As Double
        Dim WriteStep As Short
        pstr = CStr(pstrV)

        If IsNothing(ReadSize) Then ReadSize = 1
        If ReadSize = 0 Then ReadSize = 1
        If IsNothing(FloatType) Then FloatType = False
        If IsDBNull(pstr) Then
            Exit Function
        ElseIf pstr = "" Then
            Exit Function
        Else
            ReadLockOut = True
            ActionStat = ParseABAdd(pstr, ABMemType, ABFileNum, ABStartAdd, ABBit)
            Dim IndxStp As Short
            ' Floats become two words each through DecToLongFloatMod. Except on EnPLC5 the second
            ' output word is stored first, matching the read side. DataArr1 runs to index 220
            ' from 1, so at most 110 floats fit.
            If ABMemType = 8 Then ' write float
                ' Two floats fill rows 1 to 4; for 1.0 and 2.5 on a PLC type other than EnPLC5 the
                ' rows are 0, 16256, 0, 16416.
                If VB.IsArray(ABValue) Then
                    WriteStep = 1
                    For IndxStp = 1 To CInt(ReadSize)
                        CckVal = ABValue(IndxStp)
                        DecToLongFloatMod(CckVal, DecVal3, DecVal4)

                        If ABDriver.PubPLCType <> EnPLCType.EnPLC5 Then
                            DataArr1(WriteStep) = DecVal4
                            DataArr1(WriteStep + 1) = DecVal3
                        Else
                            DataArr1(WriteStep) = DecVal3
                            DataArr1(WriteStep + 1) = DecVal4

                        End If
                        ABValue1 = DataArr1
                        WriteStep = WriteStep + 2
                    Next

                Else

                    ' A single float fills rows 1 and 2 in the non-EnPLC5 order whatever the PLC
                    ' type.
                    CckVal = CSng(ABValue)
                    DecToLongFloatMod(CckVal, DecVal3, DecVal4)
                    DataArr1(1) = DecVal4
                    DataArr1(2) = DecVal3
                    ABValue1 = DataArr1

                End If

            Else
                ' Type 7 values go through SignedIntToLongMod. ABValue is ByRef, so the caller's
                ' values are replaced by the converted ones.
                If ABMemType = 7 Then

                    If VB.IsArray(ABValue) Then
                        For IndxStp = 1 To CInt(ReadSize)


                            TempReal = ABValue(IndxStp)
                            SignedIntToLongMod(TempReal, DecVal1)

                            ABValue(IndxStp) = DecVal1

                        Next
                    Else

                        TempReal = CDbl(ABValue)
                        SignedIntToLongMod(TempReal, DecVal1)
                        ABValue = DecVal1


                    End If

                End If

                ABValue1 = ABValue
            End If
            ActionStat = ABWritePLC2(pstr, ABValue1, ABMemType, ABFileNum, ABStartAdd, ABBit, ReadSize)

            If ActionStat = -1 Then
            Else
                If vNumOfWriteRetries > 1 Then
                    ActionStat = ABWritePLC2(pstr, ABValue1, ABMemType, ABFileNum, ABStartAdd, ABBit, ReadSize)
                    If ActionStat <> -1 Then
                        If vNumOfWriteRetries > 2 Then
                            ActionStat = ABWritePLC2(pstr, ABValue1, ABMemType, ABFileNum, ABStartAdd, ABBit, ReadSize)
                        End If
                    End If
                End If
            End If
            ABWritePLC = ActionStat
        End If

    End Function
    ' ABWritePLC2  -----------------------------------
    Private Function ABWritePLC2(ByRef pstr As String, ByRef ABValue As Object, ByRef ABMemType As Short, ByRef ABFileNum As Integer, ByRef ABStartAdd As Integer, ByRef ABBit As Integer, ByRef ReadSize As Object) As Short
        ' A scalar with a bit addressed becomes the BitToDec mask when nonzero and 0 otherwise.
        ' Any other value passes unchanged to LclReadPLC as a write. The result is -1 once the
        ' frame is handed to the port; ReadMRegResp handles the reply later.
        Dim DecVal As Integer
        Dim ABValue1 As Object
        If VB.IsArray(ABValue) = False Then
            If ABBit <> 99 Then
                If ABValue <> 0 Then
                    BitToDec(ABBit, DecVal)
                    ABValue1 = DecVal
                Else
                    ABValue1 = 0
                End If
            Else
                ABValue1 = ABValue
            End If
        Else
            ABValue1 = ABValue
        End If

        LclReadPLC(0, ReadSize, 1, ABValue1, ABMemType, ABFileNum, ABStartAdd, ABBit)

        ABWritePLC2 = -1
    End Function

    ' ReadPLCValue  -----------------------------------
    Public Function ReadPLCValue(ByRef Address As Object, ByRef ResponseValue As Object, Optional ByRef NumOfRegs As Short = 0, Optional ByRef ioType As Short = 0, Optional ByRef IOIdx As Integer = 0) As Short
        Dim val1 As Object
        ReadPLCValue = val1
    End Function
    ' ReadPLC =============================================

    Public Function ReadPLC(ByRef Addr As String, ByRef ReadValue() As Double, Optional ByRef ReadSize As Short = 0) As Short
        ' Blocking read by address or tag name, with Rnext at -1 for its duration. It waits up to
        ' 710 ms for ReadLockOut to clear, returning 95 on timeout and counting it in RWdoneCnts.
        ' It then resolves a tag to its REGAB address (96 if the tag is unknown), reads through
        ' ABReadPLC and releases ReadLockOut. On Error Resume Next makes any exception skip a
        ' single statement and carry on.
        Rnext = -1
        Dim IAddrA As Object
        Dim CL As String
        Dim ActStat As Short
        Dim tsTTime As String
        Dim tsTime As Double
        If ProtectOn = -1 Then
            If DateDiff(DateInterval.Hour, DemoTime, Now) > 2 Then

                tsTTime = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(tsTTime)
                Exit Function
            End If
        End If

        If ReadSize = 0 Then ReadSize = 1
        On Error Resume Next

        Dim tr As Date

        tr = Now
        Do While ReadLockOut And tsTime < 710
            Dim NewTimeTE As Date
            Dim TotalTimeTE As TimeSpan

            NewTimeTE = Now
            TotalTimeTE = NewTimeTE - tr
            tsTime = TotalTimeTE.TotalMilliseconds

            If tsTime < -1 Then tr = Now : tsTime = 0

            Application.DoEvents()

        Loop

        If tsTime >= 710 Then
            ReadLockOut = False
            RWdoneCnts = RWdoneCnts + 1
            If RWdoneCnts > 999 Then RWdoneCnts = 0

            Return 95
        End If
        ReadLockOut = True


        ' Text containing a colon or a slash is taken as an address, and anything else as a tag
        ' name.
        If InStr(Addr, ":") > 0 Or InStr(Addr, "/") > 0 Then
            CL = Addr
        Else
            Dim lcladdr
            lcladdr = ColTagName(Addr)
            If IsNothing(lcladdr) Then
                ReadLockOut = False
                Return 96

            End If
            CL = MESS(lcladdr).REGAB

        End If
        ' Any address containing "ST", in any case, whether given or found for a tag name, is
        ' read into IAddrA, and the result is written back into Addr, replacing the caller's
        ' string.
        If InStr(UCase(CL), "ST") > 0 Then
            ActStat = Me.ABReadPLC(CL, IAddrA, ReadSize)

            Addr = IAddrA
        Else
            ActStat = Me.ABReadPLC(CL, ReadValue, ReadSize)


        End If

        Rnext = 0


        ReadLockOut = False

        Return ActStat

    End Function

    ' ReadPLCV ==================================================
    Public Function ReadPLCV(ByRef AddrV As Object, ByRef ReadValue As Object, Optional ByRef ReadSize As Short = 0) As Short
        'New read routine to be utilized with data values other than double ie integers
        Dim CL As String
        ' Follows the same steps as ReadPLC, for an Object address and result, and has no string
        ' branch: the value is read straight into ReadValue.
        Dim ActStat As Short
        Dim tsTTime As String
        Dim tsTime As Double
        Dim Addr As String
        Dim idnt As Object

        Addr = AddrV
        Rnext = -1
        If ProtectOn = -1 Then
            If DateDiff(DateInterval.Hour, DemoTime, Now) > 2 Then

                tsTTime = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(tsTTime)
                Exit Function
            End If
        End If

        If ReadSize = 0 Then ReadSize = 1
        On Error Resume Next

        Dim tr As Date

        tr = Now
        Do While ReadLockOut And tsTime < 710
            Dim NewTimeTE As Date
            Dim TotalTimeTE As TimeSpan

            NewTimeTE = Now
            TotalTimeTE = NewTimeTE - tr
            tsTime = TotalTimeTE.TotalMilliseconds
            If tsTime < -1 Then tr = Now : tsTime = 0

            Application.DoEvents()

        Loop

        If tsTime >= 710 Then
            ReadLockOut = False
            RWdoneCnts = RWdoneCnts + 1
            If RWdoneCnts > 999 Then RWdoneCnts = 0

            Return 95
        End If
        ReadLockOut = True
        If InStr(Addr, ":") > 0 Or InStr(Addr, "/") > 0 Then
            CL = Addr
        Else
            idnt = ColTagName(Addr)
            If IsNothing(idnt) Then
                ReadLockOut = False
                Return 96

            End If


            CL = MESS(idnt).REGAB

        End If
        ActStat = Me.ABReadPLC(CL, ReadValue, ReadSize)


        Rnext = 0


        ReadLockOut = False
        Return ActStat

    End Function

    ' ABReadPLC ================================================================================
    Public Function ABReadPLC(ByRef pstr As String, ByRef ReadValue As Object, Optional ByRef ReadSize As Short = 0, Optional ByRef FloatType As Short = 0) As Short

        ' Parses the address and stores its parts in the p* fields that DisplayReply and
        ' ReadMRegResp decode with, then runs ABReadPLCWait. On failure it retries once when
        ' vNumOfReadRetries is above 1, but status 88 (a write started) returns without a retry.
        ' ParseAdd errors are returned as they are, and an empty address returns 0 without
        ' reading.
        Dim DecVal As Integer

        On Error Resume Next
        If ReadSize = 0 Then ReadSize = 1
        Dim ABMemType As Short
        Dim ABFileNum As Integer
        Dim ABStartAdd As Integer
        Dim ActStat As Short
        Dim ABBit As Integer
        If IsDBNull(pstr) Then
            Exit Function
        ElseIf pstr = "" Then
            Exit Function
        Else
            ReadLockOut = True

            Dim WI As Integer
            ActStat = ParseAdd(pstr, ABMemType, ABFileNum, ABStartAdd, ABBit, WI)
            If ActStat <> -1 Then ABReadPLC = ActStat : Exit Function
            ' A port that throws during the send or wait skips the assignments below, so the
            ' status is 123, as for a write on a closed port, until a wait returns.
            ActStat = 123
            ' Memory type 8 always reads as floats, whatever FloatType the caller passed;
            ' FloatType is ByRef, so the caller's variable changes too.
            If ABMemType = 8 Then FloatType = -1

            sendCnt = 0
            pReadSize = ReadSize
            pABBit = ABBit
            pABMemType = ABMemType
            pABFileNum = ABFileNum
            pABStartAdd = ABStartAdd
            pABWordIndex = WI
            pFloatType = FloatType

            ActStat = ABReadPLCWait(ReadValue, ReadSize, FloatType, ABMemType, ABFileNum, ABStartAdd, ABBit, WI)

            Select Case ActStat
                Case -1
                Case 88
                    ABReadPLC = ActStat : Exit Function
                Case Else
                    If vNumOfReadRetries > 1 Then
                        ActStat = ABReadPLCWait(ReadValue, ReadSize, FloatType, ABMemType, ABFileNum, ABStartAdd, ABBit, WI)
                    End If
            End Select

            ABReadPLC = ActStat
            ' ABReadPLCWait copies unmasked words, so the bit is extracted here, once: a mask of 4
            ' turns 6 into (6 And 4) \ 4 = 1. For an array, only ReadValue(1) is reduced.
            If ActStat = -1 Then

                If ABBit <> 99 Then
                    BitToDec(ABBit, DecVal)
                    If VB.IsArray(ReadValue) Then
                        ReadValue(1) = ((ReadValue(1) And DecVal) \ DecVal)
                    Else
                        ReadValue = ((ReadValue And DecVal) \ DecVal)
                    End If
                Else

                End If

            End If
        End If


    End Function

    Public Sub mains()
        Main()
    End Sub
    '   ShowAboutBox Subroutine
    Public Sub ShowAboutBox()
        ' Shows the dialog modally, then closes it and clears the My.Forms default instance, which
        ' disposes it, so the next call builds a new dialog.
        My.Forms.dlgAbout.ShowDialog()
        My.Forms.dlgAbout.Close()
        My.Forms.dlgAbout = Nothing

    End Sub
    '   WritePLC =======================================================
    Public Function WritePLC(ByRef pstr As String, ByRef ABValue() As Double, Optional ByRef ReadSize As Short = 0) As Short
        '  the routine identifies the PLC address type and writes the value to the PLC register

        If MSComm2.IsOpen = True Then
            ' This runs only with the port open; with a closed port the function returns 0 without
            ' sending. When ReadLockOut is set, the call first waits for Rdone to leave 0, forcing
            ' it to -1 once DateDiff counts more than one second boundary, which takes between one
            ' and two seconds.
            On Error Resume Next
            Dim Rd1 As Date
            Dim tlresult As Short
            If ReadLockOut = True Then
                Rd1 = Now
                Do While Rdone = 0
                    Application.DoEvents()

                    If DateDiff(DateInterval.Second, Rd1, Now) > 1 Then Rdone = -1
                Loop
            End If
            ' Wnext at -1 makes a blocking read in ABReadPLCWait stop with 88. ReadMRegResp clears
            ' Wnext and ReadLockOut once the write's reply has been handled.
            ReadLockOut = True
            Wnext = -1
            If IsNothing(ReadSize) Then ReadSize = 1


            Dim CL As Object

            If InStr(pstr, ":") > 0 Or InStr(pstr, "/") > 0 Then
                CL = pstr
            Else
                Dim idnt As Object
                idnt = ColTagName(pstr)
                ' An unknown tag clears both markers and returns 0, the same value a closed port
                ' gives.
                If IsNothing(idnt) Then
                    ReadLockOut = False : Wnext = 0
                    WritePLC = 0
                    Exit Function
                End If
                CL = MESS(idnt).REGAB

            End If
            ' With scanning enabled, the request is only stored in the pBuf fields, and no frame
            ' is sent.
            If ScanReadEnable Then

                pBufPending = True
                pBufAddress = CL
                pBufReadValue = ABValue
                pBufReadSize = ReadSize


            Else
                ReadScanLast = False
                tlresult = ABWritePLC(CL, ABValue, ReadSize)

                WritePLC = tlresult
            End If
        End If
    End Function
    ''' <summary>
    ''' Follows the same steps as WritePLC for an array of strings, which is passed unchanged to
    ''' ABWritePLC.
    ''' </summary>
    Public Function WriteStringPLC(ByRef pstr As String, ByRef ABValue As String(), Optional ByRef ReadSize As Short = 0) As Short
        '  the routine identifies the PLC address type and writes the value to the PLC register
        If MSComm2.IsOpen = True Then
            On Error Resume Next
            Dim Rd1 As Date
            Dim tlresult As Short
            If ReadLockOut = True Then
                Rd1 = Now
                Do While Rdone = 0
                    Application.DoEvents()

                    If DateDiff(DateInterval.Second, Rd1, Now) > 1 Then Rdone = -1
                Loop
            End If
            ReadLockOut = True
            Wnext = -1
            If IsNothing(ReadSize) Then ReadSize = 1

            Dim CL As Object

            If InStr(pstr, ":") > 0 Or InStr(pstr, "/") > 0 Then
                CL = pstr
            Else


                Dim idnt As Object
                idnt = ColTagName(pstr)
                If IsNothing(idnt) Then
                    ReadLockOut = False : Wnext = 0
                    WriteStringPLC = 0
                    Exit Function
                End If
                CL = MESS(idnt).REGAB

            End If
            If ScanReadEnable Then

                pBufPending = True
                pBufAddress = CL
                pBufReadValue = ABValue
                pBufReadSize = ReadSize


            Else
                ReadScanLast = False
                tlresult = ABWritePLC(CL, ABValue, ReadSize)
                WriteStringPLC = tlresult
            End If
        End If


    End Function
    '   LongFloatToDec Function
    Public Function LongFloatToDec(ByRef dlong1 As Integer, ByRef dlong2 As Integer) As Single

        ' Public wrapper that returns the same result as LongFloatToDecMod.
        LongFloatToDec = LongFloatToDecMod(dlong1, dlong2)

    End Function
    '  ====================================
    '  END COMMUNICATION FUNCTIONS
    '  ====================================
    Private Function ReadFloatPLC(ByRef Addr As String, ByRef ReadValue As Object, Optional ByRef ReadSize As Object = Nothing) As Short

    End Function
    ''' <summary>
    ''' ReadSize defaults to 1. FloatType True is passed on, but the float conversion in ABWritePLC
    ''' depends on memory type 8 from the address.
    ''' </summary>
    Private Function WriteFloatPLC(ByRef pstr As String, ByRef ABValue As Object, Optional ByRef ReadSize As Object = Nothing) As Short
        If IsNothing(ReadSize) Then ReadSize = 1

        WriteFloatPLC = ABWritePLC(pstr, ABValue, ReadSize, True)

    End Function

    ''' <summary>
    ''' Forwards every argument to ReadPLCP and returns its status.
    ''' </summary>
    Private Function ReadPLCPE(ByRef ResponseValue As Object, ByRef ReadSize As Object, ByRef FloatType As Object, ByRef ABMemType As Short, ByRef ABFileNum As Integer, ByRef ABStartAdd As Integer, ByRef ABBit As Integer, ByRef ABWordIndex As Integer) As Short

        Dim tlresult As Short

        tlresult = ReadPLCP(ResponseValue, ReadSize, FloatType, ABMemType, ABFileNum, ABStartAdd, ABBit, ABWordIndex)
        ReadPLCPE = tlresult

    End Function
    '  ReadPLCP Function
    Private Function ReadPLCP(ByRef ReadValue As Object, ByRef ReadSize As Object, ByRef FloatType As Object, ByRef ABMemType As Short, ByRef ABFileNum As Integer, ByRef ABStartAdd As Integer, ByRef ABBit As Integer, ByRef ABWordIndex As Integer) As Short
        ' reads AB PLC register send through network without node number
        Dim DecVal As Integer
        ' Returns 95 at once while ReadLockOut is set, instead of waiting as ReadPLC does. ABBit
        ' is set to 99 before reading, also in the caller's variable since it is ByRef, so values
        ' come back as whole words. One retry runs when vNumOfReadRetries is above 1, and
        ' ReadLockOut is cleared at the end.
        Dim ActionStat As Short
        If ReadLockOut = True Then
            ReadPLCP = 95
        Else
            ReadLockOut = True
            sendCnt = 0
            ABBit = 99
            ActionStat = ABReadPLCWait(ReadValue, ReadSize, FloatType, ABMemType, ABFileNum, ABStartAdd, ABBit, ABWordIndex)
            If ActionStat = -1 Then
                If ABBit <> 99 Then
                    BitToDec(ABBit, DecVal)
                    ReadValue = ((ReadValue And DecVal) \ DecVal)
                End If
            Else
                If vNumOfReadRetries > 1 Then
                    ActionStat = ABReadPLCWait(ReadValue, ReadSize, FloatType, ABMemType, ABFileNum, ABStartAdd, ABBit, ABWordIndex)
                    If ActionStat = -1 Then
                        If ABBit <> 99 Then
                            BitToDec(ABBit, DecVal)
                            ReadValue = ((ReadValue And DecVal) \ DecVal)
                        End If
                    End If
                End If
            End If
            ReadPLCP = ActionStat
            ReadLockOut = False
        End If
    End Function

    ''' <summary>
    ''' Puts the control in modem mode and writes the text. Unlike SendToCommMod, it leaves the
    ''' receive threshold as it is.
    ''' </summary>
    Public Sub SendToComm(ByRef line1 As String)
        ' send a AT command to the modem
        ModemInitMode = True
        MSComm2.Write(line1)

    End Sub
    ' EventComComplete Event
    Public Sub EventComComplete()

    End Sub
    ' ReceiveCommAB  -----------------------------------
    Public Function ReceiveCommAB()
        ' ReadLine waits for the port's NewLine sequence and throws TimeoutException after
        ' ReadTimeout (500 ms). The newline itself is not returned.
        Dim cRead As Object
        cRead = MSComm2.ReadLine
        ReceiveCommAB = cRead

    End Function
    ' TagAddressFromName  -----------------------------------
    Public Function TagAddressFromName(ByRef name_Renamed As Object) As Object
        ' With On Error Resume Next, a failed lookup leaves the result Nothing instead of
        ' throwing.
        On Error Resume Next
        Dim ip As Object
        ip = ColTagName(name_Renamed)
        TagAddressFromName = MESS(ip).REGAB

    End Function
    ' TagNameFromAddress  -----------------------------------
    Public Function TagNameFromAddress(ByRef Address As Object) As Object
        ' The reverse of TagAddressFromName; errors likewise give Nothing.
        On Error Resume Next
        Dim ip As Object
        ip = ColTagAddress(Address)
        TagNameFromAddress = MESS(ip).name
    End Function
    '' =============================================  ROUTINES CALLED BY PUBLIC ROUTINES ==============


    Public Function ReadPLCNW(ByRef Address As Object, ByRef ReadValue As Object, Optional ByRef ReadSize As Short = 0, Optional ByRef ioType As Short = 0) As Short
        ' Non-blocking read: resolves and parses the address, stores it in the p* fields, sends
        ' the request through ABReadPLCNW and returns 0 at once. The values arrive with
        ' CommCompleteEx, after which ReadMRegResp clears ReadLockOut. An unknown tag gives 96,
        ' and a bad address gives ParseAdd's status.
        ReadLockOut = True
        Dim ABLcMemType As Short

        Dim ABLcFileNum As Integer
        Dim ABLcStartAdd As Integer
        Dim ABLcBit As Integer
        Dim FloatType As Short
        Dim CL As String
        Dim ActStat As Short

        Dim tsTTime As String

        If ProtectOn = -1 Then
            If DateDiff(DateInterval.Hour, DemoTime, Now) > 2 Then

                tsTTime = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(tsTTime)
                Exit Function
            End If
        End If

        If ReadSize = 0 Then ReadSize = 1
        On Error Resume Next

        If InStr(Address, ":") > 0 Or InStr(Address, "/") > 0 Then
            CL = Address
        Else

            Dim idnt As Object
            idnt = ColTagName(Address)
            If IsNothing(idnt) Then
                ReadLockOut = False
                ReadPLCNW = 96
                Exit Function
            End If
            CL = MESS(idnt).REGAB

        End If

        If ReadSize = 0 Then ReadSize = 1
        If IsDBNull(CL) Then
            ReadPLCNW = 0
            Exit Function
        ElseIf CL = "" Then
            ReadPLCNW = 0
            Exit Function
        Else

            Dim WI As Integer
            ActStat = ParseAdd(CL, ABLcMemType, ABLcFileNum, ABLcStartAdd, ABLcBit, WI)
            If ActStat <> -1 Then ReadPLCNW = ActStat : Exit Function
            If ABLcMemType = 8 Then FloatType = -1
            sendCnt = 0

            pReadSize = ReadSize
            pABBit = ABLcBit
            pABMemType = ABLcMemType
            pABFileNum = ABLcFileNum
            pABStartAdd = ABLcStartAdd
            pABWordIndex = WI
            pFloatType = FloatType
            ' With scanning enabled, the request is only marked pending.
            If ScanReadEnable = True Then
                pBufPending = True
            Else
                ReadScanLast = False
                ABReadPLCNW(ReadSize, FloatType, ABLcMemType, ABLcFileNum, ABLcStartAdd, ABLcBit, WI)
            End If

        End If

        ReadPLCNW = 0

    End Function
    '  ABReadPLCNW Subroutine
    Private Sub ABReadPLCNW(ByRef ReadSize As Object, ByRef FloatType As Object, ByRef ABMemType As Short, ByRef ABFileNum As Integer, ByRef ABStartAdd As Integer, ByRef ABBit As Integer, ByRef WordIdx As Integer)

        ' Marks the exchange outstanding and sends the read without waiting, using the same
        ' word-index scaling as ABReadPLCWait: ReadSize 2 at word index 3 asks for 6 words.
        Dim LclTNS As Integer
        Dim lclpReadSize As Short
        Rdone = 0

        Dim lclpABWordIndex As Short

        If WordIdx > 0 Then
            lclpABWordIndex = WordIdx
        Else
            lclpABWordIndex = 1
        End If
        lclpReadSize = ReadSize * lclpABWordIndex
        LclReadPLC(LclTNS, lclpReadSize, 0, 0, ABMemType, ABFileNum, ABStartAdd, ABBit)
    End Sub
    ' ReadData  -----------------------------------
    Public Function ReadData(ByRef idx As Short) As Double
        ' Returns a value that DisplayReply decoded; indexes start at 1.
        ReadData = ResponseValue(idx)
    End Function
    ' ReadErrors  ---------------------------------
    Public Function ReadErrors() As Object
        ReadErrors = MsgResp
    End Function

    ''' <summary>
    ''' Follows the same steps as ReadPLCNW for a String address and returns 0 once the request is
    ''' sent.
    ''' </summary>
    Public Function ReadDevice(ByRef Address As String, Optional ByRef ReadSize As Short = 0, Optional ByRef ioType As Short = 0) As Short
        ReadLockOut = True
        Dim ABLcMemType As Short

        Dim ABLcFileNum As Integer
        Dim ABLcStartAdd As Integer
        Dim ABLcBit As Integer
        Dim FloatType As Short
        Dim CL As String
        Dim ActStat As Short
        Dim tsTTime As String

        If ProtectOn = -1 Then
            If DateDiff(DateInterval.Hour, DemoTime, Now) > 2 Then

                tsTTime = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(tsTTime)
                Exit Function
            End If
        End If

        If ReadSize = 0 Then ReadSize = 1
        On Error Resume Next
        If InStr(Address, ":") > 0 Or InStr(Address, "/") > 0 Then
            CL = Address
        Else
            Dim idnt As Object

            idnt = ColTagName(Address)
            If IsNothing(idnt) Then
                ReadLockOut = False
                ReadDevice = 96
                Exit Function
            End If
            CL = MESS(idnt).REGAB

        End If

        If ReadSize = 0 Then ReadSize = 1
        If IsDBNull(CL) Then
            ReadDevice = 0
            Exit Function
        ElseIf CL = "" Then
            ReadDevice = 0
            Exit Function
        Else
            Dim WI As Integer
            ActStat = ParseAdd(CL, ABLcMemType, ABLcFileNum, ABLcStartAdd, ABLcBit, WI)
            If ActStat <> -1 Then ReadDevice = ActStat : Exit Function
            If ABLcMemType = 8 Then FloatType = -1
            sendCnt = 0
            pReadSize = ReadSize
            pABBit = ABLcBit
            pABMemType = ABLcMemType
            pABFileNum = ABLcFileNum
            pABStartAdd = ABLcStartAdd
            pABWordIndex = WI
            pFloatType = FloatType
            If ScanReadEnable = True Then
                pBufPending = True
            Else
                ReadScanLast = False

                ABReadPLCNW(ReadSize, FloatType, ABLcMemType, ABLcFileNum, ABLcStartAdd, ABLcBit, WI)
            End If

        End If

        ReadDevice = 0

    End Function
    ' ReadString  -----------------------------------
    Public Function ReadString(ByRef idx As Short) As String
        ' For type 13 reads, DisplayReply stores the text in ResponseValue, so this returns it;
        ' numeric entries come back converted to String.
        ReadString = ResponseValue(idx)
    End Function


End Class

' Stand-in (stubs/) for System.IO.Ports.SerialPort: Mono's port never raises DataReceived and
' there is no serial device here. It has the members ABCom calls, shadows the framework's class
' by name in the stand-in build, and its far end is the Df1Plc on the line of its PortName.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text
Imports System.Threading

Namespace Global.System.IO.Ports

    Public Class SerialPort
        Inherits Component

        Public Event DataReceived As SerialDataReceivedEventHandler
        Public Event PinChanged As SerialPinChangedEventHandler

        Public Property BaudRate As Integer = 9600
        Public Property DataBits As Integer = 8
        Public Property Parity As Parity = Parity.None
        Public Property StopBits As StopBits = StopBits.One
        Public Property Handshake As Handshake = Handshake.None
        Public Property DtrEnable As Boolean
        Public Property RtsEnable As Boolean
        Public Property DiscardNull As Boolean
        Public Property ReadTimeout As Integer = -1
        Public Property WriteTimeout As Integer = -1
        Public Property ReceivedBytesThreshold As Integer = 1

        Private ReadOnly InBuffer As New Queue(Of Byte)
        Private m_PortName As String = "COM1"
        Private FarEnd As Global.ABComNet.Df1Plc

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property PortName As String
            Get
                Return m_PortName
            End Get
            Set(ByVal value As String)
                If IsOpen Then Throw New InvalidOperationException("The port is already open.")
                m_PortName = value
            End Set
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return FarEnd IsNot Nothing
            End Get
        End Property

        Public Sub Open()
            If IsOpen Then Throw New InvalidOperationException("The port is already open.")
            FarEnd = Global.ABComNet.Df1Plc.At(m_PortName)
        End Sub

        Private Sub CheckOpen()
            If Not IsOpen Then Throw New InvalidOperationException("The port is closed.")
        End Sub

        Public ReadOnly Property BytesToRead As Integer
            Get
                CheckOpen()
                SyncLock InBuffer
                    Return InBuffer.Count
                End SyncLock
            End Get
        End Property

        ' Bytes reach the far end as they are written, so none wait to go out.
        Public ReadOnly Property BytesToWrite As Integer
            Get
                CheckOpen()
                Return 0
            End Get
        End Property

        ' The modem on the line stays in command mode, so there is no carrier.
        Public ReadOnly Property CDHolding As Boolean
            Get
                CheckOpen()
                Return False
            End Get
        End Property

        Public Sub Write(ByVal line As String)
            Dim Bytes() As Byte = Encoding.ASCII.GetBytes(line)
            Write(Bytes, 0, Bytes.Length)
        End Sub

        Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            CheckOpen()
            Dim Sent(count - 1) As Byte
            Array.Copy(buffer, offset, Sent, 0, count)
            Dim Answer() As Byte = FarEnd.Receive(Sent)
            If Answer.Length = 0 Then Return
            SyncLock InBuffer
                For Each b As Byte In Answer
                    InBuffer.Enqueue(b)
                Next
                Monitor.PulseAll(InBuffer)
                If InBuffer.Count < ReceivedBytesThreshold Then Return
            End SyncLock
            ' As the real port does, the event comes on a worker thread.
            ThreadPool.QueueUserWorkItem(Sub() RaiseEvent DataReceived(Me, CType(Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {SerialData.Chars}, Nothing), SerialDataReceivedEventArgs)))
        End Sub

        ' Waits, with InBuffer locked, until Ready or ReadTimeout.
        Private Sub WaitFor(ByVal Ready As Func(Of Boolean))
            Dim Deadline As Date = Now.AddMilliseconds(ReadTimeout)
            Do Until Ready()
                If ReadTimeout >= 0 AndAlso Now >= Deadline Then Throw New TimeoutException("The operation has timed out.")
                Monitor.Wait(InBuffer, 10)
            Loop
        End Sub

        Public Function ReadByte() As Integer
            CheckOpen()
            SyncLock InBuffer
                WaitFor(Function() InBuffer.Count > 0)
                Return InBuffer.Dequeue()
            End SyncLock
        End Function

        ' The text up to the next line feed, which is taken from the buffer but not returned.
        Public Function ReadLine() As String
            Dim Line As New List(Of Byte)
            CheckOpen()
            SyncLock InBuffer
                WaitFor(Function() InBuffer.Contains(10))
                Do While InBuffer.Peek() <> 10
                    Line.Add(InBuffer.Dequeue())
                Loop
                InBuffer.Dequeue()
            End SyncLock
            Return Encoding.ASCII.GetString(Line.ToArray())
        End Function

        Public Function ReadExisting() As String
            CheckOpen()
            SyncLock InBuffer
                ReadExisting = Encoding.ASCII.GetString(InBuffer.ToArray())
                InBuffer.Clear()
            End SyncLock
        End Function

        Public Sub DiscardInBuffer()
            CheckOpen()
            SyncLock InBuffer
                InBuffer.Clear()
            End SyncLock
        End Sub

        Public Sub DiscardOutBuffer()
            CheckOpen()
        End Sub

    End Class

End Namespace

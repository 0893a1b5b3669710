Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms.Design

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A shown form with an ABCom on it, as a program holds the control, on the line of a port of
' the stand-in build. It notes the control's events.
Friend Class Bench
    Implements IDisposable

    Public ReadOnly Host As New Form
    Public WithEvents Com As New ABCom
    ' Each: values, start, count, error text, status.
    Public ReadOnly Completed As New List(Of Object())
    Public ReadOnly Sent As New List(Of Byte())
    Public ReadOnly Modem As New List(Of String)

    Public Sub New(Optional ByVal Port As String = "COM1", Optional ByVal Open As Boolean = True)
        Host.Controls.Add(Com)
        Host.Show()
        Com.CommPort = Port
        Com.TriggerSendRecMessageEvent = True
        If Open Then Com.PortOpen = True
    End Sub

    Private Sub Com_CommCompleteEx(ByVal CModData As Object, ByVal ModNumType As Integer, ByVal RegQuan As Short, ByVal ErrorStr As String, ByVal RespStatus As Short) Handles Com.CommCompleteEx
        SyncLock Completed
            Completed.Add(New Object() {CType(CModData, Object()).Clone(), ModNumType, RegQuan, ErrorStr, RespStatus})
        End SyncLock
    End Sub

    Private Sub Com_CommSendBytes(ByVal MdataMess As Object, ByVal MessQuan As Short) Handles Com.CommSendBytes
        Dim Frame(MessQuan - 1) As Byte
        Array.Copy(CType(MdataMess, Byte()), Frame, MessQuan)
        Sent.Add(Frame)
    End Sub

    Private Sub Com_CommEventModem(ByVal Eventstr As String, ByVal ModemData As Object, ByVal ModemDataStatus As Boolean) Handles Com.CommEventModem
        SyncLock Modem
            Modem.Add(CStr(ModemData(0)))
        End SyncLock
    End Sub

    ' Pumps the form's messages until Done or the time is up.
    Public Function WaitFor(ByVal Done As Func(Of Boolean), Optional ByVal Milliseconds As Integer = 3000) As Boolean
        Dim Deadline As Date = Now.AddMilliseconds(Milliseconds)
        Do Until Done()
            If Now > Deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    ' The last transfer is over: the reply is handled and its event raised.
    Public Sub Settle()
        Assert.True(WaitFor(Function() Not Com.DataCommBusy))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Mode and Node set module-wide state, which the next control would find.
        Com.Mode = ABCom.EnMode.EnCRC
        Com.Node = 0
        Host.Dispose()
    End Sub

End Class

' Answers the modal dialogs shown on the test's thread: notes what each says, then presses
' its accept button or closes it.
Friend Class DialogWatch
    Implements IDisposable

    Public ReadOnly Said As New List(Of String)
    Private ReadOnly Host As Form
    Private WithEvents Clock As New Timer With {.Interval = 50}

    Public Sub New(ByVal Host As Form)
        Me.Host = Host
        Clock.Start()
    End Sub

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        For Each Dialog As Form In Application.OpenForms
            If Dialog IsNot Host AndAlso Dialog.Modal AndAlso Dialog.Visible Then
                ' Mono's message box draws its text and keeps it in a field.
                Dim Field As FieldInfo = Dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim Words As String = Dialog.Text
                If Field IsNot Nothing Then Words &= " " & CStr(Field.GetValue(Dialog))
                For Each Part As Control In Dialog.Controls
                    Words &= " " & Part.Text
                Next
                Said.Add(Words)
                If TypeOf Dialog.AcceptButton Is Button Then CType(Dialog.AcceptButton, Button).PerformClick() Else Dialog.Close()
                Exit For
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub

End Class

' What a PropertyGrid hands a UITypeEditor: the property edited and the drop-down service,
' which here picks one of the choices offered.
Friend Class GridEditing
    Implements ITypeDescriptorContext, IWindowsFormsEditorService

    Public ReadOnly Offered As New List(Of Object)
    Private ReadOnly Edited As PropertyDescriptor
    Private ReadOnly Pick As Object

    Public Sub New(ByVal PropertyName As String, ByVal Pick As Object)
        Edited = TypeDescriptor.GetProperties(GetType(ABCom))(PropertyName)
        Me.Pick = Pick
    End Sub

    Public Sub DropDownControl(ByVal control As Control) Implements IWindowsFormsEditorService.DropDownControl
        Dim Choices As ListBox = CType(control, ListBox)
        For Each Choice As Object In Choices.Items
            Offered.Add(Choice)
        Next
        Choices.SelectedItem = Pick
    End Sub

    Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
    End Sub

    Public Function ShowDialog(ByVal dialog As Form) As DialogResult Implements IWindowsFormsEditorService.ShowDialog
        Return DialogResult.None
    End Function

    Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
        If serviceType Is GetType(IWindowsFormsEditorService) Then Return Me
        Return Nothing
    End Function

    Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Get
            Return Edited
        End Get
    End Property

    Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
        Get
            Return Nothing
        End Get
    End Property

    Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
    End Sub

    Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
        Return True
    End Function

End Class

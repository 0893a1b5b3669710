Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

' SelectedEditor  -----------------------------------
' The drop-down list of choices for CommPort, CommBaudRate and CommDataBits in a PropertyGrid.
Public Class SelectedEditor
    Inherits UITypeEditor

    ''' <summary>
    ''' DropDown makes the PropertyGrid show an arrow button beside the property and call EditValue
    ''' when it is pressed, instead of opening a modal dialog.
    ''' </summary>
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        GetEditStyle = UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim EdSvc As IWindowsFormsEditorService
        Dim Choices As New ListBox
        ' The value comes back unchanged when there is no grid context, no editor service, or no
        ' selected choice.
        EditValue = value
        If context Is Nothing Or provider Is Nothing Then Exit Function
        EdSvc = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        If EdSvc Is Nothing Then Exit Function
        ' The list is picked by property name, so any other property gets an empty list.
        Select Case context.PropertyDescriptor.Name
            Case "CommPort"
                Choices.Items.AddRange([Enum].GetNames(GetType(ABCom.EnCommPorts)))
            Case "CommBaudRate"
                Choices.Items.AddRange(New Object() {300, 600, 1200, 2400, 4800, 9600, 14400, 19200, 38400, 57600, 115200})
            Case "CommDataBits"
                Choices.Items.AddRange(New Object() {5, 6, 7, 8})
        End Select
        ' The current value is highlighted only when it equals one of the items.
        Choices.SelectedItem = value
        ' A click on a choice closes the list.
        AddHandler Choices.Click, Sub() EdSvc.CloseDropDown()
        ' DropDownControl blocks until the list closes, either by the click handler or by the grid
        ' when focus leaves.
        EdSvc.DropDownControl(Choices)
        If Choices.SelectedItem IsNot Nothing Then EditValue = Choices.SelectedItem
    End Function

End Class

' dlgAbout  -----------------------------------
' The About box ShowAboutBox opens: product name and version, and OK to close.
Public Class dlgAbout
    Inherits System.Windows.Forms.Form

    Friend WithEvents LabelProduct As System.Windows.Forms.Label
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents OK_Button As System.Windows.Forms.Button

    ''' <summary>
    ''' Builds the form in code: two labels stacked at the top left, with OK below them at the
    ''' right.
    ''' </summary>
    Public Sub New()
        Me.LabelProduct = New System.Windows.Forms.Label()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.LabelProduct.SetBounds(12, 12, 260, 20)
        Me.LabelVersion.SetBounds(12, 36, 260, 20)
        Me.OK_Button.SetBounds(197, 66, 75, 23)
        Me.OK_Button.Text = "OK"
        ' Clicking OK ends ShowDialog with this result, and AcceptButton makes Enter do the same.
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.AcceptButton = Me.OK_Button
        Me.ClientSize = New System.Drawing.Size(284, 101)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LabelProduct, Me.LabelVersion, Me.OK_Button})
        ' The fixed border and the missing maximize and minimize boxes keep the box at its size,
        ' centered on its owner.
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' The texts are filled on Load rather than in New, just before the box first shows.
    ''' </summary>
    Private Sub dlgAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The control's own assembly, not the program that shows the box.
        Dim Info As New ApplicationServices.AssemblyInfo(GetType(dlgAbout).Assembly)
        Me.Text = "About " & Info.ProductName
        Me.LabelProduct.Text = Info.ProductName
        ' Version.ToString gives the dotted parts, such as 1.0.0.0.
        Me.LabelVersion.Text = "Version " & Info.Version.ToString
    End Sub

End Class

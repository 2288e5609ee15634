Public Class frmpwd
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        Me.Icon = cCustomPIMphony.AppIcon
        Me.Text = cCustomPIMphony.AppTitle
        ' Must follow InitializeComponent, which sets the coded captions. Only child controls are
        ' translated, so the title set above stays.
        cCustomPIMphony.localizer.LocalizeForm(Me)

    End Sub

#End Region

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
    End Sub
End Class

Partial Public Class cl_virtual_led
    Inherits System.Windows.Forms.UserControl

    Private Sub InitializeComponent()
        '
        'cl_virtual_led
        '
        Me.BackColor = System.Drawing.SystemColors.Control

        Me.Name = "cl_virtual_led"
        Me.Size = New System.Drawing.Size(22, 22)

    End Sub

End Class

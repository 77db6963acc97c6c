' Draws a round light filled with its ForeColor and captioned with its Text. SetOnState switches
' ForeColor between on_color and off_color, and hands the call to the control's own thread when
' needed. A click sets a flag that the clicked property reports once and then clears, so callers
' poll it.
Partial Public Class cl_virtual_led

    Private localident As Integer = 0
    Property identifier() As Integer
        Get
            Return (localident)
        End Get
        Set(ByVal Value As Integer)
            localident = Value
        End Set
    End Property

    Private m_clicked As Boolean = False
    Public ReadOnly Property clicked() As Boolean
        Get
            ' Reading resets the flag, so one click read twice gives True, then False.
            Dim result As Boolean = m_clicked
            m_clicked = False
            Return (result)
        End Get
    End Property
    Public off_color As Color = Color.Black
    Public on_color As Color = Color.GreenYellow
    Protected Overloads Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim W As Double = Me.Width, H As Double = Me.Height

        'Licht knop
        Dim myBrush As Brush = New SolidBrush(Me.ForeColor)
        Dim fontBrush As Brush = New SolidBrush(Color.Black)

        ' The ellipse is inset one pixel per side: at the default 22x22 it fills 20x20 from (1,1).
        e.Graphics.FillEllipse(myBrush, New Rectangle(1, 1, CInt(W - 2), CInt(H - 2)))
        e.Graphics.DrawString(Me.Text, Font, fontBrush, 2, 5)
        myBrush.Dispose()
        fontBrush.Dispose()
    End Sub
    Public Sub SetOnState(ByVal state As Boolean)
        ' From another thread the change is handed on to the LED's own thread.
        If Me.InvokeRequired Then
            ' BeginInvoke does not wait, so ForeColor may still be the old color when this
            ' returns.
            Me.BeginInvoke(New Action(Of Boolean)(AddressOf SetOnState), state)
            Exit Sub
        End If
        If state Then
            Me.ForeColor = on_color
        Else
            Me.ForeColor = off_color
        End If
    End Sub

    Public Sub New()
        MyBase.New()

        Me.Text = ""
        Me.Name = ""
        Me.Size = New System.Drawing.Size(22, 22)
        Me.TabIndex = 8
        ' Without this style, setting a transparent BackColor below would throw.
        MyBase.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        BackColor = System.Drawing.Color.Transparent

    End Sub

    Private Sub cl_virtual_led_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        m_clicked = True
    End Sub
End Class

' STAND-IN for the XPCommonControls control library, which no package registry serves: the two
' controls that GALROVIK's forms use, with only the members that they set.
Imports System.Drawing.Drawing2D

Namespace mdobler.XPCommonControls

    ''' <summary>
    ''' A panel that paints its background as a gradient from StartColor to EndColor.
    ''' </summary>
    Public Class XPGradientPanel
        Inherits Panel

        Private mStartColor As Color = Color.White
        Private mEndColor As Color = Color.White
        Private mGradient As LinearGradientMode = LinearGradientMode.Vertical

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        End Sub

        Public Property StartColor As Color
            Get
                Return mStartColor
            End Get
            Set(value As Color)
                mStartColor = value
                Invalidate()
            End Set
        End Property

        Public Property EndColor As Color
            Get
                Return mEndColor
            End Get
            Set(value As Color)
                mEndColor = value
                Invalidate()
            End Set
        End Property

        Public Property Gradient As LinearGradientMode
            Get
                Return mGradient
            End Get
            Set(value As LinearGradientMode)
                mGradient = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
            If ClientRectangle.Width <= 0 OrElse ClientRectangle.Height <= 0 Then Return
            Using brush As New LinearGradientBrush(ClientRectangle, mStartColor, mEndColor, mGradient)
                e.Graphics.FillRectangle(brush, ClientRectangle)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' A text box whose text is shown masked by PasswortChar; ChrW(0) shows it plainly.
    ''' </summary>
    Public Class XPTextBox
        Inherits UserControl

        Private WithEvents Box As New TextBox

        Public Sub New()
            Box.Dock = DockStyle.Fill
            Controls.Add(Box)
        End Sub

        Public Property PasswortChar As Char
            Get
                Return Box.PasswordChar
            End Get
            Set(value As Char)
                Box.PasswordChar = value
            End Set
        End Property

        <System.ComponentModel.Browsable(True)> _
        Public Overrides Property Text As String
            Get
                Return Box.Text
            End Get
            Set(value As String)
                Box.Text = value
            End Set
        End Property

        Public Overrides Property Font As Font
            Get
                Return MyBase.Font
            End Get
            Set(value As Font)
                MyBase.Font = value
                Box.Font = value
            End Set
        End Property
    End Class

End Namespace

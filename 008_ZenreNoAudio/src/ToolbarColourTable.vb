' Colour table overriding the hover, pressed, checked and overflow button gradients. Each gradient
' comes from a single base colour, with a lightened begin stop, the base itself as the middle stop
' and a darkened end stop.
Imports System.Drawing

Public Class ToolbarColourTable
    Inherits System.Windows.Forms.ProfessionalColorTable

    ''' <summary>
    ''' One base colour per button state; changing a field recolours all three stops of that state's
    ''' gradient.
    ''' </summary>
    Private _MouseoverColor As Color = System.Drawing.Color.White
    Private _MousedownColor As Color = System.Drawing.Color.Gold
    Private _CheckedColor As Color = System.Drawing.Color.Yellow
    Private _OverflowButtonColor As Color = System.Drawing.Color.Red
    ' Return the right color from the color table
    Public Overrides ReadOnly Property ButtonSelectedGradientBegin() As Color
        Get
            ' A percentage of 0.5 sets the begin stop halfway between the base's light shade and
            ' its lightest shade.
            Return ControlPaint.Light(_MouseoverColor, 0.5)
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientMiddle() As Color
        Get
            Return _MouseoverColor
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientEnd() As Color
        Get
            ' Percentage 0 gives the plain dark shade rather than the base itself, so the gradient
            ' ends darker than its middle.
            Return ControlPaint.Dark(_MouseoverColor, 0)
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientBegin() As Color
        Get
            ' Percentage 1 gives the lightest shade, so the pressed gradient fades from near white
            ' into gold.
            Return ControlPaint.Light(_MousedownColor, 1)
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientMiddle() As Color
        Get
            Return _MousedownColor
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientEnd() As Color
        Get
            Return ControlPaint.Dark(_MousedownColor, 0)
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientBegin() As Color
        Get
            Return ControlPaint.Light(_CheckedColor, 1)
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientMiddle() As Color
        Get
            Return _CheckedColor
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientEnd() As Color
        Get
            Return ControlPaint.Dark(_CheckedColor, 0)
        End Get
    End Property

    Public Overrides ReadOnly Property OverflowButtonGradientBegin() As Color
        Get
            Return ControlPaint.Light(_OverflowButtonColor, 0.5)
        End Get
    End Property

    Public Overrides ReadOnly Property OverflowButtonGradientMiddle() As Color
        Get
            Return _OverflowButtonColor
        End Get
    End Property

    Public Overrides ReadOnly Property OverflowButtonGradientEnd() As Color
        Get
            ' The end stop repeats the begin stop instead of darkening, so the overflow button is
            ' light at both ends around a red middle.
            Return ControlPaint.Light(_OverflowButtonColor, 0.5)
        End Get
    End Property
End Class

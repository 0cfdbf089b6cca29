' Draws a playback progress bar. The caller passes position and duration through the Refresh
' overload, and OnPaint fills the left part of the control in proportion to position over
' duration. It uses gold shades while Playing is true and green shades otherwise.
Partial Public Class MySeekBar
    Inherits Control

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)

    End Sub

    Private myPlaying As Boolean = False
    Public Property Playing() As Boolean
        Get
            Return myPlaying
        End Get
        Set(ByVal Value As Boolean)
            myPlaying = Value
        End Set
    End Property

    Private myPosition As TimeSpan = TimeSpan.Zero
    Public Property Position() As TimeSpan
        Get
            Return myPosition
        End Get
        Set(ByVal Value As TimeSpan)
            myPosition = Value
        End Set
    End Property

    Private myDuration As TimeSpan = TimeSpan.Zero
    Public Property Duration() As TimeSpan
        Get
            Return myDuration
        End Get
        Set(ByVal Value As TimeSpan)
            myDuration = Value
        End Set
    End Property

    Public Overloads Sub Refresh(ByVal newPosition As TimeSpan, ByVal newDuration As TimeSpan)
        ' Tests the duration from the previous call, not newDuration, so the first update after a
        ' zero duration stores a zero position.
        If Duration > TimeSpan.Zero Then
            Position = newPosition
        Else
            Position = TimeSpan.Zero
        End If
        Duration = newDuration
        Refresh()
    End Sub

    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
        If Playing Then
            pe.Graphics.Clear(Color.DarkGoldenrod)
            ' A zero duration skips the fill and the division; Width 200, Position 30 s and
            ' Duration 120 s give a 50-pixel bar.
            If Duration > TimeSpan.Zero AndAlso Position >= TimeSpan.Zero Then
                pe.Graphics.FillRectangle(Brushes.Gold, 0, 0, CInt(Fix(Width * Position.Ticks / Duration.Ticks)), Height)
            End If
        Else
            pe.Graphics.Clear(Color.Green)
            If Duration > TimeSpan.Zero AndAlso Position >= TimeSpan.Zero Then
                pe.Graphics.FillRectangle(Brushes.GreenYellow, 0, 0, CInt(Fix(Width * Position.Ticks / Duration.Ticks)), Height)
            End If
        End If
    End Sub
End Class

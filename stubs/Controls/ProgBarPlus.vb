' Stand-in for the third-party progress bar control that no package registry serves:
' only the members Form1 calls. Draws the bar, the percent, or a running block.
Namespace ProgBar
    Public Class ProgBarPlus
        Inherits Control

        Public Enum eBarType
            _2_KnightRace
            CylonBar
            Standard
        End Enum

        Public Enum eTextShow
            None
            Percentage
        End Enum

        Private _value As Integer
        Private _pos As Integer
        Private WithEvents _run As New Timer With {.Interval = 50}
        Public BarType As eBarType
        Public TextShow As eTextShow

        Public Sub New()
            DoubleBuffered = True
        End Sub

        Public Property Value As Integer
            Get
                Return _value
            End Get
            Set(v As Integer)
                _value = Math.Max(0, Math.Min(100, v))
                Invalidate()
            End Set
        End Property

        Public Property CylonRun As Boolean
            Get
                Return _run.Enabled
            End Get
            Set(v As Boolean)
                _run.Enabled = v
                _pos = 0
                Invalidate()
            End Set
        End Property

        Private Sub _run_Tick(sender As Object, e As EventArgs) Handles _run.Tick
            _pos = (_pos + 4) Mod (Width + 40)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(Color.WhiteSmoke)
            If CylonRun Then
                e.Graphics.FillRectangle(Brushes.SteelBlue, _pos - 40, 0, 40, Height)
            Else
                e.Graphics.FillRectangle(Brushes.SteelBlue, 0, 0, Width * _value \ 100, Height)
            End If
            If TextShow = eTextShow.Percentage Then
                TextRenderer.DrawText(e.Graphics, _value & "%", Font, ClientRectangle, Color.Black)
            End If
            e.Graphics.DrawRectangle(Pens.Gray, 0, 0, Width - 1, Height - 1)
        End Sub
    End Class
End Namespace

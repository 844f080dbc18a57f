' Stand-in for the third-party sky radar that no package registry serves: only the
' members Form1 calls. Draws a sky plot with each item at its azimuth and elevation
' into Image and shows it in the given picture box.
Namespace Blaney
    Public Class RadarItem
        Public ID, Size, Azimuth, Elevation As Integer
        Public TextBrush, FillBrush As Brush
        Public Text As String
    End Class

    Public Class CircleRadarItem
        Inherits RadarItem

        Public Sub New(id As Integer, size As Integer, azimuth As Integer, elevation As Integer, textBrush As Brush, fillBrush As Brush, text As String)
            Me.ID = id : Me.Size = size : Me.Azimuth = azimuth : Me.Elevation = elevation
            Me.TextBrush = textBrush : Me.FillBrush = fillBrush : Me.Text = text
        End Sub
    End Class

    Public Class Radar
        Private ReadOnly _box As PictureBox
        Public ReadOnly Items As New List(Of RadarItem)
        Public Image As Image

        Public Sub New(box As PictureBox)
            _box = box
            ClearItem()
        End Sub

        Public Sub AddItem(item As RadarItem)
            Items.Add(item)
            Draw()
        End Sub

        Public Sub ClearItem()
            Dim old As Image = Image
            Items.Clear()
            Image = New Bitmap(_box.Width, _box.Height)
            Draw()
            If old IsNot Nothing Then old.Dispose()
        End Sub

        Private Sub Draw()
            Dim r As Single = Math.Min(Image.Width, Image.Height) / 2 - 14
            Dim cx As Single = Image.Width / 2, cy As Single = Image.Height / 2
            Using g As Graphics = Graphics.FromImage(Image)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.Clear(Color.Black)
                For Each k As Single In {1, 2 / 3, 1 / 3}
                    g.DrawEllipse(Pens.DarkGreen, cx - r * k, cy - r * k, 2 * r * k, 2 * r * k)
                Next
                g.DrawLine(Pens.DarkGreen, cx - r, cy, cx + r, cy)
                g.DrawLine(Pens.DarkGreen, cx, cy - r, cx, cy + r)
                g.DrawString("N", SystemFonts.DefaultFont, Brushes.Lime, cx - 5, cy - r - 14)
                For Each it As RadarItem In Items
                    Dim d As Double = r * (90 - it.Elevation) / 90, a As Double = it.Azimuth * Math.PI / 180
                    Dim x As Single = cx + d * Math.Sin(a) - it.Size / 2, y As Single = cy - d * Math.Cos(a) - it.Size / 2
                    g.FillEllipse(it.FillBrush, x, y, it.Size, it.Size)
                    g.DrawString(it.Text, SystemFonts.DefaultFont, it.TextBrush, x + 2, y + 5)
                Next
            End Using
            _box.Image = Image
            _box.Invalidate()
        End Sub
    End Class
End Namespace

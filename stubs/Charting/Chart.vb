' Stand-in for the chart control: Mono's System.Windows.Forms.DataVisualization throws
' NotImplementedException on Series.Add. Only the members Form1 calls; draws one bar a
' point of the first series, with its label and colour.
Imports System.Collections.ObjectModel

Namespace System.Windows.Forms.DataVisualization.Charting
    Public Enum ChartValueType
        Auto
        [String]
    End Enum

    Public Class DataPoint
        Public YValue As Double
        Public AxisLabel As String = ""
        Public Color As Color
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)
        Friend Chart As Chart

        Public Overloads Function Add(y As Double) As DataPoint
            Dim p As New DataPoint With {.YValue = y}
            Add(p)
            Return p
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As DataPoint)
            MyBase.InsertItem(index, item)
            If Chart IsNot Nothing Then Chart.Invalidate()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            If Chart IsNot Nothing Then Chart.Invalidate()
        End Sub
    End Class

    Public Class Series
        Public ReadOnly Points As New DataPointCollection
        Public XValueType As ChartValueType
    End Class

    Public Class SeriesCollection
        Inherits Collection(Of Series)
        Friend Chart As Chart

        Protected Overrides Sub InsertItem(index As Integer, item As Series)
            MyBase.InsertItem(index, item)
            item.Points.Chart = Chart
        End Sub
    End Class

    Public Class Chart
        Inherits Control
        Public ReadOnly Series As New SeriesCollection With {.Chart = Me}

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If Series.Count = 0 OrElse Series(0).Points.Count = 0 Then Return
            Dim pts As DataPointCollection = Series(0).Points
            Dim w As Single = (Width - 10) / pts.Count, h As Integer = Height - 34
            For i As Integer = 0 To pts.Count - 1
                ' Bars share a fixed scale of 0 to 60 and taller values are clipped at 60, unlike
                ' the library chart, whose Y axis scales to the data by default.
                Dim p As DataPoint = pts(i), bh As Single = h * Math.Min(p.YValue, 60) / 60
                Using b As New SolidBrush(If(p.Color.IsEmpty, Color.SteelBlue, p.Color))
                    e.Graphics.FillRectangle(b, 5 + i * w + 2, 17 + h - bh, w - 4, bh)
                End Using
                If p.YValue > 0 Then e.Graphics.DrawString(p.YValue.ToString(), Font, Brushes.Black, 5 + i * w + 2, 3 + h - bh)
                e.Graphics.DrawString(p.AxisLabel, Font, Brushes.Black, 5 + i * w + 2, Height - 16)
            Next
            e.Graphics.DrawLine(Pens.Gray, 5, 17 + h, Width - 5, 17 + h)
        End Sub
    End Class
End Namespace

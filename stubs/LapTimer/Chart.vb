' Stand-in for System.Windows.Forms.DataVisualization.Charting (Mono ships only a placeholder of it).
' It holds only the members the lap timer calls, keeps each series' points and draws every series
' as a plain line inside the control, with its legend text.
Imports System.ComponentModel
Imports System.Drawing

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum DateTimeIntervalType
        Auto
        Hours
    End Enum

    Public Enum TickMarkStyle
        InsideArea
    End Enum

    Public Enum SeriesChartType
        Line
    End Enum

    Public Enum ChartValueType
        Auto
        DateTime
    End Enum

    Public Class TickMark
        Public Property Interval As Double
        Public Property IntervalType As DateTimeIntervalType
        Public Property TickMarkStyle As TickMarkStyle
    End Class

    Public Class Grid
        Public Property Enabled As Boolean
        Public Property Interval As Double
        Public Property IntervalType As DateTimeIntervalType
        Public Property LineColor As Color
    End Class

    Public Class LabelStyle
        Public Property Format As String
    End Class

    Public Class Axis
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
        Public Property Interval As Double
        Public Property IntervalType As DateTimeIntervalType
        Public Property IsReversed As Boolean
        Public Property IsStartedFromZero As Boolean = True
        Public ReadOnly Property LabelStyle As New LabelStyle
        Public ReadOnly Property MajorTickMark As New TickMark
        Public ReadOnly Property MinorTickMark As New TickMark
        Public ReadOnly Property MajorGrid As New Grid
        Public ReadOnly Property MinorGrid As New Grid
    End Class

    Public Class ElementPosition
        Public Property Auto As Boolean = True
        Public Property Height As Single
        Public Property Width As Single
    End Class

    Public Class ChartArea
        Public Property Name As String
        Public ReadOnly Property Position As New ElementPosition
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisY As New Axis
    End Class

    Public Class Legend
        Public Property Name As String
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValue As Double
    End Class

    Public Class DataPointCollection
        Inherits List(Of DataPoint)

        Friend Chart As Chart

        Public Overloads Sub Add(ByVal y As Object)
            MyBase.Add(New DataPoint With {.XValue = Count + 1, .YValue = Convert.ToDouble(y)})
            If Chart IsNot Nothing Then Chart.Invalidate()
        End Sub

        Public Sub AddXY(ByVal x As Object, ByVal y As Object)
            Dim xValue As Double = If(TypeOf x Is Date, CDate(x).ToOADate(), Convert.ToDouble(x))
            MyBase.Add(New DataPoint With {.XValue = xValue, .YValue = Convert.ToDouble(y)})
            If Chart IsNot Nothing Then Chart.Invalidate()
        End Sub

        Public Overloads Sub Clear()
            MyBase.Clear()
            If Chart IsNot Nothing Then Chart.Invalidate()
        End Sub
    End Class

    Public Class Series
        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Property Name As String
        Public Property ChartArea As String
        Public Property ChartType As SeriesChartType
        Public Property Legend As String
        Public Property LegendText As String
        Public Property XValueType As ChartValueType
        Public ReadOnly Property Points As New DataPointCollection
    End Class

    Public Class SeriesCollection
        Inherits List(Of Series)

        Friend Chart As Chart

        Public Overloads Sub Add(ByVal s As Series)
            s.Points.Chart = Chart
            MyBase.Add(s)
            Chart.Invalidate()
        End Sub

        Public Overloads Function Add(ByVal name As String) As Series
            Dim s As New Series(name)
            Add(s)
            Return s
        End Function

        Public Overloads Sub Clear()
            MyBase.Clear()
            Chart.Invalidate()
        End Sub

        ''' <summary>
        ''' A name that matches no series gives Nothing here, while the library's name indexer
        ''' throws ArgumentException.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As Series
            Get
                Return Find(Function(s) s.Name = name)
            End Get
        End Property
    End Class

    Public Class Chart
        Inherits Control
        Implements ISupportInitialize

        Public ReadOnly Property ChartAreas As New List(Of ChartArea)
        Public ReadOnly Property Series As New SeriesCollection
        Public ReadOnly Property Legends As New List(Of Legend)

        Private Shared ReadOnly Colors As Color() = {Color.Blue, Color.Red, Color.Green, Color.DarkOrange, Color.Purple, Color.Teal}

        Public Sub New()
            Series.Chart = Me
            DoubleBuffered = True
            BackColor = Color.White
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim area As Rectangle = New Rectangle(40, 10, Math.Max(Width - 50, 1), Math.Max(Height - 30, 1))
            Dim all = Series.SelectMany(Function(s) s.Points).ToList()
            e.Graphics.DrawRectangle(Pens.Gray, area)
            If all.Count = 0 Then Return
            ' Only the first chart area's Y axis limits and IsReversed are used. AxisX limits,
            ' intervals, grids, tick marks, label formats, chart types and IsStartedFromZero
            ' change nothing here, though the library applies them. With an automatic minimum the
            ' lowest Y value becomes the bottom of the plot.
            Dim axisY As Axis = If(ChartAreas.Count > 0, ChartAreas(0).AxisY, New Axis)
            Dim minX = all.Min(Function(p) p.XValue), maxX = all.Max(Function(p) p.XValue)
            Dim minY = If(Double.IsNaN(axisY.Minimum), all.Min(Function(p) p.YValue), axisY.Minimum)
            Dim maxY = If(Double.IsNaN(axisY.Maximum), all.Max(Function(p) p.YValue), axisY.Maximum)
            If maxX = minX Then maxX = minX + 1
            If maxY = minY Then maxY = minY + 1
            e.Graphics.DrawString(minY.ToString("0.###"), Font, Brushes.Black, 0, If(axisY.IsReversed, area.Top, area.Bottom - Font.Height))
            e.Graphics.DrawString(maxY.ToString("0.###"), Font, Brushes.Black, 0, If(axisY.IsReversed, area.Bottom - Font.Height, area.Top))
            For i As Integer = 0 To Series.Count - 1
                Dim color = Colors(i Mod Colors.Length)
                Dim pts = Series(i).Points.Select(Function(p)
                                                      Dim fy = (p.YValue - minY) / (maxY - minY)
                                                      If Not axisY.IsReversed Then fy = 1 - fy
                                                      Return New PointF(CSng(area.Left + (p.XValue - minX) / (maxX - minX) * area.Width), CSng(area.Top + fy * area.Height))
                                                  End Function).ToArray()
                e.Graphics.SetClip(area)
                Using pen As New Pen(color, 2)
                    If pts.Length > 1 Then e.Graphics.DrawLines(pen, pts)
                    If pts.Length = 1 Then e.Graphics.DrawEllipse(pen, pts(0).X - 2, pts(0).Y - 2, 4, 4)
                End Using
                e.Graphics.ResetClip()
                Using brush As New SolidBrush(color)
                    e.Graphics.DrawString(If(Series(i).LegendText, Series(i).Name), Font, brush, area.Left + 4, area.Bottom + 2 - Font.Height * (Series.Count - i))
                End Using
            Next
        End Sub
    End Class
End Namespace

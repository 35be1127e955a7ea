' Stand-in for the .NET Framework chart control (System.Windows.Forms.DataVisualization), because Mono's throws NotImplementedException in Chart.BeginInit.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace System.Windows.Forms.DataVisualization.Charting


	Public Enum ChartDashStyle
		NotSet
		Solid
	End Enum

	Public Enum SeriesChartType
		Candlestick
	End Enum

	Public Enum ChartValueType
		[Double]
		Int64
	End Enum


	Public Class Grid
		Public Property LineColor As Color = Color.Black
	End Class


	Public Class Axis

		Public Property Title As String = ""
		Public Property LineColor As Color = Color.Black
		Public ReadOnly Property MajorGrid As New Grid
		Public ReadOnly Property MinorGrid As New Grid

		Friend m_dblMinimum As Double
		Friend m_dblMaximum As Double
		Friend m_dblInterval As Double


		Public Sub New()
			SetScale(0, 1)
		End Sub


		''' <summary>
		''' Widens the range to whole steps of 1, 2 or 5 times a power of ten, four to ten steps or so.
		''' </summary>
		Friend Sub SetScale(dblMin As Double, dblMax As Double)

			' One value still gets a range
			If dblMax <= dblMin Then dblMax = dblMin + 1

			' Pick the Step
			Dim dblRaw As Double = (dblMax - dblMin) / 10
			Dim dblPower As Double = 10 ^ Math.Floor(Math.Log10(dblRaw))
			m_dblInterval = 10 * dblPower
			For Each intFactor In {5, 2, 1}
				If intFactor * dblPower >= dblRaw Then m_dblInterval = intFactor * dblPower
			Next

			' Round Outwards
			m_dblMinimum = Math.Floor(dblMin / m_dblInterval) * m_dblInterval
			m_dblMaximum = Math.Ceiling(dblMax / m_dblInterval) * m_dblInterval

		End Sub


		Friend Function Steps() As IEnumerable(Of Double)
			Return Enumerable.Range(0, CInt(Math.Round((m_dblMaximum - m_dblMinimum) / m_dblInterval)) + 1).Select(Function(i) m_dblMinimum + i * m_dblInterval)
		End Function


		Friend Function ToPixel(dblValue As Double, intFrom As Integer, intTo As Integer) As Single
			Return CSng(intFrom + (dblValue - m_dblMinimum) / (m_dblMaximum - m_dblMinimum) * (intTo - intFrom))
		End Function

	End Class


	Public Class ChartArea

		Friend m_cChart As Chart

		Public Property Name As String = ""
		Public ReadOnly Property AxisX As New Axis
		Public ReadOnly Property AxisY As New Axis
		Public ReadOnly Property AxisX2 As New Axis
		Public ReadOnly Property AxisY2 As New Axis


		''' <summary>
		''' Scales X to the points of this area's series, and Y from zero (or the lowest value below it) to the highest.
		''' </summary>
		Public Sub RecalculateAxesScale()

			' Gather Points
			Dim lstPoints = m_cChart.Series.Where(Function(s) s.ChartArea = Name).SelectMany(Function(s) s.Points).ToList()
			If lstPoints.Count = 0 Then Exit Sub

			' Scale, Redraw
			AxisX.SetScale(lstPoints.Min(Function(p) p.XValue), lstPoints.Max(Function(p) p.XValue))
			AxisY.SetScale(Math.Min(0, lstPoints.Min(Function(p) p.YValues.Min())), lstPoints.Max(Function(p) p.YValues.Max()))
			m_cChart.Invalidate()

		End Sub

	End Class


	Public Class ChartAreaCollection
		Inherits Collection(Of ChartArea)

		Private ReadOnly m_cChart As Chart

		Friend Sub New(cChart As Chart)
			m_cChart = cChart
		End Sub

		Protected Overrides Sub InsertItem(index As Integer, item As ChartArea)
			item.m_cChart = m_cChart
			MyBase.InsertItem(index, item)
		End Sub

	End Class


	Public Class DataPoint

		Public Property XValue As Double
		Public Property YValues As Double()

		Public Sub New(dblXValue As Double, dblYValues As Double())
			XValue = dblXValue
			YValues = dblYValues
		End Sub

	End Class


	Public Class Series
		Public Property Name As String = ""
		Public Property ChartArea As String = ""
		Public Property ChartType As SeriesChartType
		Public Property Color As Color = Color.Black
		Public Property IsVisibleInLegend As Boolean = True
		Public Property XValueType As ChartValueType
		Public Property YValueType As ChartValueType
		Public Property YValuesPerPoint As Integer = 1
		Public ReadOnly Property Points As New List(Of DataPoint)
	End Class


	Public Class Title
		Public Property Name As String = ""
	End Class


	''' <summary>
	''' Draws each candlestick point as a line from its low (Y 1) to its high (Y 0), with a short bar at its open and close (Y 2 and 3).
	''' </summary>
	Public Class Chart
		Inherits Control
		Implements ISupportInitialize

		Private m_blnInitializing As Boolean

		Public Property BorderlineColor As Color = Color.Black
		Public Property BorderlineDashStyle As ChartDashStyle
		Public ReadOnly Property ChartAreas As ChartAreaCollection
		Public ReadOnly Property Series As New List(Of Charting.Series)
		Public ReadOnly Property Titles As New List(Of Title)


		Public Sub New()
			ChartAreas = New ChartAreaCollection(Me)
			BackColor = Color.White
			DoubleBuffered = True
			ResizeRedraw = True
		End Sub


		Public Sub BeginInit() Implements ISupportInitialize.BeginInit
			m_blnInitializing = True
		End Sub


		Public Sub EndInit() Implements ISupportInitialize.EndInit
			m_blnInitializing = False
			Invalidate()
		End Sub


		Protected Overrides Sub OnPaint(e As PaintEventArgs)
			MyBase.OnPaint(e)
			If m_blnInitializing Then Exit Sub

			' Border
			If BorderlineDashStyle = ChartDashStyle.Solid Then
				Using pen As New Pen(BorderlineColor)
					e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
				End Using
			End If

			' Areas share the height, leaving room for labels and titles
			For intArea = 0 To ChartAreas.Count - 1
				Dim intTop = Height * intArea \ ChartAreas.Count
				Dim intBottom = Height * (intArea + 1) \ ChartAreas.Count
				Dim rPlot As New Rectangle(70, intTop + 10, Width - 85, intBottom - intTop - 50)
				If rPlot.Width > 0 AndAlso rPlot.Height > 0 Then DrawArea(e.Graphics, ChartAreas(intArea), rPlot)
			Next

		End Sub


		Private Sub DrawArea(g As Graphics, caArea As ChartArea, rPlot As Rectangle)
			Dim axX = caArea.AxisX
			Dim axY = caArea.AxisY
			Using brText As New SolidBrush(ForeColor), _
				  sfCenter As New StringFormat With {.Alignment = StringAlignment.Center}, _
				  sfRight As New StringFormat With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center}

				' X Grid, Labels, Line, Title
				Using pen As New Pen(axX.MajorGrid.LineColor)
					For Each dbl In axX.Steps()
						Dim sngX = axX.ToPixel(dbl, rPlot.Left, rPlot.Right)
						g.DrawLine(pen, sngX, rPlot.Top, sngX, rPlot.Bottom)
						g.DrawString(dbl.ToString("G6"), Font, brText, sngX, rPlot.Bottom + 3, sfCenter)
					Next
				End Using
				Using pen As New Pen(axX.LineColor)
					g.DrawLine(pen, rPlot.Left, rPlot.Bottom, rPlot.Right, rPlot.Bottom)
				End Using
				g.DrawString(axX.Title, Font, brText, rPlot.Left + rPlot.Width \ 2, rPlot.Bottom + 5 + Font.Height, sfCenter)

				' Y Grid, Labels, Line, Title (turned to read upwards)
				Using pen As New Pen(axY.MajorGrid.LineColor)
					For Each dbl In axY.Steps()
						Dim sngY = axY.ToPixel(dbl, rPlot.Bottom, rPlot.Top)
						g.DrawLine(pen, rPlot.Left, sngY, rPlot.Right, sngY)
						g.DrawString(dbl.ToString("G6"), Font, brText, rPlot.Left - 3, sngY, sfRight)
					Next
				End Using
				Using pen As New Pen(axY.LineColor)
					g.DrawLine(pen, rPlot.Left, rPlot.Top, rPlot.Left, rPlot.Bottom)
				End Using
				g.TranslateTransform(rPlot.Left - 65, rPlot.Top + rPlot.Height \ 2)
				g.RotateTransform(-90)
				g.DrawString(axY.Title, Font, brText, 0, 0, sfCenter)
				g.ResetTransform()

			End Using

			' Points: bars as wide as 0.8 of a sample, at most 12 pixels
			Dim sngHalf = CSng(Math.Min(6, 0.4 * rPlot.Width / (axX.m_dblMaximum - axX.m_dblMinimum)))
			For Each sSeries In Series.Where(Function(s) s.ChartArea = caArea.Name)
				Using pen As New Pen(sSeries.Color)
					For Each dp In sSeries.Points
						Dim sngX = axX.ToPixel(dp.XValue, rPlot.Left, rPlot.Right)
						g.DrawLine(pen, sngX, axY.ToPixel(dp.YValues(1), rPlot.Bottom, rPlot.Top), sngX, axY.ToPixel(dp.YValues(0), rPlot.Bottom, rPlot.Top))
						For Each dbl In dp.YValues.Skip(2)
							Dim sngY = axY.ToPixel(dbl, rPlot.Bottom, rPlot.Top)
							g.DrawLine(pen, sngX - sngHalf, sngY, sngX + sngHalf, sngY)
						Next
					Next
				End Using
			Next

		End Sub

	End Class


End Namespace

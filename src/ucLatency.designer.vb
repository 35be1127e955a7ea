<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucLatency
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim ChartArea2 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
		Dim Series2 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
		Dim Title2 As System.Windows.Forms.DataVisualization.Charting.Title = New System.Windows.Forms.DataVisualization.Charting.Title()
		Me.cLatency = New System.Windows.Forms.DataVisualization.Charting.Chart()
		Me.txtSql = New System.Windows.Forms.TextBox()
		Me.timTestTimer = New System.Windows.Forms.Timer(Me.components)
		Me.csConnection = New SQL_Server_Toolkit.ucConnectionString()
		CType(Me.cLatency, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'cLatency
		'
		Me.cLatency.BorderlineColor = System.Drawing.Color.Black
		Me.cLatency.BorderlineDashStyle = System.Windows.Forms.DataVisualization.Charting.ChartDashStyle.Solid
		ChartArea2.AxisX.MajorGrid.LineColor = System.Drawing.Color.LightGray
		ChartArea2.AxisX.MinorGrid.LineColor = System.Drawing.Color.Gainsboro
		ChartArea2.AxisX.Title = "Sample #"
		ChartArea2.AxisX2.LineColor = System.Drawing.Color.Gainsboro
		ChartArea2.AxisY.MajorGrid.LineColor = System.Drawing.Color.LightGray
		ChartArea2.AxisY.MinorGrid.LineColor = System.Drawing.Color.Gainsboro
		ChartArea2.AxisY.Title = "Latency (ms)"
		ChartArea2.AxisY2.LineColor = System.Drawing.Color.Gainsboro
		ChartArea2.Name = "ChartArea1"
		Me.cLatency.ChartAreas.Add(ChartArea2)
		Me.cLatency.Dock = System.Windows.Forms.DockStyle.Fill
		Me.cLatency.Location = New System.Drawing.Point(0, 199)
		Me.cLatency.Name = "cLatency"
		Series2.ChartArea = "ChartArea1"
		Series2.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Candlestick
		Series2.Color = System.Drawing.Color.Red
		Series2.IsVisibleInLegend = false
		Series2.Name = "Latency"
		Series2.XValueType = System.Windows.Forms.DataVisualization.Charting.ChartValueType.Int64
		Series2.YValuesPerPoint = 4
		Series2.YValueType = System.Windows.Forms.DataVisualization.Charting.ChartValueType.[Double]
		Me.cLatency.Series.Add(Series2)
		Me.cLatency.Size = New System.Drawing.Size(795, 250)
		Me.cLatency.TabIndex = 1
		Me.cLatency.Text = "Server Latency (ms/query)"
		Title2.Name = "Server Latency (ms/query)"
		Me.cLatency.Titles.Add(Title2)
		'
		'txtSql
		'
		Me.txtSql.Dock = System.Windows.Forms.DockStyle.Top
		Me.txtSql.Location = New System.Drawing.Point(0, 162)
		Me.txtSql.Multiline = True
		Me.txtSql.Name = "txtSql"
		Me.txtSql.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.txtSql.Size = New System.Drawing.Size(795, 37)
		Me.txtSql.TabIndex = 11
		Me.txtSql.Text = "SELECT 1;"
		Me.txtSql.UseSystemPasswordChar = true
		'
		'timTestTimer
		'
		Me.timTestTimer.Interval = 500
		'
		'csConnection
		'
		Me.csConnection.ConnectionString = "Data Source=;Initial Catalog=;Integrated Security=True;Connect Timeout=15"
		Me.csConnection.Dock = System.Windows.Forms.DockStyle.Top
		Me.csConnection.Location = New System.Drawing.Point(0, 0)
		Me.csConnection.Name = "csConnection"
		Me.csConnection.Size = New System.Drawing.Size(795, 162)
		Me.csConnection.TabIndex = 0
		'
		'ucLatency
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.cLatency)
		Me.Controls.Add(Me.txtSql)
		Me.Controls.Add(Me.csConnection)
		Me.Name = "ucLatency"
		Me.Size = New System.Drawing.Size(795, 449)
		CType(Me.cLatency, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(false)
		Me.PerformLayout

End Sub

    Friend WithEvents csConnection As ucConnectionString
    Friend WithEvents cLatency As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents txtSql As System.Windows.Forms.TextBox
    Friend WithEvents timTestTimer As System.Windows.Forms.Timer

End Class

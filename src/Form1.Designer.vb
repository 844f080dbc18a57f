Partial Public Class Form1
    Friend WithEvents lbFixtype, lbPD, lbHD, lbVD, lbDate, lbTime, lbLat, lbLon, lbSpd, lbTrack As Label
    Friend WithEvents btnConnect, btnCancel, btnTest As Button
    Friend WithEvents CbBComPort, cbTTFFMode As ComboBox
    Friend WithEvents nudTTFFCount As NumericUpDown
    Friend WithEvents Chart2 As DataVisualization.Charting.Chart
    Friend WithEvents CheckTimer As Timer
    Friend WithEvents pbRadar As PictureBox
    Private components As ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Function Place(Of T As Control)(c As T, x As Integer, y As Integer, w As Integer, h As Integer, Optional text As String = "") As T
        c.SetBounds(x, y, w, h)
        c.Text = text
        Controls.Add(c)
        Return c
    End Function

    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Text = "RenviNia AGPS Tool v1.10"
        Size = New Size(535, 620)
        KeyPreview = True
        CbBComPort = Place(New ComboBox, 10, 10, 120, 24)
        CbBBaudrate = Place(New ComboBox, 135, 10, 80, 24)
        btnConnect = Place(New Button, 225, 8, 85, 26, "Connect")
        btnCancel = Place(New Button, 315, 8, 85, 26, "Disconnect")
        btnCancel.Enabled = False
        Dim captions() As String = {"Fix", "PDOP", "HDOP", "VDOP", "Date", "Time", "Latitude", "Longitude", "Speed", "Track"}
        Dim values(9) As Label
        For i As Integer = 0 To 9
            Place(New Label, 10, 48 + i * 24, 70, 20, captions(i))
            values(i) = Place(New Label, 80, 48 + i * 24, 160, 20)
        Next
        lbFixtype = values(0) : lbPD = values(1) : lbHD = values(2) : lbVD = values(3) : lbDate = values(4)
        lbTime = values(5) : lbLat = values(6) : lbLon = values(7) : lbSpd = values(8) : lbTrack = values(9)
        pbRadar = Place(New PictureBox, 269, 44, 240, 240)
        Chart2 = Place(New DataVisualization.Charting.Chart, 10, 292, 499, 150)
        Chart2.Series.Add(New DataVisualization.Charting.Series)
        rdb7day = Place(New RadioButton, 10, 450, 80, 24, "7 days")
        rdb14day = Place(New RadioButton, 95, 450, 80, 24, "14 days")
        rdb30day = Place(New RadioButton, 180, 450, 80, 24, "30 days")
        btnDownload = Place(New Button, 269, 449, 100, 26, "Download")
        lblHEPOReady = Place(New Label, 375, 454, 140, 20)
        lblExpDate = Place(New Label, 10, 482, 300, 20, "Expire Date")
        lblinfo = Place(New Label, 10, 506, 499, 20, "Information")
        PBar1 = Place(New ProgBar.ProgBarPlus, 10, 532, 499, 24)
        cbTTFFMode = Place(New ComboBox, 545, 10, 130, 24)
        cbTTFFMode.DropDownStyle = ComboBoxStyle.DropDownList
        cbTTFFMode.Items.AddRange({"Cold Start", "Warm Start", "Hot Start", "Factory Reset"})
        cbTTFFMode.SelectedIndex = 0
        Place(New Label, 685, 13, 40, 20, "Runs")
        nudTTFFCount = Place(New NumericUpDown, 725, 10, 60, 24)
        nudTTFFCount.Maximum = 1000
        nudTTFFCount.Value = 1
        btnStart = Place(New Button, 545, 40, 80, 26, "Start")
        btnStop = Place(New Button, 630, 40, 80, 26, "Stop")
        btnClearTable = Place(New Button, 715, 40, 90, 26, "Clear table")
        btnTest = Place(New Button, 810, 40, 80, 26, "Test")
        DataGridView1 = Place(New DataGridView, 545, 76, 380, 480)
        DataGridView1.AllowUserToAddRows = False
        DataGridView1.Columns.Add("Mode", "Mode")
        DataGridView1.Columns.Add("Run", "Run")
        DataGridView1.Columns.Add("TTFF", "TTFF (s)")
        rdb7day.Enabled = False : rdb14day.Enabled = False : rdb30day.Enabled = False : btnDownload.Enabled = False
        SerialPort1 = New IO.Ports.SerialPort(components)
        Timer1 = New Timer(components) With {.Interval = 100}
        Timer2 = New Timer(components) With {.Interval = 250}
        Timer3 = New Timer(components) With {.Interval = 20}
        GetACKTimer = New Timer(components) With {.Interval = 1000}
        ContinueTimer = New Timer(components) With {.Interval = 1000}
        WaitNoFixTimer = New Timer(components) With {.Interval = 1000}
        SendHEPOTimer = New Timer(components) With {.Interval = 100}
        CheckTimer = New Timer(components) With {.Interval = 1000}
        bkWork = New ComponentModel.BackgroundWorker
        AddHandler btnConnect.Click, AddressOf btnConnect_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        AddHandler KeyDown, AddressOf Form1_KeyDown
        AddHandler GetACKTimer.Tick, AddressOf GetACKTimer_Tick
        AddHandler btnTest.Click, AddressOf btnTest_Click
        AddHandler ContinueTimer.Tick, AddressOf ContinueTimer_Tick
        AddHandler Timer3.Tick, AddressOf Timer3_Tick
        AddHandler btnDownload.Click, AddressOf btnDownload_Click
        AddHandler bkWork.DoWork, AddressOf bkWork_DoWork
        AddHandler bkWork.RunWorkerCompleted, AddressOf bkWork_RunWorkerCompleted
        AddHandler rdb7day.CheckedChanged, AddressOf rdb7day_CheckedChanged
        AddHandler rdb14day.CheckedChanged, AddressOf rdb14day_CheckedChanged
        AddHandler rdb30day.CheckedChanged, AddressOf rdb30day_CheckedChanged
        AddHandler CheckTimer.Tick, AddressOf CheckTimer_Tick
        rdb7day.Checked = True
    End Sub
End Class

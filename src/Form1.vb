' Reads NMEA text from a serial GNSS receiver and shows fix type, position, local time, speed,
' satellite signal bars and a sky radar. Timer1 appends raw port text to strdata, and Timer2 takes
' the complete lines, sends each $ sentence to a parser by its three-letter type, and keeps the
' unfinished tail. GGA sets Act_Sat_Num, GSA uses it to fill strActSat or strActGLOSat with active
' satellite IDs, and GSV then marks satellites found in those lists, so active colouring reflects
' the latest GSA seen before the GSV group. Connecting opens the port and starts the timers;
' cancelling resets chart, radar and counters, then sends a binary packet from modeNMEA before the
' port closes.
Imports System.Runtime.InteropServices
Imports System.IO.Ports


Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.Timers

Imports ProgBar

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds only the bias in minutes, set in Form1_Load as the negated UTC offset, so a zone eight
    ''' hours ahead of UTC gives -480.
    ''' </summary>
    Public Structure TIME_ZONE_INFORMATION
        Public bias As Integer
    End Structure

    ''' <summary>
    ''' AllDisp_Sat_Num is the index of the next chart point; Disp_Sat_Num counts GPS and
    ''' GDisp_Sat_Num counts satellites with IDs 65 to 96, all reset when a new GSV group begins.
    ''' </summary>
    Public FixType, Act_Sat_Num, AllDisp_Sat_Num, Disp_Sat_Num, GDisp_Sat_Num, Date_Acc, intModulekind, intBaudrate As Integer
    ''' <summary>
    ''' While flagGSA is False, PhraseRMC also sets the fix type; while flagGGA is False, it writes
    ''' time and position.
    ''' </summary>
    Public blFix, flagGSA, flagGGA, blStop, flaghide As Boolean
    Public strActSat, strActGLOSat As String
    Public prechr As Byte
    Public _radar As Blaney.Radar
    Public tzi As TIME_ZONE_INFORMATION

#Region "Function"

    ''' <summary>
    ''' Field 2 is the fix mode, fields 3 onward are satellite IDs, and fields 15 to 17 are the
    ''' dilution values. The first ID picks the list: 65 to 96 fills strActGLOSat, anything else
    ''' strActSat. Each ID gets a trailing comma, so IDs 3, 12 and 20 give "3,12,20,", which
    ''' PhraseGPGSV needs for its comma-bounded search. On Error Resume Next lets a missing field
    ''' skip only that statement.
    ''' </summary>
    Public Sub PhraseGNGSA(ByVal strGSA)     'Parsing GSA 1 messages'
        On Error Resume Next

        Dim gsaDatas As Array
        Dim DivideNumberGSA As Integer

        gsaDatas = Split(strGSA, ",")

        Select Case Val(gsaDatas(2))
            Case 1
                lbFixtype.ForeColor = Color.Red
                Me.lbFixtype.Text = "No Fix"
                FixType = 1
                blFix = False
            Case 2
                lbFixtype.ForeColor = Color.Green
                Me.lbFixtype.Text = "2D"
                FixType = 2
                blFix = True
            Case 3
                lbFixtype.ForeColor = Color.Green
                Me.lbFixtype.Text = "3D"
                FixType = 3
                blFix = True
        End Select

        If Act_Sat_Num > 0 Then

            ' DivideNumberGSA is still 0 here, so this tests the first satellite field, index 3.
            If gsaDatas(DivideNumberGSA + 3) <> "" Then

                If Val(gsaDatas(DivideNumberGSA + 3)) >= 65 And Val(gsaDatas(DivideNumberGSA + 3)) <= 96 Then

                    strActGLOSat = ""
                    For DivideNumberGSA = 0 To Act_Sat_Num - 1
                        ' Act_Sat_Num from GGA sets how many IDs are copied, but index i is taken
                        ' only while i is below Length minus 4; with 18 fields copying stops after
                        ' i = 13.
                        If (DivideNumberGSA < (gsaDatas.Length - 4)) Then
                            strActGLOSat = strActGLOSat + gsaDatas(DivideNumberGSA + 3) + ","
                        End If
                    Next

                Else
                    strActSat = ""
                    For DivideNumberGSA = 0 To Act_Sat_Num - 1
                        If (DivideNumberGSA < (gsaDatas.Length - 4)) Then
                            strActSat = strActSat + gsaDatas(DivideNumberGSA + 3) + ","
                        End If
                    Next
                End If

            End If

        Else
            strActSat = ""
            strActGLOSat = ""
        End If

        ' Val stops at the first character it cannot read, so a last field such as "1.2*3A" still
        ' yields 1.2.
        lbPD.Text = Format(Val(gsaDatas(15)), "#0.0")
        lbHD.Text = Format(Val(gsaDatas(16)), "#0.0")
        lbVD.Text = Format(Val(gsaDatas(17)), "#0.0")

    End Sub

    ''' <summary>
    ''' Each sentence carries up to four satellites in blocks of four fields: for block k, the ID is
    ''' field 4k, elevation 4k+1, azimuth 4k+2 and SNR 4k+3, so block 2 uses fields 8 to 11. A
    ''' satellite with an empty SNR field gets no bar and no radar item.
    ''' </summary>
    Public Sub PhraseGPGSV(ByVal strGSV)     'Parsing GSV messages'
        On Error Resume Next


        Dim gsvDatas As Array
        Dim DivideNumber As Integer

        gsvDatas = Split(strGSV, ",")

        For DivideNumber = 1 To 4

            ' A sentence with three satellites has 16 fields, so block 4, needing index 19, is
            ' skipped.
            If gsvDatas.Length - 1 >= (DivideNumber * 4 + 3) Then

                If gsvDatas(DivideNumber * 4 + 3) <> "" Then

                    Chart2.Series(0).Points.Add(Val(gsvDatas(DivideNumber * 4 + 3)))
                    ' The point just added sits at AllDisp_Sat_Num because Timer2 clears the
                    ' points and zeroes this counter together at the start of each GSV group.
                    Chart2.Series(0).Points(AllDisp_Sat_Num).AxisLabel = gsvDatas(DivideNumber * 4)

                    If Val(gsvDatas(DivideNumber * 4)) < 65 Then    'GPS Satellite '

                        ' Wrapping both sides in commas keeps IDs from matching inside others:
                        ' ",3,12," holds ",3," but not ",13,".
                        If InStr("," & strActSat, "," & gsvDatas(DivideNumber * 4) & ",") > 0 Then

                            ' The item takes the ID, 24, the azimuth field, the elevation field,
                            ' two brushes and the SNR as label text.
                            Dim item As Blaney.RadarItem = New Blaney.CircleRadarItem(CInt(gsvDatas(DivideNumber * 4)), 24, CInt(Val(gsvDatas(DivideNumber * 4 + 2))), CInt(Val(gsvDatas(DivideNumber * 4 + 1))), Brushes.White, Brushes.Blue, Format(Val(gsvDatas(DivideNumber * 4 + 3)), "##"))
                            _radar.AddItem(item)
                            Chart2.Series(0).Points(AllDisp_Sat_Num).Color = Color.Blue

                        Else

                            Chart2.Series(0).Points(AllDisp_Sat_Num).Color = Color.LightBlue

                        End If

                        Disp_Sat_Num += 1

                    Else  'GLONASS

                        If Val(gsvDatas(DivideNumber * 4)) >= 65 And Val(gsvDatas(DivideNumber * 4)) <= 96 Then

                            If InStr("," & strActGLOSat, "," & gsvDatas(DivideNumber * 4) & ",") > 0 Then

                                Dim item As Blaney.RadarItem = New Blaney.CircleRadarItem(CInt(gsvDatas(DivideNumber * 4)), 24, CInt(Val(gsvDatas(DivideNumber * 4 + 2))), CInt(Val(gsvDatas(DivideNumber * 4 + 1))), Brushes.White, Brushes.Green, Format(Val(gsvDatas(DivideNumber * 4 + 3)), "##"))
                                _radar.AddItem(item)
                                Chart2.Series(0).Points(AllDisp_Sat_Num).Color = Color.Green

                            Else

                                Chart2.Series(0).Points(AllDisp_Sat_Num).Color = Color.LightGreen

                            End If


                            GDisp_Sat_Num += 1

                        Else
                            ' IDs above 96 get only a grey bar and count toward neither
                            ' Disp_Sat_Num nor GDisp_Sat_Num.
                            Chart2.Series(0).Points(AllDisp_Sat_Num).Color = Color.LightGray
                        End If

                    End If

                    AllDisp_Sat_Num += 1

                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Field 1 is UTC time, 2 status, 3 to 6 latitude and longitude with hemispheres, 7 speed in
    ''' knots, 8 track and 9 date. An empty time field blanks the labels and exits before speed,
    ''' track and date are touched. Status "A" can only show "2D" here, since RMC carries no 3D
    ''' mode.
    ''' </summary>
    Public Sub PhraseRMC(ByVal strRMC)      'Parsing RMC messages'
        On Error Resume Next

        Dim rmcDatas As Array

        rmcDatas = Split(strRMC, ",")

        If flagGSA = False Then

            If (rmcDatas(1) = "") Then
                lbFixtype.ForeColor = Color.Red
                Me.lbFixtype.Text = "No Fix"
                FixType = 1
                blFix = False
                Me.lbDate.Text = ""
                Me.lbTime.Text = ""
                Me.lbLat.Text = ""
                Me.lbLon.Text = ""
                Exit Sub

            Else
                Select Case rmcDatas(2)
                    Case "V"
                        lbFixtype.ForeColor = Color.Red
                        Me.lbFixtype.Text = "No Fix"
                        FixType = 1
                        blFix = False
                    Case "A"
                        lbFixtype.ForeColor = Color.Green
                        Me.lbFixtype.Text = "2D"
                        FixType = 2
                        blFix = True
                    Case Else
                        FixType = 1
                        blFix = False
                End Select
            End If

        End If

        If flagGGA = False Then

            ' The hour is shifted from UTC to local time by subtracting tzi.bias, which is in
            ' minutes. With a bias of -480 and a UTC hour of 20, the local hour is 28, so 28
            ' Mod 24 shows 04; with a bias of 300 and a UTC hour of 2 it is -3, so 24 is added first.
            Me.lbTime.Text = Format((Val(Microsoft.VisualBasic.Left(rmcDatas(1), 2)) - (tzi.bias / 60) + 24) Mod 24, "#00") & ":" & Mid(rmcDatas(1), 3, 2) & ":" & Mid(rmcDatas(1), 5, 2)

            ' When the shifted hour reaches 24 or more, Date_Acc adds one to the day shown on
            ' the date line below; when it falls below 0, it takes one away.
            If (((Val(Microsoft.VisualBasic.Left(rmcDatas(1), 2))) - (tzi.bias / 60)) \ 24 > 0) Then
                Date_Acc = 1
            ElseIf ((Val(Microsoft.VisualBasic.Left(rmcDatas(1), 2))) - (tzi.bias / 60)) < 0 Then
                Date_Acc = -1
            Else
                Date_Acc = 0
            End If

            ' Latitude arrives as ddmm.mmmm: "2503.1234" gives 25 + 3.1234/60 = 25.052057 degrees.
            If Val(rmcDatas(3)) > 0 Then
                Me.lbLat.Text = rmcDatas(4) + " " + Format(Val(Microsoft.VisualBasic.Left(rmcDatas(3), 2)) + Val(Mid(rmcDatas(3), 3)) / 60, "#0.000000") + "°"
            Else
                Me.lbLat.Text = Format(0, "0.0°")
            End If

            If Val(rmcDatas(5)) > 0 Then
                ' Longitude uses three degree digits: "12130.5000" gives 121 + 30.5/60 =
                ' 121.508333 degrees.
                Me.lbLon.Text = rmcDatas(6) + " " + Format(Val(Microsoft.VisualBasic.Left(rmcDatas(5), 3)) + Val(Mid(rmcDatas(5), 4)) / 60, "##0.000000") + "°"
            Else
                Me.lbLon.Text = Format(0, "0.0°")
            End If
        End If

        ' Knots are converted by 1.852, so 10 knots shows 18.52 km/hr.
        lbSpd.Text = Format(Val(rmcDatas(7)) * 1.852, "#0.00") + " (km/hr)"

        If (Val(rmcDatas(8)) = 0) Then
            lbTrack.Text = "0.0°"
        Else
            lbTrack.Text = (rmcDatas(8)).ToString + "°"
        End If

        ' The date arrives as ddmmyy, and the year is taken as 2000 plus yy; DateSerial carries
        ' Date_Acc over the end of a month or year.
        Dim dtLocal As Date = DateSerial(2000 + Val(Microsoft.VisualBasic.Right(rmcDatas(9), 2)), Val(Mid(rmcDatas(9), 3, 2)), Val(Microsoft.VisualBasic.Left(rmcDatas(9), 2)) + Date_Acc)
        ' Str puts a leading space before a positive year.
        Me.lbDate.Text = Str(dtLocal.Year) & "/" & Format(dtLocal.Month, "#00") & "/" & Format(dtLocal.Day, "#00")


    End Sub

#End Region


#Region "Butten Subroutine"

    ''' <summary>
    ''' If the port is already open, it is closed and the handler returns with the connect button
    ''' left disabled. Any failure setting the name or baud rate or opening the port jumps to
    ''' Line_err, which re-enables the button. On success, GetModuleCommand records the baud rate
    ''' for modeNMEA, and the read and parse timers start.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        btnConnect.Enabled = False
        btnCancel.Focus()

        If SerialPort1.IsOpen() = True Then
            SerialPort1.Close()
            Exit Sub
        End If

        On Error GoTo Line_err
        SerialPort1.PortName = CbBComPort.Text
        On Error GoTo Line_err
        SerialPort1.BaudRate = CInt(CbBBaudrate.Text)
        On Error GoTo Line_err
        SerialPort1.Open()
        GoTo Line_Ok

Line_err:
        btnConnect.Enabled = True
        SerialPort1.Close()
        MsgBox("Open Port Error !", MsgBoxStyle.Critical, "Error")
        Exit Sub

Line_Ok:
        intModulekind = GetModuleCommand()
        Timer1.Enabled = True
        Timer2.Enabled = True
        GetACKTimer.Enabled = True

        CbBComPort.Enabled = False
        CbBBaudrate.Enabled = False
        btnCancel.Enabled = True
        btnStop.Enabled = False

    End Sub

    ''' <summary>
    ''' disconnect must run while the port is still open, because modeNMEA writes to it before
    ''' disconnect closes the port as its last step.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Chart2.Series(0).Points.Clear()
        Chart2.Series(0).XValueType = DataVisualization.Charting.ChartValueType.String

        Disp_Sat_Num = 0
        GDisp_Sat_Num = 0
        AllDisp_Sat_Num = 0

        Act_Sat_Num = 0

        Chart2.Series(0).Points.Add(0) 'Initializing Bar Chart'
        Chart2.Series(0).Points(0).AxisLabel = "CNR"

        _radar.Image.Dispose()
        _radar.ClearItem()

        blStop = True
        Timer1.Stop()
        Timer2.Stop()

        disconnect()

        btnConnect.Enabled = True
        CbBComPort.Enabled = True
        CbBBaudrate.Enabled = True
        btnStart.Enabled = True
        btnStop.Enabled = True
        btnClearTable.Enabled = True
        btnCancel.Enabled = False
        lblHEPOReady.Text = ""

    End Sub

#End Region


#Region "disconnect"

    ''' <summary>
    ''' Clearing strdata first keeps text from this session from being parsed after the next
    ''' connect.
    ''' </summary>
    Private Sub disconnect() 'This is for disconnect in initializing mode'

        strdata = ""

        _radar.ClearItem()
        modeNMEA()
        PBar1.Value = 0
        PBar1.BarType = ProgBar.ProgBarPlus.eBarType._2_KnightRace
        PBar1.TextShow = ProgBar.ProgBarPlus.eTextShow.None

        Me.lblExpDate.ForeColor = Color.Black
        Me.lblExpDate.Text = "Expire Date"

        Me.lblinfo.Text = "Information"

        btnDownload.Enabled = True
        Me.Text = "RenviNia AGPS Tool v1.10"

        Timer1.Enabled = False
        Timer2.Enabled = False
        Timer3.Enabled = False
        GetACKTimer.Enabled = False
        CheckTimer.Enabled = False

        InitSNR()


        SerialPort1.Close()

    End Sub

#End Region


#Region "Set NMEA Mode"

    ''' <summary>
    ''' Builds a 14-byte packet with intBaudrate in bytes 7 to 10, low byte first: 9600 is
    ''' &amp;H2580, giving &amp;H80, &amp;H25, 0, 0. Byte 11 is zero while the other bytes are
    ''' filled, then replaced by the checksum; bytes 12 and 13 are CR and LF. intBaudrate is set in
    ''' GetModuleCommand, so it is 0 before any connect. A failed write shows the exception and
    ''' disables Timer3.
    ''' </summary>
    Sub modeNMEA()

        Dim cmd(13) As Byte
        Dim i As Integer

        Dim itmp As Long

        gpsmode = 0

        cmd(0) = &H4
        cmd(1) = &H24
        cmd(2) = &HE
        cmd(3) = 0
        cmd(4) = &HFD
        cmd(5) = 0
        cmd(6) = 0
        itmp = intBaudrate
        cmd(7) = CByte(itmp And &HFF)
        For i = 8 To 10
            itmp = Fix(itmp / 256)
            cmd(i) = CByte(itmp And &HFF)
        Next i
        cmd(11) = 0
        cmd(12) = &HD
        cmd(13) = &HA

        cmd(11) = Gchksum(cmd)

        Try
            SerialPort1.Write(cmd, 0, 14)
        Catch ex As Exception
            MessageBox.Show("modeNMEA: " & ex.ToString)
            Timer3.Enabled = False
        End Try

    End Sub

    ''' <summary>
    ''' XORs bytes 2 through UBound minus 3, which for a 14-byte packet is bytes 2 to 10, leaving
    ''' out the checksum slot and the CR LF. The result is also left in prechr.
    ''' </summary>
    Function Gchksum(ByVal cmd() As Byte) As Byte

        Dim i As Integer

        prechr = cmd(2)

        For i = 3 To UBound(cmd) - 3
            prechr = prechr Xor cmd(i)
        Next
        Gchksum = prechr
    End Function

#End Region


    ''' <summary>
    ''' Ctrl+Alt+S toggles the width between 535 and 950; flaghide is True while the form is wide.
    ''' </summary>
    Private Sub Form1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        If e.KeyCode = Keys.S AndAlso e.Control = True AndAlso e.Alt = True Then
            If flaghide = True Then
                Me.Width = 535
                flaghide = False
            Else
                Me.Width = 950
                flaghide = True
            End If

        End If

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CbBComPort.Items.AddRange(SerialPort.GetPortNames())
        If CbBComPort.Items.Count > 0 Then CbBComPort.SelectedIndex = 0
        CbBBaudrate.Items.AddRange({"4800", "9600", "14400", "19200", "38400", "57600", "115200"})
        CbBBaudrate.Text = "9600"
        ' Negating the offset makes a UTC+8 zone give -480, the sign PhraseRMC expects when it
        ' subtracts bias/60.
        tzi.bias = -TimeZoneInfo.Local.GetUtcOffset(Now).TotalMinutes
        tDate = #1/1/1970#
        intUTCcor = 18
        ' ReDim 190 gives 191 elements, indices 0 to 190; the fixed header bytes are set once
        ' here.
        ReDim EPOpacket(190)
        EPOpacket(0) = &H4 : EPOpacket(1) = &H24 : EPOpacket(2) = 191 : EPOpacket(4) = &HD2 : EPOpacket(5) = &H2
        _radar = New Blaney.Radar(pbRadar)
        InitSNR()
    End Sub

    ''' <summary>
    ''' Leaves one zero-height bar labelled CNR so the chart has a point before any GSV arrives.
    ''' </summary>
    Sub InitSNR()
        Chart2.Series(0).Points.Clear()
        Chart2.Series(0).XValueType = DataVisualization.Charting.ChartValueType.String
        Chart2.Series(0).Points.Add(0)
        Chart2.Series(0).Points(0).AxisLabel = "CNR"
    End Sub

    ''' <summary>
    ''' Builds the PMTK command strings and stores the chosen baud rate; it returns 1 in every case.
    ''' </summary>
    Function GetModuleCommand() As Integer
        CmdHotStart = GetCMD("PMTK101", {}, 0)
        CmdWarmStart = GetCMD("PMTK102", {}, 0)
        CmdColdStart = GetCMD("PMTK103", {}, 0)
        CmdFactoryReset = GetCMD("PMTK104", {}, 0)
        CmdQueryFWversion = GetCMD("PMTK605", {}, 0)
        ChkEPO = GetCMD("PMTK607", {}, 0)
        intBaudrate = CInt(CbBBaudrate.Text)
        Return 1
    End Function

    ''' <summary>
    ''' The EPO day options and download button are enabled only when the first element equals
    ''' "AXN".
    ''' </summary>
    Sub SetEPOFunction(ByVal Cmd() As String)
        Dim blEPO As Boolean = (Cmd(0) = "AXN")
        rdb7day.Enabled = blEPO
        rdb14day.Enabled = blEPO
        rdb30day.Enabled = blEPO
        btnDownload.Enabled = blEPO
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If SerialPort1.IsOpen AndAlso SerialPort1.BytesToRead > 0 Then strdata &= SerialPort1.ReadExisting()
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        ' Parses each complete sentence once; the PMTK7xx replies stay for GetACKTimer.
        Static blGSV As Boolean
        ' Only text up to the last line feed is parsed: from "$GPRMC,...\n$GPGS" the RMC line is
        ' handled and "$GPGS" is kept for the next tick.
        Dim iEnd As Integer = strdata.LastIndexOf(vbLf)
        Dim strKeep As String = ""
        If iEnd < 0 Then Exit Sub
        For Each strLine As String In strdata.Substring(0, iEnd).Split(vbLf)
            strLine = strLine.Trim()
            ' Lines shorter than 7 characters are skipped, which also keeps Substring(3, 3) in
            ' range.
            If strLine.Length < 7 OrElse strLine(0) <> "$" Then Continue For
            ' Characters 3 to 5 give the type, so "$GPGSV" yields "GSV" and "$PMTK705" yields
            ' "TK7".
            Dim strType As String = strLine.Substring(3, 3)
            ' blGSV persists across ticks, so only the first GSV after a non-GSV sentence clears
            ' the chart and radar, and a whole multi-sentence group accumulates.
            If strType = "GSV" And Not blGSV Then
                Chart2.Series(0).Points.Clear()
                _radar.ClearItem()
                Disp_Sat_Num = 0 : GDisp_Sat_Num = 0 : AllDisp_Sat_Num = 0
            End If
            blGSV = (strType = "GSV")
            Select Case strType
                ' Padding with commas makes sure index 7, the count of satellites used, exists
                ' even in a short GGA.
                Case "GGA" : Act_Sat_Num = Val(Split(strLine & ",,,,,,,", ",")(7))
                Case "GSA" : flagGSA = True : PhraseGNGSA(strLine)
                Case "GSV" : PhraseGPGSV(strLine)
                Case "RMC" : PhraseRMC(strLine)
                Case "TK7" : strKeep &= strLine & vbLf
            End Select
        Next
        ' Kept PMTK7xx lines are placed before the unfinished tail, so the next tick sees them
        ' again.
        strdata = strKeep & strdata.Substring(iEnd + 1)
    End Sub

End Class

Imports System.IO
Imports System.Drawing.SystemIcons
Imports System.Threading.Thread
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Counts ParseACK calls whose bytes held no ACK header; at exactly 12 the transfer is
    ''' abandoned and the module is put back in NMEA mode.
    ''' </summary>
    Public FailCount As Integer
    ''' <summary>
    ''' Size in bytes of the downloaded EPO file, set by UpdateEPO; sendEPO uses lenfile Mod 180 to
    ''' size the last data packet.
    ''' </summary>
    Public lenfile As Integer
    ''' <summary>
    ''' Set by changeBinaryMode from the chosen baud rate and written by UpdateEPO to move the
    ''' module into binary mode before any packet goes out.
    ''' </summary>
    Public Binary_Mode
    ''' <summary>
    ''' Packet buffer written 191 bytes at a time, so it must hold at least 191 elements; genEPO and
    ''' genFinalEPO set only indices 6 to 190, leaving bytes 0 to 5 as they were.
    ''' </summary>
    Public EPOpacket() As Byte
    ''' <summary>
    ''' Number of the next data packet; sendEPO increments it after each write, which is why
    ''' ParseACK expects the ACK to carry EPOcnt - 1.
    ''' </summary>
    Public EPOcnt As Integer
    ''' <summary>
    ''' Count of full 180-byte chunks in the file (lenfile \ 180); a shorter remainder, if any, goes
    ''' as one more packet.
    ''' </summary>
    Public totEPOcnt As Integer
    ''' <summary>
    ''' Timer3_Tick reads the port only while this is 1, which UpdateEPO sets.
    ''' </summary>
    Public gpsmode As Integer
    ''' <summary>
    ''' Together with flagStop this drives the end of a transfer: flagFinal makes the next sendEPO
    ''' send the end packet, flagStop makes the one after that restore NMEA mode.
    ''' </summary>
    Public flagFinal As Boolean
    Public flagStop As Boolean
    ''' <summary>
    ''' strTempPath is where the download is saved and what UpdateEPO and genHEPO read; the radio
    ''' button handlers set it together with strFTPPath.
    ''' </summary>
    Public strName, strPWD, strFTPPath, strTempPath As String
    Public binFile As BinaryReader
    ''' <summary>
    ''' Base date for GPStoUTC; the seconds added to it count from 1970-01-01 00:00, so only that
    ''' value of tDate yields the real date.
    ''' </summary>
    Public tDate As Date
    ''' <summary>
    ''' intUTCcor is subtracted as seconds in GPStoUTC.
    ''' </summary>
    Public intGPSWeek, intGPSTow, intUTCcor As Integer
    ''' <summary>
    ''' 7 × 24 × 3600 seconds.
    ''' </summary>
    Const intSecsInWeek As Integer = 604800
    Public intGPSsecond As Integer
    ''' <summary>
    ''' 3657 days × 86400 s, the span from 1970-01-01 to the GPS start date 1980-01-06.
    ''' </summary>
    Const intDiff_GPS_C_time As Integer = 315964800
    ''' <summary>
    ''' Cleared by GetACKTimer_Tick when an expiry reply is seen.
    ''' </summary>
    Public ExpireFlag As Boolean
    Public ChkEPO As String
    ''' <summary>
    ''' 1 means the background FTP download threw; RunWorkerCompleted reads it on the UI thread
    ''' after DoWork has finished and resets it to 0.
    ''' </summary>
    Public ErrMode As Integer
    ''' <summary>
    ''' True only while the 30-day file is selected; the download is then kept for genHEPO at cold
    ''' starts instead of being written by UpdateEPO.
    ''' </summary>
    Public flagHEPO As Boolean
    ''' <summary>
    ''' Valid segments run 0 to 119; at 6 hours each that covers 720 hours, or 30 days.
    ''' </summary>
    Public Const HEPO_Segment_Num As Integer = 120
    Private segment As Integer
    ''' <summary>
    ''' Received text scanned for PMTK707 and PMTK705 replies; UpdateEPO empties it before a
    ''' transfer.
    ''' </summary>
    Public strdata As String
    ''' <summary>
    ''' Seconds without a fix in the current TTFF run, later written to grid column 2.
    ''' </summary>
    Public DisSec As Single
    Public CmdColdStart, CmdHotStart, CmdWarmStart, CmdFactoryReset, CmdQueryFWversion As String
    ''' <summary>
    ''' intTTFF is the combo index plus 1 (1 cold, 2 warm, 3 hot, 4 factory reset); intTTFFcount is
    ''' how many runs to make.
    ''' </summary>
    Public intTTFF, intTTFFcount As Integer
    Public intRuncount As Integer
    ''' <summary>
    ''' Ticks of ContinueTimer skipped before a hot start is sent.
    ''' </summary>
    Public intWaitSendCmd As Integer
    ''' <summary>
    ''' 32 entries (0 to 31), one per genHEPO iteration, written out in order by sendHEPO.
    ''' </summary>
    Public HEPOcmd(31) As String

    Friend WithEvents lblExpDate As System.Windows.Forms.Label
    Friend WithEvents PBar1 As ProgBar.ProgBarPlus
    Friend WithEvents lblinfo As System.Windows.Forms.Label
    Friend WithEvents rdb14day As System.Windows.Forms.RadioButton
    Friend WithEvents rdb7day As System.Windows.Forms.RadioButton
    Friend WithEvents btnDownload As System.Windows.Forms.Button
    Friend WithEvents btnClearTable As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents CbBBaudrate As System.Windows.Forms.ComboBox
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents GetACKTimer As System.Windows.Forms.Timer
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents ContinueTimer As System.Windows.Forms.Timer
    Friend WithEvents WaitNoFixTimer As System.Windows.Forms.Timer
    Friend WithEvents bkWork As System.ComponentModel.BackgroundWorker
    Friend WithEvents rdb30day As System.Windows.Forms.RadioButton
    Friend WithEvents SendHEPOTimer As System.Windows.Forms.Timer
    Friend WithEvents lblHEPOReady As System.Windows.Forms.Label

    ''' <summary>
    ''' Each tick writes the EPO and firmware-version queries and then scans strdata, so a reply is
    ''' normally picked up on a later tick than the query that caused it; polling ends once a
    ''' complete version reply is found.
    ''' </summary>
    Private Sub GetACKTimer_Tick(sender As Object, e As EventArgs)
        Dim strACK As String = ""
        Dim strPMTK707() As String
        Dim strPMTK705() As String
        Dim Cmd() As String
        Dim strtmp As String
        Dim iDataLength As Integer
        Dim iStartCnt, iEndCnt, intsize As Integer

        If SerialPort1.IsOpen Then
            SerialPort1.Write(ChkEPO & vbCrLf)
            SerialPort1.WriteLine(CmdQueryFWversion & vbCrLf)
            ' InStr is 1-based and gives 0 when the text is absent, so the test is False only when
            ' no reply is present.
            If InStr(strdata, "PMTK707") Then
                ExpireFlag = False
                ' The 1-based InStr position is used as a 0-based index, so the cut starts one
                ' character in: for "$PMTK707,a,b,c,W,T*hh", strtmp is "MTK707,a,b,c,W,T", field 4
                ' is W and field 5 is T.
                iStartCnt = InStr(strdata, "PMTK707")
                ' IndexOf gives -1 while the '*' has not arrived, so a partial reply is left for a
                ' later tick.
                If strdata.IndexOf("*", iStartCnt) > 0 Then
                    iEndCnt = strdata.IndexOf("*", iStartCnt)
                    strtmp = strdata.Substring(iStartCnt, iEndCnt - iStartCnt)
                    strPMTK707 = Split(strtmp, ",")
                    ' Fields convert implicitly to Integer; a non-numeric field throws.
                    intGPSWeek = strPMTK707(4)
                    intGPSTow = strPMTK707(5)
                    ' Adds 21600 s (6 hours) to the time of week; a sum past 604800 is fine
                    ' because GPStoUTC works on the total second count.
                    intGPSTow = intGPSTow + 21600
                    ' GPStoUTC computes from intGPSWeek and intGPSTow, the fields just assigned.
                    GPStoUTC(intGPSWeek, intGPSTow)
                    lblExpDate.Visible = True
                    PBar1.CylonRun = False
                End If
            End If

            If InStr(strdata, "PMTK705") Then
                'get FW version
                iStartCnt = InStr(strdata, "PMTK705")
                If strdata.IndexOf("*", iStartCnt) > 0 Then
                    iEndCnt = strdata.IndexOf("*", iStartCnt)
                    strtmp = strdata.Substring(iStartCnt, iEndCnt - iStartCnt)
                    strPMTK705 = Split(strtmp, ",")
                    ' Fields 1 and 2 of the version reply go into the window title.
                    strACK = strPMTK705(1) & " " & strPMTK705(2)
                    Me.Text = "GPS AGPS Tool v1.10 - " & "FW: " & strACK

                    ' Once stopped, a PMTK707 reply that arrives after this tick is no longer
                    ' parsed by this handler.
                    GetACKTimer.Enabled = False

                    'detect EPO function
                    intsize = Math.Max(InStr(strPMTK705(1), "AXN") - 1, 0)
                    iDataLength = strPMTK705(1).Length
                    Cmd = Split(strPMTK705(1).Substring(intsize, iDataLength - intsize), "_")
                    SetEPOFunction(Cmd)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns whole hours since 1980-01-06 00:00 for a calendar date and hour; minutes and seconds
    ''' are not taken.
    ''' </summary>
    Function UTCtoGPS(ByVal Year As Integer, ByVal Mon As Integer, ByVal Day As Integer, ByVal Hour As Integer) As Integer
        ' Days before each month in a common year, indexed by Mon - 1.
        Dim DaysPerMonth() As Integer = New Integer() {0, 31, 59, 90, 120, 151, 181, 212, 243, 273, 304, 334}
        Dim DaySinceUTCBase As Integer
        Dim YearsSince1980, LeapYearCount As Integer
        YearsSince1980 = Year - 1980

        'Count total Leap year from 1980 to CurrentYear'
        LeapYearCount = 0

        ' CurYear is an offset from 1980, so Mod 100 = 20 and Mod 400 = 20 pick out years
        ' divisible by 100 and 400 (offset 20 is 2000), and Mod 4 = 0 picks years divisible by 4;
        ' the current year is included.
        For CurYear = 0 To YearsSince1980 Step 1
            If CurYear Mod 100 = 20 Then
                If CurYear Mod 400 = 20 Then
                    LeapYearCount = LeapYearCount + 1
                End If
            ElseIf (CurYear Mod 4 = 0) Then
                LeapYearCount = LeapYearCount + 1
            End If
        Next

        ' The loop counted the current year's leap day; it is taken back for January and February,
        ' before 29 February is reached.
        If YearsSince1980 Mod 100 = 20 Then
            If YearsSince1980 Mod 400 = 20 Then
                If Mon <= 2 Then
                    LeapYearCount = LeapYearCount - 1
                End If
            End If
        ElseIf (YearsSince1980 Mod 4 = 0) Then
            If Mon <= 2 Then
                LeapYearCount = LeapYearCount - 1
            End If
        End If

        ' Days count from 6 January 1980: 1 March 1980 gives 0 + 59 + 1 + 1 - 6 = 55, and
        ' 1980-01-07 05:00 gives 1 day, so 29 hours.
        DaySinceUTCBase = (YearsSince1980 * 365) + DaysPerMonth(Mon - 1) + Day + LeapYearCount - 6

        'GPS hours since January 6, 1980 0:00:00
        Return (DaySinceUTCBase * 24) + Hour
    End Function

    ''' <summary>
    ''' Each segment spans 6 hours from epoHour; Fix truncates toward zero, so 24 hours apart gives
    ''' segment 4 and a gap of -1 to -5 hours still gives 0.
    ''' </summary>
    Function searchSeg(ByVal currentHour As Integer, ByVal epoHour As Integer) As Integer
        Dim Virtual2GPS As Integer
        Dim VirtualSegment As Integer = Fix((currentHour - epoHour) / 6)

        ' Out of range, the message is shown and the default 0 is returned, so the caller goes on
        ' with segment 0.
        If VirtualSegment < 0 Or VirtualSegment >= HEPO_Segment_Num Then
            MessageBox.Show("The segment is error!!")
        Else
            Virtual2GPS = VirtualSegment
        End If

        Return Virtual2GPS
    End Function
    ''' <summary>
    ''' Builds the 32 host-aiding commands for the current 6-hour segment: the file's first three
    ''' bytes, low byte first, are read as its start hour, and each segment is 1920 bytes of 32
    ''' records of 60 bytes.
    ''' </summary>
    Sub genHEPO()
        Dim epo() As Byte = File.ReadAllBytes(strTempPath)
        Dim NowUTC As Date = Date.UtcNow
        Dim words(15) As String
        Dim i, k, offset As Integer
        ' The current UTC hour picks the segment, so it moves on every 6 hours past the file's
        ' start hour.
        segment = searchSeg(UTCtoGPS(NowUTC.Year, NowUTC.Month, NowUTC.Day, NowUTC.Hour), epo(0) + epo(1) * 256 + epo(2) * 65536)
        For i = 0 To 31
            ' E.g. segment 2, record 5 starts at 2 × 1920 + 5 × 60 = 4140; the file must reach
            ' offset + 60 or ToUInt32 throws.
            offset = segment * 1920 + i * 60
            ' Field 0 is the record's fourth byte in hex without padding ("A", not "0A"); fields 1
            ' to 15 are the record's fifteen 32-bit words in BitConverter byte order, eight hex
            ' digits each.
            words(0) = Hex(epo(offset + 3))
            For k = 0 To 14
                words(k + 1) = BitConverter.ToUInt32(epo, offset + k * 4).ToString("X8")
            Next
            ' words has 16 entries, so each command carries 16 comma-separated fields.
            HEPOcmd(i) = GetCMD("PMTK721,", words, 16)
        Next
    End Sub
    ''' <summary>
    ''' Writes the commands back to back without waiting for replies; it relies on genHEPO having
    ''' filled HEPOcmd first.
    ''' </summary>
    Sub sendHEPO()
        For Each strCmd As String In HEPOcmd
            SerialPort1.Write(strCmd & vbCrLf)
        Next
    End Sub

    Private Sub SendHEPOTimer_Tick(sender As Object, e As EventArgs) Handles SendHEPOTimer.Tick
        ' Stopped first so each start gives a single generate-and-send pass.
        SendHEPOTimer.Stop()
        genHEPO()
        sendHEPO()
    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs)
        SendHEPOTimer.Start()
    End Sub
    ''' <summary>
    ''' Joins the fields after Preamble with commas and frames them as "$", body, "*", checksum:
    ''' "PMTK721," with {"A","B"} gives "$PMTK721,A,B*" plus Getchksum("PMTK721,A,B"), so the "$" is
    ''' not in the checksum.
    ''' </summary>
    Public Function GetCMD(ByVal Preamble As String, ByVal cmd() As String, ByVal iCount As Integer) As String
        Dim strTmp As String
        Dim chksum As String
        Dim i As Integer
        strTmp = Preamble
        For i = 0 To cmd.Length - 1
            strTmp = strTmp & cmd(i)
            If Not i = cmd.Length - 1 Then
                strTmp = strTmp & ","
            End If
        Next
        chksum = Getchksum(strTmp)
        strTmp = "$" & strTmp & "*" & chksum
        Return strTmp
    End Function

    ''' <summary>
    ''' XOR of the character codes of the whole text, as at least two hex digits: "AB" gives
    ''' &amp;H41 Xor &amp;H42 = 3, returned as "03".
    ''' </summary>
    Public Function Getchksum(ByVal command As String) As String
        ' With On Error Resume Next, an empty command makes Asc fail, Chksum stays 0 and "00"
        ' comes back.
        On Error Resume Next
        Dim Chksum As Long
        Dim K As Long
        Chksum = Asc(Mid(command, 1, 1))
        For K = 2 To Len(command)
            Chksum = Chksum Xor Asc(Mid(command, K, 1))
        Next K

        Return Hex(Chksum).PadLeft(2, "0"c)

    End Function


    Public Sub GPStoUTC(ByVal GPSWeek, ByVal GPSTow)
        Dim Year As Integer = 0
        Dim Month As Integer = 0
        Dim Day As Integer = 0
        Dim Hour As Integer = 0
        Dim Minu As Integer = 0
        Dim Sec As Integer = 0

        ' Seconds since 1970-01-01: week 2000, TOW 0 and no correction give 1209600000 + 315964800
        ' = 1525564800; in Integer arithmetic with VB's default overflow check, weeks from about
        ' 3028 on overflow and throw.
        intGPSsecond = intGPSWeek * intSecsInWeek + intGPSTow - intUTCcor + intDiff_GPS_C_time

        Year = DateAndTime.Year(tDate.AddSeconds(intGPSsecond))
        Month = DateAndTime.Month(tDate.AddSeconds(intGPSsecond))
        Day = DateAndTime.Day(tDate.AddSeconds(intGPSsecond))
        Hour = DateAndTime.Hour(tDate.AddSeconds(intGPSsecond))
        Minu = Minute(tDate.AddSeconds(intGPSsecond))
        Sec = Second(tDate.AddSeconds(intGPSsecond))

        ' Future is green, past red; a date exactly equal to now leaves the colour unchanged.
        If (DateTime.Compare(tDate.AddSeconds(intGPSsecond), DateTime.Now)) > 0 Then
            lblExpDate.ForeColor = Color.Green
        ElseIf (DateTime.Compare(tDate.AddSeconds(intGPSsecond), DateTime.Now)) < 0 Then
            lblExpDate.ForeColor = Color.Red
        End If
        ' "#00" pads each part to two digits, e.g. 5 becomes "05".
        lblExpDate.Text = "Expire Date : " & Year.ToString & "-" & Format(Month, "#00") & "-" & Format(Day, "#00") _
            & " " & Format(Hour, "#00") & ":" & Format(Minu, "#00") & ":" & Format(Sec, "#00")
    End Sub

    ''' <summary>
    ''' Turns the received bytes into uppercase hex text, two characters a byte, and looks for the
    ''' fixed 6-byte ACK header; a good ACK for the packet just sent triggers the next sendEPO,
    ''' anything else aborts or waits for more bytes.
    ''' </summary>
    Public Sub ParseACK(ByVal data() As Byte)
        Dim i, cnt, cnt2, flagACK As Integer
        Dim strACK, strAckData As String


        strACK = ""
        Try
            For i = 0 To UBound(data)

                strACK = strACK & String.Format("{0:X2}", data(i))
            Next
            If InStr(strACK, "04240C000200") > 0 Then
                cnt2 = InStr(strACK, "04240C000200")
                ' InStr is 1-based, hence cnt2 - 1; 24 characters are 12 bytes, and fewer left in
                ' the text makes Substring throw into the Catch.
                strAckData = strACK.Substring(cnt2 - 1, 24)
                ' Hex characters 12 to 15 are bytes 6 and 7, low byte first: "0500" gives 5 + 0 ×
                ' 256 = 5.
                cnt = Val("&H" & strAckData.Substring(12, 2)) + _
                    (Val("&H" & strAckData.Substring(14, 2)) * 256)
                ' Val reads these two characters as decimal, so only "01" yields 1.
                flagACK = Val(strAckData.Substring(16, 2))
                ' After the end packet EPOcnt is &H10000, so EPOcnt - 1 is &HFFFF, the end
                ' packet's number, and the next sendEPO takes its flagStop branch.
                If cnt = EPOcnt - 1 Then
                    If flagACK = 1 Then
                        sendEPO()
                    Else
                        Timer3.Enabled = False
                        binFile.Close()
                        MessageBox.Show("Update error! Please try again!")
                        Exit Sub
                    End If
                Else
                    Timer3.Enabled = False
                    binFile.Close()
                    MessageBox.Show("Update error! Please try again!")
                    Exit Sub
                End If

            Else
                'resend
                FailCount = FailCount + 1
            End If

            ' Reached after a sent packet or a miss; Timer3 stopped itself before calling here, so
            ' this resumes polling for the next ACK.
            Timer3.Enabled = True
            strACK = ""

            ' Tested with =, so the abort happens once, at the twelfth miss.
            If FailCount = 12 Then
                modeNMEA()
                Timer3.Enabled = False
                binFile.Close()
                MessageBox.Show("Update error! Please try again!")
            End If


        Catch ex As Exception
            Timer3.Enabled = False
            lblinfo.Text = ""
            modeNMEA()
            binFile.Close()
            MessageBox.Show("ParseACK: " & ex.ToString)
            Exit Sub

        End Try
        Exit Sub

    End Sub
    ''' <summary>
    ''' One step of the transfer, run once from UpdateEPO and then once per good ACK from ParseACK,
    ''' in the order full chunks, remainder chunk, end packet, return to NMEA; a 1920-byte file
    ''' gives totEPOcnt 10, packets 0 to 9 of 180 bytes, packet 10 of 120 bytes, then the end
    ''' packet.
    ''' </summary>
    Sub sendEPO()
        Dim lastlen As Integer

        ' Last step, reached after the end packet's ACK: leaves binary mode, closes the file,
        ' blocks the UI thread for 2 s, asks for EPO status and restarts Timer1 and Timer2.
        If flagStop = True Then
            flagFinal = False
            flagStop = False
            modeNMEA()
            Timer3.Enabled = False
            binFile.Close()
            Threading.Thread.Sleep(2000) 'sleep 2 sec
            SerialPort1.Write(ChkEPO & vbCrLf)
            Timer1.Enabled = True
            Timer2.Enabled = True
            Exit Sub
        ElseIf flagFinal = True Then
            genFinalEPO()
            SerialPort1.Write(EPOpacket, 0, 191)
            PBar1.TextShow = ProgBar.ProgBarPlus.eTextShow.Percentage
            ' Progress uses the count before the increment: for the 1920-byte file packet 0 shows
            ' 0%, packet 10 shows 90% and the end packet 100%.
            PBar1.Value = Int((EPOcnt / (totEPOcnt + 1)) * 100)
            flagStop = True
            ' Makes ParseACK's EPOcnt - 1 check match the end packet's number &HFFFF.
            EPOcnt = &H10000
            ' Restarting GetACKTimer reads back the new expiry date and firmware version.
            GetACKTimer.Enabled = True
            lblinfo.Text = "Update EPO data complete"

            btnDownload.Enabled = True
            Exit Sub
        ElseIf EPOcnt < totEPOcnt Then
            genEPO(180)
            SerialPort1.Write(EPOpacket, 0, 191)
            PBar1.TextShow = ProgBar.ProgBarPlus.eTextShow.Percentage
            PBar1.Value = Int((EPOcnt / (totEPOcnt + 1)) * 100)
            EPOcnt = EPOcnt + 1
            Exit Sub
        Else
            ' UpdateEPO accepts only multiples of 1920, and 1920 Mod 180 = 120, so a remainder
            ' exists unless the length is a multiple of 5760; lastlen is lenfile Mod 180, e.g. 120
            ' for 1920 bytes.
            If Not lenfile Mod 180 = 0 Then
                lastlen = lenfile - (Fix(lenfile / 180) * 180)
                genEPO(lastlen)
                SerialPort1.Write(EPOpacket, 0, 191)
                PBar1.TextShow = ProgBar.ProgBarPlus.eTextShow.Percentage
                PBar1.Value = Int((EPOcnt / (totEPOcnt + 1)) * 100)
                EPOcnt = EPOcnt + 1
            End If
            ' Set after the remainder is written, so that chunk's ACK leads to the end packet.
            flagFinal = True
            If lenfile Mod 180 = 0 Then sendEPO() 'no remainder to wait an ACK for: the final packet goes now
        End If
        Return
    End Sub

    ''' <summary>
    ''' Fills one data packet: number in bytes 6 and 7 low byte first, cntMax file bytes from index
    ''' 8, zeros up to 187, checksum in 188 and CR LF in 189 and 190.
    ''' </summary>
    Private Sub genEPO(ByVal cntMax As Long)
        Dim idata() As Byte
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Try
            i = 8
            For j = i To 187
                EPOpacket(j) = &H0
            Next
            ' E.g. EPOcnt 300 gives byte 6 = 44 (&H2C) and byte 7 = 1.
            EPOpacket(6) = EPOcnt And &HFF
            k = Fix(EPOcnt / 256)
            EPOpacket(7) = k And &HFF

            ' Byte 188 is zero when Gchksum runs on the packet.
            EPOpacket(188) = &H0
            EPOpacket(189) = &HD
            EPOpacket(190) = &HA
            j = 8
            ' cntMax must not exceed the bytes left in binFile; a shorter array makes the copy
            ' below throw, which the Catch reports by message.
            idata = binFile.ReadBytes(cntMax)
            For i = 0 To cntMax - 1
                EPOpacket(j) = idata(i)
                j = j + 1
            Next
            EPOpacket(188) = Gchksum(EPOpacket)

        Catch ex As Exception
            MessageBox.Show("genEPO: " & ex.ToString)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Same frame as genEPO with packet number &amp;HFFFF and an all-zero payload, which marks the
    ''' end of the data.
    ''' </summary>
    Sub genFinalEPO()
        Dim i As Integer
        Dim j As Integer
        flagFinal = True
        i = 8
        For j = i To 187
            EPOpacket(j) = &H0
        Next
        'mark final EPO
        EPOpacket(6) = &HFF
        EPOpacket(7) = &HFF
        EPOpacket(188) = &H0
        EPOpacket(189) = &HD
        EPOpacket(190) = &HA
        EPOpacket(188) = Gchksum(EPOpacket)

    End Sub

    ''' <summary>
    ''' Baudrate arrives as the combo box text and Select Case converts it to a number late-bound,
    ''' so non-numeric text throws (caught in UpdateEPO) and an unlisted rate leaves Binary_Mode as
    ''' it was.
    ''' </summary>
    Private Sub changeBinaryMode(ByVal Baudrate)
        Select Case Baudrate
            Case 4800
                Binary_Mode = "$PMTK253,1,4800*0B"
            Case 9600
                Binary_Mode = "$PMTK253,1,9600*08"
            Case 14400
                Binary_Mode = "$PMTK253,1,14400*36"
            Case 19200
                Binary_Mode = "$PMTK253,1,19200*3D"
            Case 38400
                Binary_Mode = "$PMTK253,1,38400*38"
            Case 57600
                Binary_Mode = "$PMTK253,1,57600*33"
            Case 115200
                Binary_Mode = "$PMTK253,1,115200*00"
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' First leg of an update: shows a running bar and starts bkWork, whose completion handler
    ''' either writes the file with UpdateEPO or, for the 30-day file, only marks it ready for host
    ''' aiding.
    ''' </summary>
    Public Sub DownloadEPO()
        PBar1.BarType = ProgBar.ProgBarPlus.eBarType.CylonBar
        PBar1.CylonRun = True
        Try
            If My.Computer.Network.IsAvailable = True Then
                ' A previous download is removed before the new one is fetched; both branches then
                ' start the same download.
                If My.Computer.FileSystem.FileExists(strTempPath) Then
                    My.Computer.FileSystem.DeleteFile(strTempPath)
                    lblinfo.Visible = True
                    lblinfo.Text = "Download EPO data..."
                    ' RunWorkerAsync throws InvalidOperationException while the worker is still
                    ' busy, which lands in the Catch.
                    bkWork.RunWorkerAsync()
                Else
                    lblinfo.Visible = True
                    lblinfo.Text = "Download EPO data..."
                    bkWork.RunWorkerAsync()
                End If
            Else
                MsgBox("Network is not available!")
                PBar1.CylonRun = False
                btnDownload.Enabled = True
                Timer1.Enabled = True
                Timer2.Enabled = True
                Exit Sub
            End If

        Catch ex As Exception
            PBar1.CylonRun = False
            lblinfo.Visible = False
            lblinfo.Text = ""

            MessageBox.Show("DownloadEPO: " & ex.ToString)
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Second leg: opens and checks the file, switches the module to binary mode and sends packet
    ''' 0; ParseACK and sendEPO carry on from each ACK while Timer3 polls for replies.
    ''' </summary>
    Sub UpdateEPO()
        lblinfo.Text = "Writing EPO data to device..."
        PBar1.BarType = ProgBar.ProgBarPlus.eBarType.Standard
        ' Opened before the Try, so a failure to open reaches the caller rather than this Catch.
        binFile = New BinaryReader(File.Open(strTempPath, FileMode.Open))
        Try
            gpsmode = 1
            lenfile = FileSystem.FileLen(strTempPath)
            ' The length must be whole 1920-byte segments; 1921 bytes, for example, are rejected.
            If Not lenfile Mod 1920 = 0 Then
                MessageBox.Show("Invalid EPO data")
                lblinfo.Text = ""
                lblinfo.Visible = False
                binFile.Close()

                Exit Sub
            End If
            ' E.g. 3840 bytes give 21 full chunks and a 60-byte remainder.
            totEPOcnt = Fix(lenfile / 180)
            flagFinal = False
            EPOcnt = 0
            ' Timer1 and Timer2 stay off until sendEPO's last step turns them back on.
            Timer1.Enabled = False
            Timer2.Enabled = False
            strdata = ""
            changeBinaryMode(CbBBaudrate.Text)
            SerialPort1.Write(Binary_Mode + vbCrLf)
            ' Waits 1.5 s on the UI thread after the mode switch before the first packet.
            Threading.Thread.Sleep(1500)
            sendEPO()
            Timer3.Enabled = True

        Catch ex As Exception
            Timer3.Enabled = False
            binFile.Close()
            MessageBox.Show("UpdateEPO: " & ex.ToString)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Starts one TTFF run per enable: adds a grid row (column 0 the mode, column 1 the run
    ''' number), sends the restart command and hands over to WaitNoFixTimer, which re-enables this
    ''' timer when the run ends.
    ''' </summary>
    Private Sub ContinueTimer_Tick(sender As Object, e As EventArgs)
        If intRuncount < intTTFFcount Then
            btnStart.Enabled = False
            btnStop.Enabled = True
            btnClearTable.Enabled = False
            DisSec = 0
            Select Case intTTFF

                Case 1 'ColdStart
                    DataGridView1.Rows.Add()
                    DataGridView1.Focus()
                    DataGridView1.ClearSelection()
                    DataGridView1.FirstDisplayedScrollingRowIndex = DataGridView1.RowCount - 1
                    DataGridView1(0, DataGridView1.RowCount - 1).Style.ForeColor = Color.Blue
                    DataGridView1(1, DataGridView1.RowCount - 1).Value = (intRuncount + 1).ToString
                    DataGridView1(0, DataGridView1.RowCount - 1).Value = "ColdStart"
                    SerialPort1.WriteLine(CmdColdStart & vbCrLf)
                    WaitNoFixTimer.Enabled = True

                    ' With the 30-day file chosen, a cold start also sends the host-aiding
                    ' commands on SendHEPOTimer's next tick.
                    If flagHEPO = True Then
                        SendHEPOTimer.Start()
                    End If
                Case 2 'WarmStart
                    DataGridView1.Rows.Add()
                    DataGridView1.Focus()
                    DataGridView1.ClearSelection()
                    DataGridView1.FirstDisplayedScrollingRowIndex = DataGridView1.RowCount - 1
                    DataGridView1(0, DataGridView1.RowCount - 1).Style.ForeColor = Color.Blue
                    DataGridView1(1, DataGridView1.RowCount - 1).Value = (intRuncount + 1).ToString
                    DataGridView1(0, DataGridView1.RowCount - 1).Value = "WarmStart"
                    SerialPort1.WriteLine(CmdWarmStart & vbCrLf)
                    WaitNoFixTimer.Enabled = True
                Case 3 'HotStart
                    ' A hot start is sent only on the fourth tick: intWaitSendCmd goes 0, 1, 2
                    ' with the timer left running, then at 3 the command goes out and the count
                    ' resets.
                    If intWaitSendCmd >= 3 Then
                        DataGridView1.Rows.Add()
                        DataGridView1.Focus()
                        DataGridView1.ClearSelection()
                        DataGridView1.FirstDisplayedScrollingRowIndex = DataGridView1.RowCount - 1
                        DataGridView1(0, DataGridView1.RowCount - 1).Style.ForeColor = Color.Blue
                        DataGridView1(1, DataGridView1.RowCount - 1).Value = (intRuncount + 1).ToString
                        DataGridView1(0, DataGridView1.RowCount - 1).Value = "HotStart"
                        SerialPort1.WriteLine(CmdHotStart & vbCrLf)
                        WaitNoFixTimer.Enabled = True
                        intWaitSendCmd = 0
                    Else
                        intWaitSendCmd = intWaitSendCmd + 1
                        Exit Sub
                    End If

                Case 4 'FactoryReset
                    DataGridView1.Rows.Add()
                    DataGridView1.Focus()
                    DataGridView1.ClearSelection()
                    DataGridView1.FirstDisplayedScrollingRowIndex = DataGridView1.RowCount - 1
                    DataGridView1(0, DataGridView1.RowCount - 1).Style.ForeColor = Color.Blue
                    DataGridView1(1, DataGridView1.RowCount - 1).Value = (intRuncount + 1).ToString
                    DataGridView1(0, DataGridView1.RowCount - 1).Value = "FactoryReset"
                    SerialPort1.WriteLine(CmdFactoryReset & vbCrLf)
                    WaitNoFixTimer.Enabled = True
            End Select
            ' Off until WaitNoFixTimer records the result; an intTTFF outside 1 to 4 sends nothing
            ' and still reaches this line.
            ContinueTimer.Enabled = False
        Else
            ' All runs done or stopped: counters reset and the buttons restored.
            DisSec = 0
            intRuncount = 0
            ContinueTimer.Enabled = False
            btnStart.Enabled = True
            btnStop.Enabled = False
            btnClearTable.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Reads all waiting bytes at once and stops itself before ParseACK, which turns it back on to
    ''' wait for the next ACK; while gpsmode is not 1 the bytes stay in the port buffer.
    ''' </summary>
    Private Sub Timer3_Tick(sender As Object, e As EventArgs)
        Dim intDataLength As Integer
        If SerialPort1.IsOpen Then
            If SerialPort1.BytesToRead > 0 Then
                intDataLength = SerialPort1.BytesToRead
                Dim Recdata(intDataLength - 1) As Byte

                If gpsmode = 1 Then
                    SerialPort1.Read(Recdata, 0, intDataLength)
                    Timer3.Enabled = False
                    ParseACK(Recdata)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Timer1, Timer2 and the button are turned back on by the no-network branch, a failed or
    ''' host-aiding download, or sendEPO's last step.
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As EventArgs)
        If SerialPort1.IsOpen Then
            Timer1.Enabled = False
            Timer2.Enabled = False
            btnDownload.Enabled = False
            DownloadEPO()
        End If
    End Sub

    ''' <summary>
    ''' Runs on a worker thread and touches no controls; a failure only sets ErrMode for the
    ''' completion handler.
    ''' </summary>
    Private Sub bkWork_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Try
            My.Computer.Network.DownloadFile("ftp://" & strFTPPath, strTempPath, strName, strPWD)
        Catch ex As Exception
            ErrMode = 1
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once DoWork has returned.
    ''' </summary>
    Private Sub bkWork_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If ErrMode = 1 Then
            PBar1.CylonRun = False
            PBar1.BarType = ProgBar.ProgBarPlus.eBarType.Standard
            ErrMode = 0
            lblinfo.Text = ""
            btnDownload.Enabled = True
            Timer1.Enabled = True
            Timer2.Enabled = True
            MessageBox.Show("Download EPO data failed!")
        Else
            PBar1.CylonRun = False

            If flagHEPO = False Then
                UpdateEPO()
            Else
                lblinfo.Text = "Download EPO data complete!!"

                btnDownload.Enabled = True
                Timer1.Enabled = True
                Timer2.Enabled = True
                lblHEPOReady.ForeColor = Color.Red
                lblHEPOReady.Text = "Host Aiding EPO ready!!"
            End If
        End If

    End Sub

    Private Sub rdb7day_CheckedChanged(sender As Object, e As EventArgs)
        If rdb7day.Checked Then
            flagHEPO = False
            strFTPPath = "epo-data.example/MTK7d.EPO"
            strTempPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\MTK7d.EPO"
        End If
    End Sub

    Private Sub rdb14day_CheckedChanged(sender As Object, e As EventArgs)
        If rdb14day.Checked Then
            flagHEPO = False
            strFTPPath = "epo-data.example/MTK14.EPO"
            strTempPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\MTK14.EPO"
        End If
    End Sub

    ''' <summary>
    ''' The 30-day choice sets flagHEPO, so its download is kept for host aiding instead of being
    ''' written by UpdateEPO; the 7- and 14-day choices clear it.
    ''' </summary>
    Private Sub rdb30day_CheckedChanged(sender As Object, e As EventArgs)
        If rdb30day.Checked Then
            flagHEPO = True
            strFTPPath = "epo-data.example/MTK30.EPO"
            strTempPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\MTK30.EPO"
        End If
    End Sub

    Private Sub CheckTimer_Tick(sender As Object, e As EventArgs)

    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        ' Combo index 0 to 3 maps to intTTFF 1 to 4; the Decimal count from the spin box is
        ' converted to Integer.
        intTTFF = cbTTFFMode.SelectedIndex + 1
        intTTFFcount = nudTTFFCount.Value
        intRuncount = 0
        intWaitSendCmd = 0
        ContinueTimer.Enabled = True
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        WaitNoFixTimer.Enabled = False
        intTTFFcount = 0
        ' With intTTFFcount 0 the call takes the finishing branch, resetting counters and buttons.
        ContinueTimer_Tick(sender, e)
    End Sub

    Private Sub btnClearTable_Click(sender As Object, e As EventArgs) Handles btnClearTable.Click
        DataGridView1.Rows.Clear()
    End Sub

    Private Sub WaitNoFixTimer_Tick(sender As Object, e As EventArgs) Handles WaitNoFixTimer.Tick
        ' DisSec stays 0 until the module reports no fix, then counts until the fix is back.
        If Not blFix Then
            ' Each tick without a fix adds Interval / 1000, e.g. 0.5 s for 500 ms, so DisSec has
            ' that resolution; when the fix returns the value goes into column 2 of the last row
            ' and the next run starts.
            DisSec += WaitNoFixTimer.Interval / 1000
        ElseIf DisSec > 0 Then
            WaitNoFixTimer.Enabled = False
            DataGridView1(2, DataGridView1.RowCount - 1).Value = DisSec
            intRuncount += 1
            ContinueTimer.Enabled = True
        End If
    End Sub


End Class

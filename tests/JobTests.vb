Imports System.IO
Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading
Imports HostAidingEPO
Imports Xunit

''' <summary>
''' xUnit tests that drive Form1 directly: the Helpers reflection calls run its private timer and
''' click handlers, NMEA text is pushed into strdata, and a socat pseudo-terminal pair lets the test
''' read and answer what Form1 writes, as the GPS module would. The classes cover the start-up
''' window, sentences turned into labels, chart and radar, the PMTK607/605 handshake and expiry, the
''' binary EPO upload with its acks, PMTK721 host aiding and cold-start TTFF runs. Every tick a test
''' depends on is invoked by hand, so the test, not the timer intervals, fixes the order.
''' </summary>
Public Class StartTests
    <Fact> Sub WindowOpensWithPortAndBaudLists()
        Using f As Form1 = Shown()
            Assert.Equal(SerialPort.GetPortNames(), f.CbBComPort.Items.Cast(Of String)())
            Assert.Equal({"4800", "9600", "14400", "19200", "38400", "57600", "115200"}, f.CbBBaudrate.Items.Cast(Of String)())
            Assert.Equal("9600", f.CbBBaudrate.Text)
            Assert.Equal("CNR", f.Chart2.Series(0).Points(0).AxisLabel)
        End Using
    End Sub

    <Fact> Sub CtrlAltSWidensAndNarrows()
        Using f As Form1 = Shown()
            ' OnKeyDown is Protected, so it is reached by reflection; Invoke dispatches virtually
            ' and the base method raises KeyDown, so Form1 handles it as a real Ctrl+Alt+S press,
            ' and the second press below shows it toggles.
            Dim keyDown As MethodInfo = GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
            keyDown.Invoke(f, {New KeyEventArgs(Keys.S Or Keys.Control Or Keys.Alt)})
            Assert.Equal(950, f.Width)
            keyDown.Invoke(f, {New KeyEventArgs(Keys.S Or Keys.Control Or Keys.Alt)})
            Assert.Equal(535, f.Width)
        End Using
    End Sub
End Class

Public Class LiveViewTests
    ''' <summary>
    ''' The *00 checksums do not match the bodies, so these tests pass only while Form1's sentence
    ''' parsing accepts them unchecked.
    ''' </summary>
    Const GGA As String = "$GPGGA,201155.000,2503.1234,N,12132.5800,E,1,10,0.9,50.0,M,15.0,M,,*00"
    Const GSA As String = "$GNGSA,A,3,10,12,15,24,25,29,,,,,,,1.6,0.9,1.3*00"
    Const GLGSA As String = "$GNGSA,A,3,65,66,72,81,,,,,,,,,1.6,0.9,1.3*00"
    ''' <summary>
    ''' Satellite 5 here and 88 in GLGSV are in view but absent from both GSA lists, which gives
    ''' them the lighter colours and keeps them off the radar in the test below.
    ''' </summary>
    Const GPGSV As String = "$GPGSV,1,1,3,10,62,45,44,12,35,120,40,5,8,160,18*00"
    Const GLGSV As String = "$GLGSV,1,1,2,65,40,30,36,88,6,190,14*00"
    Const RMC As String = "$GPRMC,201155.000,A,2503.1234,N,12132.5800,E,0.5,54.7,161226,,,A*00"

    <Fact> Sub SentencesFillLabelsChartAndRadar()
        Using f As Form1 = Shown()
            f.tzi.bias = 0
            For refresh As Integer = 1 To 2
                Feed(f, GGA, GSA, GLGSA, GPGSV, GLGSV, RMC)
            Next
            ' Worked values: 2503.1234 N is 25 + 3.1234/60 = 25.052057°, 12132.5800 E is 121 +
            ' 32.58/60 = 121.543°, 0.5 knots × 1.852 = 0.926 shows as 0.93 km/h, and with bias 0
            ' the time stays 20:11:55 on 2026/12/16.
            Assert.Equal({"3D", "1.6", "0.9", "1.3", " 2026/12/16", "20:11:55", "N 25.052057°", "E 121.543000°", "0.93 (km/hr)", "54.7°"},
                         {f.lbFixtype.Text, f.lbPD.Text, f.lbHD.Text, f.lbVD.Text, f.lbDate.Text, f.lbTime.Text, f.lbLat.Text, f.lbLon.Text, f.lbSpd.Text, f.lbTrack.Text})
            Assert.Equal(Color.Green, f.lbFixtype.ForeColor)
            Dim points = f.Chart2.Series(0).Points
            Assert.Equal({"10", "12", "5", "65", "88"}, points.Select(Function(p) p.AxisLabel))
            Assert.Equal({Color.Blue, Color.Blue, Color.LightBlue, Color.Green, Color.LightGreen}, points.Select(Function(p) p.Color))
            Assert.Equal({44.0, 40, 18, 36, 14}, points.Select(Function(p) p.YValue))
            Assert.Equal({10, 12, 65}, f._radar.Items.Select(Function(i) i.ID))
        End Using
    End Sub

    <Fact> Sub FixTypeComesFromGsaAndFromRmcOnlyWithoutGsa()
        Using f As Form1 = Shown()
            ' RMC status A with no GSA seen yet shows 2D; after a GSA has arrived, RMC no longer
            ' changes the fix type, as the V sentence below shows.
            Feed(f, RMC)
            Assert.Equal("2D", f.lbFixtype.Text)
            Feed(f, "$GPRMC,,V,,,,,,,,,,N*00")
            Assert.Equal({"No Fix", "", ""}, {f.lbFixtype.Text, f.lbLat.Text, f.lbTime.Text})
            Feed(f, GSA)
            Assert.Equal("3D", f.lbFixtype.Text)
            Feed(f, RMC.Replace(",A,", ",V,"))
            Assert.Equal("3D", f.lbFixtype.Text)
            Feed(f, "$GNGSA,A,1,,,,,,,,,,,,,,,*00")
            Assert.Equal({"No Fix", "False"}, {f.lbFixtype.Text, f.blFix.ToString()})
            Assert.Equal(Color.Red, f.lbFixtype.ForeColor)
        End Using
    End Sub

    <Fact> Sub LocalTimePassingMidnightAdvancesTheDate()
        Using f As Form1 = Shown()
            ' Local time is UTC minus bias minutes: bias −480 turns 20:11:55 on the 16th into
            ' 04:11:55 on the 17th, and bias 300 turns 02:11:55 on 1 Jan 2026 into 21:11:55 on 31
            ' Dec 2025.
            f.tzi.bias = -480
            Feed(f, RMC)
            Assert.Equal({"04:11:55", " 2026/12/17"}, {f.lbTime.Text, f.lbDate.Text})
            f.tzi.bias = 300
            Feed(f, RMC.Replace("201155", "021155").Replace("161226", "010126"))
            Assert.Equal({"21:11:55", " 2025/12/31"}, {f.lbTime.Text, f.lbDate.Text})
        End Using
    End Sub
End Class

Public Class ConnectionTests
    <Fact> Sub PortThatCannotOpenShowsErrorAndKeepsConnect()
        Using f As Form1 = Shown()
            ' A device path that does not exist makes Open fail; the form must report it in a
            ' message box and leave Connect usable.
            f.CbBComPort.Text = "/dev/ttyNONE"
            Assert.Contains("Open Port Error !", Messages(Sub() f.btnConnect.PerformClick()))
            Assert.True(f.btnConnect.Enabled)
        End Using
    End Sub

    <Fact> Sub ConnectShowsFirmwareAndExpiryThenDisconnectResets()
        Dim peer As SerialPort = Nothing
        Using f As Form1 = Connected(peer)
            ' After a GSV has arrived, one ACK-timer tick writes PMTK607 and then PMTK605, and
            ' both carry real checksums.
            Feed(f, "$GPGSV,1,1,1,10,62,45,44*00")
            Run(f, "GetACKTimer_Tick")
            Assert.Equal({"$PMTK607*33", "$PMTK605*31"}, {peer.ReadLine().Trim(), peer.ReadLine().Trim()})
            ' A reply cut off mid-field leaves the expiry label unchanged, and the truncated
            ' PMTK705 below keeps GetACKTimer running.
            f.strdata = "$PMTK707,28,24"
            Run(f, "GetACKTimer_Tick")
            Assert.Equal("Expire Date", f.lblExpDate.Text)
            f.strdata = "$PMTK705,AXN_3.8"
            Run(f, "GetACKTimer_Tick")
            Assert.True(f.GetACKTimer.Enabled)
            f.strdata = ""
            ModuleAnswers(f, peer)
            Assert.Equal("GPS AGPS Tool v1.10 - FW: AXN_3.8_3333_150718 0001", f.Text)
            ' Worked expiry: week 2449 starts on 2026-12-13, 259200 s adds three days, the
            ' six-hour segment ends at 06:00 GPS time, and taking off the 18 leap seconds between
            ' GPS and UTC gives 05:59:42.
            Assert.Equal("Expire Date : 2026-12-16 05:59:42", f.lblExpDate.Text)
            Assert.True(f.rdb7day.Enabled And f.rdb14day.Enabled And f.rdb30day.Enabled And f.btnDownload.Enabled)
            Assert.False(f.GetACKTimer.Enabled)
            f.strdata = "$PMTK705,GPS_2.0,0001*00" & vbLf
            Run(f, "GetACKTimer_Tick")
            Assert.False(f.rdb7day.Enabled Or f.btnDownload.Enabled)
            f.btnCancel.PerformClick()
            Assert.False(f.SerialPort1.IsOpen)
            Assert.Equal({"CNR"}, f.Chart2.Series(0).Points.Select(Function(p) p.AxisLabel))
            Assert.Empty(f._radar.Items)
            Assert.True(f.btnConnect.Enabled And f.CbBComPort.Enabled)
            Thread.Sleep(300)
            ' The bytes written on disconnect end with a 14-byte packet: command 253 (FD 00), a 0
            ' byte, then 9600 as four little-endian bytes (80 25 00 00), checksum 56 and CR LF.
            Assert.EndsWith("04240E00FD000080250000560D0A", BitConverter.ToString(ReadBytes(peer, peer.BytesToRead)).Replace("-", ""))
        End Using
        peer.Close()
    End Sub
End Class

Public Class EpoTests
    <Theory, InlineData(1920), InlineData(5760)> Sub UploadSendsEveryPacketThenTheFinalOneAndReturnsToNmea(size As Integer)
        Dim peer As SerialPort = Nothing
        Using f As Form1 = Connected(peer)
            Dim epo(size - 1) As Byte
            ' The bytes run modulo 251, which divides neither 60 nor 180, so a shifted or repeated
            ' chunk shows up in the comparison.
            For i As Integer = 0 To size - 1 : epo(i) = i Mod 251 : Next
            File.WriteAllBytes(f.strTempPath, epo)
            Feed(f, "$PMTK707,28,2000,0,2000,0,0,0,0,0*00")
            f.UpdateEPO()
            Assert.Equal("$PMTK253,1,9600*08", peer.ReadLine().Trim())
            Dim seqs As New List(Of Integer), data As New List(Of Byte)
            Do
                Dim p() As Byte = ReadBytes(peer, 191)
                ' Each packet is 191 bytes: 04 24, length BF 00, command D2 02 (722), a two-byte
                ' sequence, 180 data bytes, then at byte 188 the XOR of bytes 2 to 187.
                Assert.Equal("0424BF00D202", BitConverter.ToString(p, 0, 6).Replace("-", ""))
                Dim cs As Byte = 0
                For i As Integer = 2 To 187 : cs = cs Xor p(i) : Next
                Assert.Equal(cs, p(188))
                seqs.Add(p(6) + p(7) * 256)
                data.AddRange(p.Skip(8).Take(180))
                peer.Write(Ack(seqs.Last(), 1), 0, 12)
                Do Until f.SerialPort1.BytesToRead > 0 : Thread.Sleep(5) : Loop
                Run(f, "Timer3_Tick")
            Loop Until seqs.Last() = &HFFFF
            ' Worked counts: 1920 bytes need (1920 + 179) \ 180 = 11 packets, the last one partly
            ' padding, and 5760 needs exactly 32; each upload ends with sequence 0xFFFF.
            Assert.Equal(Enumerable.Range(0, (size + 179) \ 180).Append(&HFFFF), seqs)
            ' Only the first size bytes are compared, since the 1920-byte upload sends 11 × 180 =
            ' 1980 bytes.
            Assert.Equal(epo, data.Take(size))
            Assert.Equal("04240E00FD00", BitConverter.ToString(ReadBytes(peer, 6)).Replace("-", ""))
            Assert.True(f.Timer1.Enabled And f.Timer2.Enabled)
            Assert.Equal({"Update EPO data complete", "True"}, {f.lblinfo.Text, f.btnDownload.Enabled.ToString()})
            ModuleAnswers(f, peer)
            Assert.Equal("Expire Date : 2026-12-16 05:59:42", f.lblExpDate.Text)
        End Using
        peer.Close()
    End Sub

    <Fact> Sub FileWhoseSizeIsNotWholeSegmentsIsRefused()
        Using f As Form1 = Shown()
            File.WriteAllBytes(f.strTempPath, New Byte(999) {})
            Assert.Contains("Invalid EPO data", Messages(AddressOf f.UpdateEPO))
            Assert.False(f.Timer3.Enabled)
        End Using
    End Sub

    <Fact> Sub FailedDownloadSaysSoAndLetsTheUserRetry()
        Using f As Form1 = Shown()
            f.strFTPPath = "localhost:9/MTK7d.EPO"
            f.btnDownload.Enabled = False : f.Timer1.Enabled = False : f.Timer2.Enabled = False
            ' DoWork is called directly and the completion arguments carry no error, so DoWork
            ' itself must record the failed download for the message to appear.
            Run(f, "bkWork_DoWork", New ComponentModel.DoWorkEventArgs(Nothing))
            Assert.Contains("Download EPO data failed!", Messages(Sub() Run(f, "bkWork_RunWorkerCompleted", New ComponentModel.RunWorkerCompletedEventArgs(Nothing, Nothing, False))))
            Assert.True(f.btnDownload.Enabled And f.Timer1.Enabled And f.Timer2.Enabled)
        End Using
    End Sub

    <Fact> Sub RefusedOrOutOfOrderAckStopsTheUpload()
        Using f As Form1 = Shown()
            For Each bad As Byte() In {Ack(4, 0), Ack(3, 1)}
                ' With EPOcnt 5 the expected ack is sequence 4: Ack(4, 0) refuses it and Ack(3, 1)
                ' accepts the wrong packet, and each must stop Timer3.
                f.EPOcnt = 5
                f.Timer3.Enabled = True
                f.binFile = New BinaryReader(New MemoryStream(New Byte(9) {}))
                Assert.Contains("Update error! Please try again!", Messages(Sub() f.ParseACK(bad)))
                Assert.False(f.Timer3.Enabled)
            Next
        End Using
    End Sub
End Class

Public Class HostAidingTests
    <Fact> Sub TestButtonSendsThe32RecordsOfTheCurrentSegment()
        Dim peer As SerialPort = Nothing
        Using f As Form1 = Connected(peer)
            f.rdb30day.Checked = True
            ' first is the current GPS hour rounded down to six hours, less 24, so the segment
            ' holding now is the fifth one, at hour first + 24.
            Dim now As Date = Date.UtcNow, first As Integer = (f.UTCtoGPS(now.Year, now.Month, now.Day, now.Hour) \ 6) * 6 - 24
            Dim epo(Form1.HEPO_Segment_Num * 1920 - 1) As Byte
            For i As Integer = 0 To epo.Length - 1
                Dim rec As Integer = i \ 60, hour As Integer = first + (rec \ 32) * 6
                ' Each 60-byte record starts with the GPS hour in three little-endian bytes and
                ' the satellite number 1 to 32, then is filled with A5.
                epo(i) = If(i Mod 60 < 4, {hour And 255, (hour >> 8) And 255, hour >> 16, rec Mod 32 + 1}(i Mod 60), &HA5)
            Next
            File.WriteAllBytes(f.strTempPath, epo)
            f.Timer1.Enabled = False
            f.Timer2.Enabled = False
            Run(f, "bkWork_RunWorkerCompleted", New ComponentModel.RunWorkerCompletedEventArgs(Nothing, Nothing, False))
            Assert.Equal("Host Aiding EPO ready!!", f.lblHEPOReady.Text)
            Assert.True(f.Timer1.Enabled And f.Timer2.Enabled)
            f.btnTest.PerformClick()
            Assert.True(f.SendHEPOTimer.Enabled)
            Run(f, "SendHEPOTimer_Tick")
            For sat As Integer = 1 To 32
                ' Each PMTK721 gives the satellite in hex, then the record as fifteen 32-bit
                ' little-endian words: the header word is (sat << 24) Or hour, and the other
                ' fourteen are A5A5A5A5.
                Dim body As String = "PMTK721," & Hex(sat) & "," & ((sat << 24) Or (first + 24)).ToString("X8") & String.Concat(Enumerable.Repeat(",A5A5A5A5", 14))
                Dim cs As Integer = 0
                For Each c As Char In body : cs = cs Xor AscW(c) : Next
                Assert.Equal("$" & body & "*" & cs.ToString("X2"), peer.ReadLine().Trim())
            Next
        End Using
        peer.Close()
    End Sub

    <Fact> Sub TimeOutsideTheFileIsASegmentError()
        Using f As Form1 = Shown()
            Dim seg As Integer = -1
            ' A time outside the file's segments shows the segment error and the call returns 0.
            Assert.Contains("The segment is error!!", Messages(Sub() seg = f.searchSeg(1000, 280)))
            Assert.Equal(0, seg)
        End Using
    End Sub
End Class

Public Class TtffTests
    Const FIX As String = "$GNGSA,A,3,10,12,15,,,,,,,,,,1.6,0.9,1.3*00"
    Const NOFIX As String = "$GNGSA,A,1,,,,,,,,,,,,,,,*00"

    <Fact> Sub ColdStartRunRecordsTheSecondsWithoutFix()
        Dim peer As SerialPort = Nothing
        Using f As Form1 = Connected(peer)
            Feed(f, FIX)
            f.btnStart.PerformClick()
            Run(f, "ContinueTimer_Tick")
            Assert.Equal("$PMTK103*30", peer.ReadLine().Trim())
            Assert.False(f.btnStart.Enabled Or f.btnClearTable.Enabled)
            ' This tick, while FIX is still the last GSA, adds nothing; the two ticks after NOFIX
            ' give the 2 in the third column, and the FIX tick closes the row.
            Run(f, "WaitNoFixTimer_Tick")
            Feed(f, NOFIX)
            Run(f, "WaitNoFixTimer_Tick")
            Run(f, "WaitNoFixTimer_Tick")
            Feed(f, FIX)
            Run(f, "WaitNoFixTimer_Tick")
            Assert.Equal({"ColdStart", "1", "2"}, {f.DataGridView1(0, 0).Value, f.DataGridView1(1, 0).Value, f.DataGridView1(2, 0).Value.ToString()})
            Assert.False(f.WaitNoFixTimer.Enabled)
            ' With one run requested, the next ContinueTimer tick ends the series and enables
            ' Start and Clear again.
            Run(f, "ContinueTimer_Tick")
            Assert.True(f.btnStart.Enabled And f.btnClearTable.Enabled)
            Assert.Equal(1, f.DataGridView1.RowCount)
            f.btnClearTable.PerformClick()
            Assert.Equal(0, f.DataGridView1.RowCount)
        End Using
        peer.Close()
    End Sub

    <Fact> Sub StopEndsTheRuns()
        Dim peer As SerialPort = Nothing
        Using f As Form1 = Connected(peer)
            f.nudTTFFCount.Value = 3
            f.btnStart.PerformClick()
            Run(f, "ContinueTimer_Tick")
            f.btnStop.PerformClick()
            Assert.False(f.WaitNoFixTimer.Enabled Or f.ContinueTimer.Enabled Or f.btnStop.Enabled)
            Assert.True(f.btnStart.Enabled And f.btnClearTable.Enabled)
        End Using
        peer.Close()
    End Sub
End Class

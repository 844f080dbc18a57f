' Stand-in for the GPS module (a device): speaks NMEA and the PMTK commands the program
' sends, on the far end of a pseudo-terminal pair. Run: mono GpsDevice.exe <port> [lat lon]
' It also writes EPO files for the current time: mono GpsDevice.exe epo <dir>
Imports System.IO
Imports System.IO.Ports
Imports System.Linq
Imports System.Text

''' <summary>
''' Runs a serial-port loop that, in NMEA mode, sends GGA, two GNGSA, GPGSV/GLGSV and RMC once a
''' second from the Sky table and the fixed Lat/Lon, and reads incoming bytes as PMTK text lines or,
''' after PMTK253, as binary packets. PMTK101 to 104 withhold the fix for 3, 6, 12 or 15 s, and
''' PMTK721 is kept per satellite. 722 packets collect in Pending until sequence 0xFFFF moves them
''' to Epo, which PMTK607 reports.
''' </summary>
Module GpsDevice
    ' id, elevation, azimuth, SNR, used in the fix
    ReadOnly Sky(,) As Integer = {{10, 62, 45, 44, 1}, {12, 35, 120, 40, 1}, {15, 20, 200, 33, 1}, {24, 48, 300, 38, 1},
        {25, 15, 80, 30, 1}, {29, 70, 250, 42, 1}, {3, 8, 160, 18, 0}, {7, 5, 340, 15, 0},
        {65, 40, 30, 36, 1}, {66, 55, 100, 39, 1}, {72, 25, 220, 31, 1}, {81, 33, 280, 34, 1}, {88, 6, 190, 14, 0}}
    ReadOnly GpsHour0 As Date = #1/6/1980#
    Dim Port As SerialPort
    Dim Lat As Double = 25.052057, Lon As Double = 121.543
    ReadOnly Buf As New List(Of Byte)
    Dim Binary As Boolean
    Dim Epo, Pending As New List(Of Byte())
    Dim NoFixUntil As Date
    ReadOnly Aiding As New Dictionary(Of Integer, String)

    Sub Main(args() As String)
        If args(0) = "epo" Then WriteEpo(args(1)) : Return
        If args.Length > 2 Then Lat = Val(args(1)) : Lon = Val(args(2))
        Port = New SerialPort(args(0), 9600)
        Port.Open()
        Dim nextFix As Date = Date.Now
        Do
            If Port.BytesToRead > 0 Then
                Dim b(Port.BytesToRead - 1) As Byte
                Buf.AddRange(b.Take(Port.Read(b, 0, b.Length)))
                Handle()
            End If
            If Not Binary AndAlso Date.Now >= nextFix Then nextFix = Date.Now.AddSeconds(1) : SendFix()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Function GpsHourNow() As Integer
        Return Math.Floor((Date.UtcNow - GpsHour0).TotalHours)
    End Function

    Sub WriteEpo(dir As String)
        Dim first As Integer = (GpsHourNow() \ 6) * 6 - 24
        For Each f In {("MTK7d.EPO", 28), ("MTK14.EPO", 56), ("MTK30.EPO", 120)}
            Dim data(f.Item2 * 1920 - 1) As Byte
            For i As Integer = 0 To data.Length - 1
                Dim rec As Integer = i \ 60, hour As Integer = first + (rec \ 32) * 6
                Dim head() As Integer = {hour And 255, (hour >> 8) And 255, hour >> 16, rec Mod 32 + 1}
                ' After each 4-byte header (GPS hour in three bytes, then satellite 1 to 32),
                ' every record holds a computed byte pattern, not the orbit predictions that real
                ' EPO files carry.
                data(i) = If(i Mod 60 < 4, head(i Mod 60), (i * 7 + rec) And 255)
            Next
            File.WriteAllBytes(Path.Combine(dir, f.Item1), data)
        Next
    End Sub

    Function Checksum(body As String) As String
        Dim cs As Integer = 0
        For Each c As Char In body
            cs = cs Xor Asc(c)
        Next
        Return cs.ToString("X2")
    End Function

    Sub Say(body As String)
        Port.Write("$" & body & "*" & Checksum(body) & vbCrLf)
    End Sub

    Function Coord(deg As Double, digits As Integer, pos As String, neg As String) As String
        Dim a As Double = Math.Abs(deg)
        Return Fix(a).ToString(New String("0"c, digits)) & ((a - Fix(a)) * 60).ToString("00.0000") & "," & If(deg < 0, neg, pos)
    End Function

    Sub SendFix()
        Dim t As Date = Date.UtcNow, hasFix As Boolean = t >= NoFixUntil
        Dim hms As String = t.ToString("HHmmss.fff"), pos As String = Coord(Lat, 2, "N", "S") & "," & Coord(Lon, 3, "E", "W")
        Dim used = Enumerable.Range(0, Sky.GetLength(0)).Where(Function(i) Sky(i, 4) = 1 And hasFix).Select(Function(i) Sky(i, 0))
        Say("GPGGA," & hms & "," & pos & "," & If(hasFix, 1, 0) & "," & used.Count().ToString("00") & ",0.9,50.0,M,15.0,M,,")
        For Each glo As Boolean In {False, True}
            Dim ids = used.Where(Function(id) (id >= 65) = glo).Select(Function(id) id.ToString()).ToList()
            Do While ids.Count < 12 : ids.Add("") : Loop
            Say("GNGSA,A," & If(hasFix, 3, 1) & "," & String.Join(",", ids) & ",1.6,0.9,1.3")
        Next
        For Each talker As String In {"GP", "GL"}
            Dim sats = Enumerable.Range(0, Sky.GetLength(0)).Where(Function(i) (Sky(i, 0) >= 65) = (talker = "GL")).ToList()
            Dim n As Integer = (sats.Count + 3) \ 4
            For m As Integer = 0 To n - 1
                Dim s As New StringBuilder(talker & "GSV," & n & "," & (m + 1) & "," & sats.Count)
                For Each i In sats.Skip(m * 4).Take(4)
                    s.Append("," & Sky(i, 0) & "," & Sky(i, 1) & "," & Sky(i, 2) & "," & If(hasFix, Sky(i, 3).ToString(), ""))
                Next
                Say(s.ToString())
            Next
        Next
        Say("GPRMC," & hms & "," & If(hasFix, "A", "V") & "," & pos & ",0.5,54.7," & t.ToString("ddMMyy") & ",,,A")
    End Sub

    Sub Handle()
        Do
            If Binary Then
                Dim i As Integer = Enumerable.Range(0, Math.Max(0, Buf.Count - 1)).Where(Function(k) Buf(k) = 4 And Buf(k + 1) = &H24).DefaultIfEmpty(-1).First()
                If i < 0 Then Return
                Buf.RemoveRange(0, i)
                If Buf.Count < 4 OrElse Buf.Count < Buf(2) + Buf(3) * 256 Then Return
                Dim p() As Byte = Buf.Take(Buf(2) + Buf(3) * 256).ToArray()
                Buf.RemoveRange(0, p.Length)
                Packet(p)
            Else
                Dim i As Integer = Buf.IndexOf(10)
                If i < 0 Then Return
                Dim line As String = Encoding.ASCII.GetString(Buf.Take(i).ToArray()).Trim()
                Buf.RemoveRange(0, i + 1)
                Command(line)
            End If
        Loop
    End Sub

    Sub Command(line As String)
        Dim star As Integer = line.IndexOf("*")
        If Not line.StartsWith("$PMTK") OrElse star < 0 Then Return
        Dim body As String = line.Substring(1, star - 1), f() As String = body.Split(","c)
        Dim ok As Boolean = line.Substring(star + 1) = Checksum(body)
        Console.WriteLine("<- " & line & If(ok, "", "  (bad checksum)"))
        If Not ok Then Return
        Select Case f(0)
            Case "PMTK605" : Say("PMTK705,AXN_3.8_3333_150718,0001,MT3333,1.0")
            Case "PMTK607" : Say(EpoStatus())
            Case "PMTK253" : Binary = True
            Case "PMTK101", "PMTK102", "PMTK103", "PMTK104"
                NoFixUntil = Date.UtcNow.AddSeconds(Choose(Val(f(0).Substring(6)), 3, 6, 12, 15))
                Say("PMTK001," & f(0).Substring(4) & ",3")
            Case "PMTK721"
                Aiding(Convert.ToInt32(f(1), 16)) = body
                Console.WriteLine("   aiding data for satellite " & Convert.ToInt32(f(1), 16) & " taken (" & Aiding.Count & " held)")
                Say("PMTK001,721,3")
        End Select
    End Sub

    Function EpoStatus() As String
        If Epo.Count = 0 Then Return "PMTK707,0,0,0,0,0,0,0,0,0"
        Dim hours = Epo.Select(Function(r) r(0) + r(1) * 256 + r(2) * 65536).ToList()
        Dim first As Integer = hours.Min(), last As Integer = hours.Max(), cur As Integer = (GpsHourNow() \ 6) * 6
        If cur < first Or cur > last Then cur = 0
        Return "PMTK707," & ((last - first) \ 6 + 1) & "," & WeekTow(first) & "," & WeekTow(last) & "," & WeekTow(cur) & "," & WeekTow(cur)
    End Function

    Function WeekTow(hour As Integer) As String
        Return (hour \ 168) & "," & (hour Mod 168) * 3600
    End Function

    Sub Packet(p() As Byte)
        Dim cs As Byte = 0
        For i As Integer = 2 To p.Length - 4
            cs = cs Xor p(i)
        Next
        Dim cmd As Integer = p(4) + p(5) * 256, ok As Boolean = cs = p(p.Length - 3) And p.Length = 191
        If cmd = 253 Then Binary = False : Console.WriteLine("<- binary 253: back to NMEA") : Return
        If cmd <> 722 Then Return
        Dim seq As Integer = p(6) + p(7) * 256
        If seq = 0 Then Pending.Clear()
        If ok And seq = &HFFFF Then
            Epo = Pending.ToList()
            Console.WriteLine("<- EPO upload done: " & Epo.Count & " records")
        ElseIf ok Then
            For r As Integer = 8 To 128 Step 60
                If p(r + 3) <> 0 Then Pending.Add(p.Skip(r).Take(60).ToArray())
            Next
        End If
        Dim ack() As Byte = {4, &H24, 12, 0, 2, 0, p(6), p(7), If(ok, 1, 0), 0, 13, 10}
        For i As Integer = 2 To 8
            ack(9) = ack(9) Xor ack(i)
        Next
        Port.Write(ack, 0, 12)
    End Sub
End Module

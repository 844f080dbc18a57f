Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading
Imports HostAidingEPO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers
    Private ptyCount As Integer

    ' Runs a Form1 handler (timer ticks and clicks are Private) as its event would.
    Sub Run(f As Form1, handler As String, Optional e As EventArgs = Nothing)
        GetType(Form1).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {Nothing, If(e, EventArgs.Empty)})
    End Sub

    ' Feeds sentences through the path the program takes: strdata, then Timer2.
    Sub Feed(f As Form1, ParamArray lines() As String)
        For Each l As String In lines
            f.strdata &= l & vbCrLf
        Next
        Run(f, "Timer2_Tick")
    End Sub

    Function Shown() As Form1
        Dim f As New Form1()
        f.Show()
        Return f
    End Function

    ' Runs the action, closes every message box it opens and returns their texts.
    Function Messages(action As Action) As String
        Dim seen As String = ""
        Using t As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each d As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If TypeOf d Is Form1 Then Continue For
                                       seen &= d.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(d) & "|"
                                       d.Close()
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        Return seen
    End Function

    ' A pseudo-terminal pair: the program opens the first end, the test is the module on the second.
    Function PtyPair(ByRef peer As SerialPort) As String
        ptyCount += 1
        Dim a As String = "/tmp/hepo-test-a" & ptyCount, b As String = "/tmp/hepo-test-b" & ptyCount
        IO.File.Delete(a) : IO.File.Delete(b)
        Process.Start("socat", "pty,raw,echo=0,link=" & a & " pty,raw,echo=0,link=" & b)
        Do Until IO.File.Exists(a) And IO.File.Exists(b) : Thread.Sleep(50) : Loop
        peer = New SerialPort(b, 9600) With {.ReadTimeout = 5000}
        peer.Open()
        Return a
    End Function

    Function Connected(ByRef peer As SerialPort) As Form1
        Dim f As Form1 = Shown()
        f.CbBComPort.Text = PtyPair(peer)
        f.btnConnect.PerformClick()
        Assert.True(f.SerialPort1.IsOpen)
        Return f
    End Function

    ' The module's replies to PMTK607 and PMTK605 (last segment: week 2449, 259200 s), read as the timers read them.
    Sub ModuleAnswers(f As Form1, peer As SerialPort)
        peer.Write("$PMTK707,28,2448,259200,2449,259200,2449,0,2449,0*00" & vbCrLf & "$PMTK705,AXN_3.8_3333_150718,0001,MT3333,1.0*00" & vbCrLf)
        Thread.Sleep(300)
        Run(f, "Timer1_Tick")
        Run(f, "Timer2_Tick")
        Run(f, "GetACKTimer_Tick")
    End Sub

    Function ReadBytes(port As SerialPort, n As Integer) As Byte()
        Dim b(n - 1) As Byte, got As Integer
        Do While got < n
            got += port.Read(b, got, n - got)
        Loop
        Return b
    End Function

    Function Ack(seq As Integer, result As Byte) As Byte()
        Dim p() As Byte = {4, &H24, 12, 0, 2, 0, seq And 255, seq >> 8, result, 0, 13, 10}
        For i As Integer = 2 To 8
            p(9) = p(9) Xor p(i)
        Next
        Return p
    End Function
End Module

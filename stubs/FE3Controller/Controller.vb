' Stand-in for an AZ multi-zone temperature controller on the FE3 bus, the device that Paracon 3
' sets up. It opens a pseudo-terminal, links its other end as the serial port the program opens,
' and answers FE3 frames from its own state: zone and device parameters from the driver file
' az<AZ>.drv, act values that move toward each zone's setpoint, output power and status words.
' Arguments (all optional): az=1346 zones=8 address=1 port=/dev/ttyUSB0 drivers=<folder of .drv files>
Imports System.IO
Imports System.Text.RegularExpressions

Module Controller
    Declare Function posix_openpt Lib "libc" (flags As Integer) As Integer
    Declare Function grantpt Lib "libc" (fd As Integer) As Integer
    Declare Function unlockpt Lib "libc" (fd As Integer) As Integer
    Declare Function ptsname Lib "libc" (fd As Integer) As IntPtr
    Declare Function symlink Lib "libc" (target As String, link As String) As Integer
    Declare Function unlink Lib "libc" (path As String) As Integer
    Declare Function read Lib "libc" (fd As Integer, buf As Byte(), count As IntPtr) As IntPtr
    Declare Function write Lib "libc" (fd As Integer, buf As Byte(), count As IntPtr) As IntPtr

    Const ETX As String = ChrW(3), ACK As String = ChrW(6), NAK As String = ChrW(21)

    Structure Parameter
        Dim Name As String
        Dim Min As Integer
        Dim Max As Integer
        Dim Prot As String
    End Structure

    Dim AZ As String, Width As Integer, Zones As Integer, Address As Integer
    Dim ZoneInfo As New List(Of Parameter), DeviceInfo As New List(Of Parameter)
    Dim ZoneValue(,) As Integer, DeviceValue() As Integer
    Dim Act() As Double, LastUpdate As Date

    Function Arg(args As String(), name As String, def As String) As String
        For Each a In args
            If a.StartsWith(name & "=") Then Return a.Substring(name.Length + 1)
        Next
        Return def
    End Function

    Sub Main(args As String())
        AZ = Arg(args, "az", "1346")
        Width = AZ.Length
        Zones = CInt(Arg(args, "zones", "8"))
        Address = CInt(Arg(args, "address", "1"))
        Dim port = Arg(args, "port", "/dev/ttyUSB0")
        ReadDriver(Path.Combine(Arg(args, "drivers", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "drivers")), "az" & CInt(AZ) & ".drv"))
        Reset()

        Dim fd = posix_openpt(&H102)                 ' O_RDWR Or O_NOCTTY
        If fd < 0 OrElse grantpt(fd) <> 0 OrElse unlockpt(fd) <> 0 Then Throw New IOException("no pseudo-terminal")
        unlink(port)
        If symlink(Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(fd)), port) <> 0 Then Throw New IOException("cannot link " & port)
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() unlink(port)
        Console.WriteLine("FE3 controller AZ" & AZ & ", " & Zones & " zones, bus address " & Address & " on " & port)

        Dim buf(255) As Byte, frame = ""
        Do
            Dim n = read(fd, buf, New IntPtr(buf.Length)).ToInt32
            If n <= 0 Then                           ' no program holds the port open
                Threading.Thread.Sleep(50)
                Continue Do
            End If
            For i = 0 To n - 1
                frame &= ChrW(buf(i))
                If buf(i) = 3 Then
                    Dim reply = Answer(frame)
                    frame = ""
                    If reply <> "" Then
                        Dim bytes = Text.Encoding.GetEncoding(28591).GetBytes(reply)
                        write(fd, bytes, New IntPtr(bytes.Length))
                    End If
                End If
            Next
        Loop
    End Sub

    ''' <summary>Read the way the program reads a driver; without one, the generic parameters.</summary>
    Sub ReadDriver(file As String)
        If IO.File.Exists(file) Then
            For Each s In IO.File.ReadAllLines(file)
                Dim f = s.Split(","c)
                If (s.StartsWith("@P0") Or s.StartsWith("@P,")) AndAlso f.Length >= 4 Then
                    ZoneInfo.Add(New Parameter With {.Name = f(1), .Min = f(2), .Max = f(3)})
                ElseIf s.StartsWith("@Z,") AndAlso f.Length >= 5 Then
                    DeviceInfo.Add(New Parameter With {.Name = f(1), .Min = f(2), .Max = f(3), .Prot = f(4)})
                ElseIf s.StartsWith("@I,") AndAlso f.Length >= 3 Then
                    DeviceInfo.Add(New Parameter With {.Name = f(1), .Min = -1, .Max = -1, .Prot = f(2)})
                End If
            Next
        Else
            For i = 1 To 10
                ZoneInfo.Add(New Parameter With {.Name = "P" & i, .Min = 0, .Max = 10 ^ Width - 1})
            Next
            DeviceInfo.Add(New Parameter With {.Name = "Enable Output", .Min = 0, .Max = 1, .Prot = "?ENA"})
        End If
        ZoneInfo.Insert(0, New Parameter With {.Name = "Setpoint", .Min = 0, .Max = 9999})
    End Sub

    ''' <summary>Factory values: every parameter at its minimum, setpoints at 100, zones at 20.</summary>
    Sub Reset()
        ReDim ZoneValue(Zones, ZoneInfo.Count - 1), DeviceValue(DeviceInfo.Count - 1), Act(Zones)
        For z = 1 To Zones
            ZoneValue(z, 0) = 100
            For p = 1 To ZoneInfo.Count - 1
                ZoneValue(z, p) = ZoneInfo(p).Min
            Next
            Act(z) = 20
        Next
        For i = 0 To DeviceInfo.Count - 1
            DeviceValue(i) = Math.Max(DeviceInfo(i).Min, 0)
        Next
        LastUpdate = Now
    End Sub

    Function Checksum(s As String) As String
        Dim sum = 0
        For Each c In s
            sum += AscW(c)
        Next
        Return (sum And 255).ToString("X2")
    End Function

    ''' <summary>The reply to one frame ending in ETX: silence for another address.</summary>
    Function Answer(frame As String) As String
        Dim head = "G" & Address.ToString("00")
        If frame.Length < 6 OrElse Not frame.StartsWith(head) Then Return ""
        Dim body = frame.Substring(0, frame.Length - 3)
        If Checksum(body) <> frame.Substring(frame.Length - 3, 2) Then Return NAK
        Dim data = Command(body.Substring(3))
        If data Is Nothing Then Return NAK
        If data = ACK Then Return ACK
        Return head & "A" & data & Checksum(head & "A" & data) & ETX
    End Function

    Function Field(v As Integer) As String
        Return v.ToString(New String("0"c, Width))
    End Function

    ''' <summary>Data for a read, ACK for an accepted write, Nothing for NAK.</summary>
    Function Command(cmd As String) As String
        Advance()
        Select Case cmd
            Case "?AZ#=" : Return AZ
            Case "?KAN=" : Return Field(Zones)
            Case "?TYP=" : Return "IR20/23/30"
            Case "?SN#=" : Return "9956012"
            Case "?STD=" & Field(1)
                Reset()
                Return ACK
            Case "KALPII=", "KALPYY=", "KALPSS="
                Return Process(cmd.Substring(4, 2))
        End Select
        Dim m = Regex.Match(cmd, "^KALP(\d\d)=$")
        If m.Success Then
            Dim p = CInt(m.Groups(1).Value)
            If p >= ZoneInfo.Count Then Return Nothing
            Dim s = ""
            For z = 1 To Zones
                s &= Field(ZoneValue(z, p))
            Next
            Return s
        End If
        m = Regex.Match(cmd, "^K(\d\d)P(\d\d)=(\d+)$")
        If m.Success Then
            Dim z = CInt(m.Groups(1).Value), p = CInt(m.Groups(2).Value), v = CInt(m.Groups(3).Value)
            If z < 1 OrElse z > Zones OrElse p >= ZoneInfo.Count OrElse
               ZoneInfo(p).Min = ZoneInfo(p).Max OrElse v < ZoneInfo(p).Min OrElse v > ZoneInfo(p).Max Then Return Nothing
            ZoneValue(z, p) = v
            Return ACK
        End If
        For i = 0 To DeviceInfo.Count - 1
            If cmd = DeviceInfo(i).Prot & "=" Then Return Field(DeviceValue(i))
            m = Regex.Match(cmd, "^" & Regex.Escape(DeviceInfo(i).Prot) & "=(\d+)$")
            If m.Success Then
                Dim v = CInt(m.Groups(1).Value)
                If DeviceInfo(i).Min = DeviceInfo(i).Max OrElse v < DeviceInfo(i).Min OrElse v > DeviceInfo(i).Max Then Return Nothing
                DeviceValue(i) = v
                Return ACK
            End If
        Next
        Return Nothing
    End Function

    Function Enabled() As Boolean
        Dim i = DeviceInfo.FindIndex(Function(d) d.Prot = "?ENA")
        Return i < 0 OrElse DeviceValue(i) <> 0
    End Function

    ''' <summary>Act values move 5 per second toward the setpoint, or toward 20 while disabled.</summary>
    Sub Advance()
        Dim seconds = (Now - LastUpdate).TotalSeconds
        LastUpdate = Now
        For z = 1 To Zones
            Dim target = If(Enabled(), ZoneValue(z, 0), 20)
            Act(z) += Math.Max(-5 * seconds, Math.Min(5 * seconds, target - Act(z)))
        Next
    End Sub

    ''' <summary>
    ''' II act value, YY output power in percent, SS status word (bit 0 OK, bits 5-6 the mode: PID
    ''' while the output is enabled, else OFF; bit 9 or 10 for a deviation over 10 below or above).
    ''' </summary>
    Function Process(kind As String) As String
        Dim s = ""
        For z = 1 To Zones
            Dim deviation = Act(z) - ZoneValue(z, 0)
            Select Case kind
                Case "II" : s &= Field(CInt(Act(z)))
                Case "YY" : s &= Field(If(Enabled(), CInt(Math.Max(0, Math.Min(100, -deviation * 10))), 0))
                Case "SS" : s &= Field(1 Or If(Enabled(), 2 * 32, 0) Or If(deviation < -10, 512, 0) Or If(deviation > 10, 1024, 0))
            End Select
        Next
        Return s
    End Function
End Module

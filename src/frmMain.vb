' Configures a multi-zone device over a serial line and shows its settings in three grids: one for
' zone parameters, one for device parameters and one for live process values. StartUp opens the
' port and identifies the device through Ask. ReadAZDriver then loads the parameter definitions,
' downloading the driver file if it is absent, and Receive reads every value into Gerät before
' FillTables draws the grids. That order matters because Receive sizes its arrays from counts that
' ReadAZDriver sets. Cell edits are checked in CellValidating and sent to the device at once.
' Recipe files are written by SaveFile and read by LoadFile; loaded values that differ from the
' device are marked yellow until SendValues writes them. Gerät, the ZParInfo/GParInfo/ProcInfo
' definition arrays and the Edit record are shared by all of these methods.
Imports System.Net.Http
Imports System.IO
Imports System.ComponentModel
Imports System.IO.Ports

Public Class frmMain
    ''' <summary>
    ''' Milliseconds since system start, widened to Long; Ask adds 300 to it to set the deadline for
    ''' each reply.
    ''' </summary>
    Function GetTickCount() As Long
        Return Environment.TickCount
    End Function

    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a worker thread, which is why HideToast marshals
    ''' back to the UI thread. ShowToast sets its interval and starts it.
    ''' </summary>
    Public mytimer As New System.Timers.Timer

    '------------- Global Variables
    Dim ComPort As New SerialPort
    Dim downloadClient As New HttpClient
    Public PortName As String
    Public Baud As Integer
    ''' <summary>
    ''' Used as a flag: a nonzero value enables the device actions, and it is combined with Boolean
    ''' values when buttons are enabled.
    ''' </summary>
    Public Online As Integer
    Public Titel As String = "PARACON 3"
    ''' <summary>
    ''' Folder that holds the driver files named az&lt;AZ&gt;.drv; ReadAZDriver looks here and
    ''' DownloadAZDriver saves here.
    ''' </summary>
    Public DriverDIR = Application.StartupPath & "\driver\"

    ''' <summary>
    ''' Holds the device's identity and the values last read from or written to it. ZPar is indexed
    ''' (zone 1..ZonCnt, parameter 0..ZParCnt) and GPar is indexed 1..GParCnt.
    ''' </summary>
    Public Gerät As sGerät
    ''' <summary>
    ''' Definitions of the zone parameters. Index 0 is preset to Setpoint and the driver fills 1
    ''' upward; Min = Max marks a parameter as read-only across the grids, editing and SendValues.
    ''' </summary>
    Dim ZParInfo(99) As sParameter
    ''' <summary>
    ''' Definitions of the device-wide parameters, used from index 1. Prot is the command prefix
    ''' sent to the device, for example "?ENA" followed by "=".
    ''' </summary>
    Dim GParInfo(99) As sGParameter
    ''' <summary>
    ''' Process-value queries in entries 1..3. The empty Prot after the last entry is what makes
    ''' timUpdateProcess_Tick wrap around.
    ''' </summary>
    Dim ProcInfo(99) As sProcess

    ''' <summary>
    ''' Carries the cell being edited from CellBeginEdit to CellValidating. An empty Txt means no
    ''' active edit, and validation then does nothing.
    ''' </summary>
    Dim Edit As sEdit
    ''' <summary>
    ''' Handshake with the async driver download: UseDefault while it is pending, True once the file
    ''' is saved, False when the download failed.
    ''' </summary>
    Dim UrlFound As TriState = TriState.UseDefault

    ''' <summary>
    ''' Runs at form load and again from the Settings menu, each time repeating the whole setup:
    ''' settings dialog, port, identification, driver, reading the values and drawing the tables.
    ''' </summary>
    Public Sub StartUp()
        ' Elapsed runs on a timer thread, so the handler goes through HideToast, which invokes
        ' onto the label's thread.
        AddHandler mytimer.Elapsed,
            Sub(sender_ As Object, ev As System.Timers.ElapsedEventArgs) HideToast()

        ToolStripStatusLabel1.Visible = False
        ToolStripProgressBar1.Visible = False

        Me.Text = Titel
        Hide()                                  'Show() alone does not map the window while it loads (Mono)
        Show()

        DriverDIR = Application.StartupPath & "\driver\"
        If Not Directory.Exists(DriverDIR) Then MkDir(DriverDIR)

        ' Init_ComPort below reads PortName, Baud and Online after this modal dialog returns.
        frmSettings.ShowDialog(Me)
        Enabled = True                          'Mono leaves the owner disabled when the dialog only hides

        BringToFront()

        ' Reopens the port for the current settings; the buttons that follow depend on Online even
        ' if opening the port failed.
        Init_ComPort()
        btnReceive.Enabled = Online
        btnStandardPar.Enabled = Online
        mnuDebug.Enabled = Online

        If Not Online Then
            Me.Text = Titel & " [OFFLINE]"
        Else
            Me.Text = Titel & " (Online at " & PortName & ":)"
            ' The length of this reply becomes ProtLen, the fixed width of one value in every
            ' later multi-value reply. For example, a 4-character reply makes a 12-character KALP
            ' reply hold three zones.
            Dim ans = Ask("?AZ#=")                       'Antwort '134625'            unterstützte Geräte: IR10T, IR20/23/30
            If ans.retcode = eRetCode.OK Then
                Gerät.GParCnt = 1               'Not Used for now
                Gerät.ZParCnt = 0               'Not Used for now
                ' Every later reply of the form KALPnn= and PII= is cut into slices of this width,
                ' zone 1 first.
                Gerät.ProtLen = ans.response.Length
                Gerät.AZ = ans.response
                ans = Ask("?KAN=")
                If ans.retcode = eRetCode.OK Then
                    ' The string reply is converted to a number for this comparison. Zone numbers
                    ' are sent as two digits ("K" & Format(zon, "00")), so more than 99 zones
                    ' cannot be addressed.
                    If ans.response > 99 Then  'Only 99 zones are supported because the NAV Byte was not transferred with >= 3 Digits
                        MyMessageBox("Unit has " & ans.response & " zones, but Paracon only supports devices up to 99 Zones", "ERROR", , MessageBoxIcon.Error)
                        Online = False
                        btnReceive.Enabled = False
                        btnStandardPar.Enabled = False
                        mnuDebug.Enabled = False
                        Me.Text = Titel & " [OFFLINE]"
                        tab_Zone.BringToFront()
                        Exit Sub
                    Else
                        ' ZonCnt sets the column count of the zone and process grids and how many
                        ' values are taken from each reply.
                        Gerät.ZonCnt = ans.response
                    End If
                End If
                ans = Ask("?TYP=")                          'Antwort' IR20/23/30'
                If ans.retcode = eRetCode.OK Then Gerät.Typ = ans.response

                ans = Ask("?SN#=")                          'Antwort: 9956012
                If ans.retcode = eRetCode.OK Then Gerät.Serial = ans.response

                Me.Text = Titel & " (AZ" & Gerät.AZ.ToString & ": " & Gerät.Typ & ", Bus-Address " & Gerät.BusAddress & ", Online at " & PortName & ":)"
            End If

            ' These sizes use the counts from before the driver is read; Receive sizes the arrays
            ' again once ReadAZDriver has set ZParCnt and GParCnt.
            ReDim Gerät.ZPar(Gerät.ZonCnt, Gerät.ZParCnt)
            ReDim Gerät.GPar(Gerät.GParCnt)

            ' Must run before Receive, because Receive loops over ZParCnt and GParCnt and over
            ' GParInfo(x).Prot, which are all set here.
            ReadAZDriver(Gerät.AZ)
            Receive()

            ' Draws nothing while ZonCnt is still 0, for example when the ?AZ# query failed on the
            ' first start.
            FillTables()
        End If

        ' Leaves the zone parameter grid in front.
        tab_Zone.BringToFront()
    End Sub
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        StartUp()
    End Sub
    ''' <summary>
    ''' Closes any open port first, then opens a new one only when Online. A failed open is only
    ''' reported, and Ask tries to open the port again on the next query and returns ComProblem if
    ''' that fails too.
    ''' </summary>
    Sub Init_ComPort()
        ComPort.Close()
        If Online Then
            ComPort = New SerialPort(PortName, Baud, Parity.None, 8, StopBits.One)

            Try
                ComPort.Open()
            Catch ex As Exception
                MyMessageBox("Please select correct COM-Port", "'" & PortName & "' is not available.", , MessageBoxIcon.Error)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the parameter definitions for device type AZ. If no driver file exists it tries a
    ''' download; if there is still none it asks the user for a parameter count. Otherwise it parses
    ''' the file, and in every case it sets Gerät.ZParCnt and Gerät.GParCnt for Receive and
    ''' FillTables.
    ''' </summary>
    Public Sub ReadAZDriver(ByVal AZ As Integer)
        ' ReDim without Preserve clears every ZParInfo entry before index 0 is preset again.
        ReDim ZParInfo(99)                          'Reset all ZPar definitions
        ZParInfo(0).Name = "Setpoint"               'Preset Parameter0 in any case
        ZParInfo(0).Min = 0
        ZParInfo(0).Max = 9999

        ' For AZ 12 this is DriverDIR & "az12.drv".
        Dim Filenam As String = DriverDIR + "az" + AZ.ToString + ".drv"
        ' DownloadAZDriver is an Async Sub and returns at its first Await; this loop pumps
        ' messages until the download reports through UrlFound, once the file is written.
        If Dir(Filenam, FileAttribute.Normal) = "" Then
            ' The DoEvents loop also lets the awaited download continuations run, because they are
            ' posted back to this UI thread.
            UrlFound = TriState.UseDefault
            DownloadAZDriver(AZ)
            While UrlFound = TriState.UseDefault
                Application.DoEvents()
            End While
            If (UrlFound = TriState.False) Then
                MyMessageBox("Devicedriver 'AZ" + AZ.ToString + "' not found.", "Please contact your support", , MessageBoxIcon.Information)
            End If
        End If

        ' Checked again because the download may have failed and left no file.
        If Dir(Filenam, FileAttribute.Normal) = "" Then
            Dim txt = "Because no AZ driver was found for this device," + vbNewLine +
                      "the comfort of setting the parameters is limited." + vbNewLine +
                      "Please refer to the user manual to understand the meaning of the parameters." + vbNewLine + vbNewLine +
                      "Please enter the number of parameters to operate (1..10):"
            ' Left untyped because it first holds the input box text. An empty answer, which is
            ' what Cancel returns, sets 0 and leaves the loop; any other text repeats the prompt
            ' until it is a whole number from 1 to 10.
            Dim ZParCnt
            Do
                ZParCnt = MyInputBox(txt, "-", "10")             'Nachfragen n# von Parameter
                If ZParCnt = "" Then
                    ZParCnt = 0
                    Exit Do
                End If
            Loop Until IsNumeric(ZParCnt) AndAlso ((ZParCnt >= 1) And (ZParCnt <= 10))

            ' Zero adds no rows. Each added parameter gets an empty name and the range 0..10000,
            ' so it stays editable.
            For i = 1 To CInt(ZParCnt)            'Add n# of ???? - Parameter
                ZParInfo(i).Name = ""
                ZParInfo(i).Min = 0
                ZParInfo(i).Max = 10000
            Next
            Gerät.ZParCnt = ZParCnt

            'The Global parameters are read from the AZ driver. If no driver exist, the parameters will be read still.
            GParInfo(1).Min = 0
            GParInfo(1).Max = 1
            GParInfo(1).Prot = "?ENA"
            GParInfo(1).Name = "Enable Output"

            Gerät.GParCnt = 1

        Else

            ' Each relevant line is comma separated. "@P" lines hold name, min and max; "@Z" lines
            ' hold name, min, max and the command prefix; "@I" lines hold name and command prefix.
            ' Other lines and lines with too few fields are ignored.
            Dim f = My.Computer.FileSystem.OpenTextFileReader(Filenam)        'Read each line from the file
            Dim ZPars = 0
            Dim GPars = 0
            While True
                Dim s = f.ReadLine
                If s Is Nothing Then Exit While
                ' The counter is incremented before storing, so the first "@P" line lands in
                ' ZParInfo(1) and index 0 stays as Setpoint.
                If s.StartsWith("@P0") Or
                   s.StartsWith("@P,") Then                   'ZoneParameter gefunden
                    Dim fields = Split(s, ",")
                    ' Comparing against UBound (99) caps the definitions at indices 1..99.
                    If fields.Length >= 4 AndAlso ZPars < UBound(ZParInfo) Then
                        ZPars += 1
                        ZParInfo(ZPars).Name = fields(1)
                        ZParInfo(ZPars).Min = fields(2)
                        ZParInfo(ZPars).Max = fields(3)
                    End If
                End If
                If s.StartsWith("@Z,") Or                           ' Parameter for Config
                   s.StartsWith("@I,") Then                         ' Parameter for Instruction
                    Dim fields = Split(s, ",")
                    Dim isConfig = s.StartsWith("@Z,")
                    ' Configuration lines need five fields and instruction lines need three.
                    If fields.Length >= If(isConfig, 5, 3) AndAlso GPars < UBound(GParInfo) Then
                        GPars += 1
                        GParInfo(GPars).Name = fields(1)
                        If isConfig Then
                            GParInfo(GPars).Min = fields(2)
                            GParInfo(GPars).Max = fields(3)
                            GParInfo(GPars).Prot = fields(4)
                        Else
                            ' Min = Max = -1 makes an instruction read-only: it is shown blue, its
                            ' edit is cancelled and SendValues skips it.
                            GParInfo(GPars).Min = -1
                            GParInfo(GPars).Max = -1
                            GParInfo(GPars).Prot = fields(2)
                        End If
                    End If
                End If
            End While
            f.Close()

            ' These counts replace the earlier ones, so Receive and FillTables follow the driver
            ' that was just read.
            Gerät.GParCnt = GPars       'Number of GPars currently read
            Gerät.ZParCnt = ZPars       'Number of ZPars currently read
        End If

        ' Filled whatever the driver says. Entry 4 has an empty Prot, which ends the cycle in
        ' timUpdateProcess_Tick after three queries.
        ProcInfo(1).Name = "Act Value"              'Process-Values are for all devices available ! (AZ0)
        ProcInfo(1).Prot = "PII="
        ProcInfo(2).Name = "Output Power"
        ProcInfo(2).Prot = "PYY="
        ProcInfo(3).Name = "Zone Status"
        ProcInfo(3).Prot = "PSS="
    End Sub
    ''' <summary>
    ''' Redraws all three grids from Gerät and the definition arrays, but only when ZonCnt is
    ''' nonzero; otherwise the grids are left as they are.
    ''' </summary>
    Public Sub FillTables()
        If Gerät.ZonCnt <> 0 Then
            With tab_Zone
                .Rows.Clear()
                ' Column k-1 shows zone k, because zone numbers start at 1 in Gerät.ZPar.
                .ColumnCount = Gerät.ZonCnt
                .Visible = True
                'Set Column-Headers with Zone-Temperature, as well as the Column width
                .TopLeftHeaderCell.Value = "Zone Parameter"
                For y = 1 To Gerät.ZonCnt
                    .Columns(y - 1).HeaderText = "Zone " & y
                    .Columns(y - 1).SortMode = DataGridViewColumnSortMode.NotSortable
                Next
                'Set Row-Headers with Par-Names
                For i = 0 To Gerät.ZParCnt
                    .Rows.Add(1)
                Next
                Dim j = 0
                For Each row As DataGridViewRow In tab_Zone.Rows
                    ' For example, row 3 gets a header like "P03: " followed by the driver name.
                    row.HeaderCell.Value = "P" & Format(j, "00") & ": " & ZParInfo(j).Name
                    For k = 1 To Gerät.ZonCnt
                        ' -4711 is the value Receive stores when a query failed, so that cell
                        ' reads "???".
                        row.Cells(k - 1).Value = If((Gerät.ZPar(k, j) = -4711), "???", CStr(Gerät.ZPar(k, j)))    'text, as Mono parses an edit by the value's type before validating
                        'Define the minimum and maximum allowable values
                        row.Cells(k - 1).ReadOnly = (ZParInfo(j).Min = ZParInfo(j).Max)

                        ' Read-only parameters (Min = Max) are shown blue, editable ones black.
                        row.Cells(k - 1).Style.ForeColor = IIf(ZParInfo(j).Min = ZParInfo(j).Max, Color.Blue, Color.Black)
                    Next
                    j += 1
                Next
                tab_Zone.AutoResizeRowHeadersWidth(DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders)
            End With

            With tab_Global
                .Rows.Clear()
                .ColumnCount = 1
                .Visible = True
                'Set Column-Headers with Zone-Temperature, as well as the Column width
                .TopLeftHeaderCell.Value = "Device Parameter"
                .Columns(0).HeaderText = "Value"
                .Columns(0).SortMode = DataGridViewColumnSortMode.NotSortable
                'Set Row-Headers with Par-Names
                If Gerät.GParCnt > 0 Then .Rows.Add(Gerät.GParCnt)
                For r = 1 To Gerät.GParCnt
                    ' Row r-1 holds GPar(r), because device parameters are numbered from 1.
                    .Rows(r - 1).HeaderCell.Value = GParInfo(r).Name
                    ' GPar holds strings, so Val turns the stored "-4711" back into a number for
                    ' the comparison.
                    .Rows(r - 1).Cells(0).Value = If((Val(Gerät.GPar(r)) = -4711), "???", Gerät.GPar(r))
                    'Define the minimum and maximum allowable values
                    .Rows(r - 1).Cells(0).ReadOnly = (GParInfo(r).Min = GParInfo(r).Max)
                    .Rows(r - 1).Cells(0).Style.ForeColor = IIf(GParInfo(r).Min = GParInfo(r).Max, Color.Blue, Color.Black)
                Next
                If Gerät.GParCnt > 0 Then tab_Global.AutoResizeRowHeadersWidth(DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders)     'Mono throws on a grid without rows

            End With

            With tab_Process
                .Rows.Clear()
                .ColumnCount = Gerät.ZonCnt
                .Visible = True
                'Set Column-Headers with Zone-Temperature, as well as the Column width
                .TopLeftHeaderCell.Value = "Process Values"
                For y = 1 To Gerät.ZonCnt
                    .Columns(y - 1).HeaderText = "Zone " & y
                    .Columns(y - 1).SortMode = DataGridViewColumnSortMode.NotSortable
                Next
                'Set Row-Headers with Par-Names
                .Rows.Add(3)

                .AutoResizeRowHeadersWidth(DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders)
                ' Allows the multi-line text built by Status to wrap inside its cell.
                .DefaultCellStyle.WrapMode = DataGridViewTriState.True
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
            End With
        End If
    End Sub
    ''' <summary>
    ''' Reads every zone parameter and every device parameter with one query each, blocking the UI
    ''' thread. DoEvents keeps the progress bar painted, and the toolbar is disabled so no other
    ''' command runs in between.
    ''' </summary>
    Public Sub Receive()
        ToolStrip1.Enabled = False
        ToolStripStatusLabel1.Text = "receive zone parameters..."
        ToolStripStatusLabel1.Visible = True
        ToolStripProgressBar1.Maximum = Gerät.ZParCnt
        ToolStripProgressBar1.Visible = True
        ' Clears all stored values; entries that are not answered below keep their default, and
        ' failed queries store -4711.
        ReDim Gerät.ZPar(Gerät.ZonCnt, Gerät.ZParCnt)
        ReDim Gerät.GPar(Gerät.GParCnt)
        For x = 0 To Gerät.ZParCnt
            ToolStripProgressBar1.Value = If(x < ToolStripProgressBar1.Maximum, x, ToolStripProgressBar1.Maximum)
            Application.DoEvents()

            Dim y = 1
            ' One query returns parameter x for all zones: "KALP03=" asks for P03, and Ask
            ' prefixes the bus address. With ProtLen 4, the reply "01000200" gives zone 1 the
            ' value 100 and zone 2 the value 200.
            Dim ans = Ask("KALP" & Format(x, "00") & "=")
            If ans.retcode = eRetCode.OK Then
                For j = 1 To ans.response.Length Step Gerät.ProtLen
                    ' The fixed-width slice is converted from text to Integer when it is stored.
                    Gerät.ZPar(y, x) = Mid(ans.response, j, Gerät.ProtLen)
                    y += 1
                Next
            Else
                ' On any failure, every zone of this parameter gets -4711, which FillTables shows
                ' as "???".
                For y = 1 To Gerät.ZonCnt
                    Gerät.ZPar(y, x) = -4711
                Next
            End If
        Next
        ToolStripStatusLabel1.Text = "receive device parameters..."
        ToolStripProgressBar1.Maximum = Gerät.GParCnt
        For x = 1 To Gerät.GParCnt
            ToolStripProgressBar1.Value = If(x < ToolStripProgressBar1.Maximum, x, ToolStripProgressBar1.Maximum)
            Application.DoEvents()
            ' Sends the parameter's prefix plus "=", for example "?ENA=".
            Dim ans = Ask(GParInfo(x).Prot & "=")
            If ans.retcode = eRetCode.OK Then
                If IsNumeric(ans.response) Then
                    ' Numeric replies pass through CInt before being stored as text, so "0012" is
                    ' kept as "12"; non-numeric replies are kept as received.
                    Gerät.GPar(x) = CInt(ans.response)
                Else
                    Gerät.GPar(x) = ans.response
                End If
            Else
                Gerät.GPar(x) = (-4711)
            End If
        Next
        ToolStripProgressBar1.Visible = False
        ToolStripStatusLabel1.Text = ""
        ToolStrip1.Enabled = True
    End Sub
    ''' <summary>
    ''' Frames a request by appending a checksum in two uppercase hex digits and ETX (Chr(3)). The
    ''' checksum is the sum of the character codes modulo 256, so "AB" gives 65 + 66 = 131 and
    ''' becomes "AB83" plus ETX.
    ''' </summary>
    Public Function AddChecksum(request As String) As String
        Dim checksum As Integer = 0

        Try                             'for 'empty' request not to crash
            For i = 1 To Len(request)
                checksum += Asc(Mid(request, i, 1))
            Next
            ' Keeps the low byte: a sum of 300 becomes 44, which is written as "2C".
            checksum = checksum And 255
        Catch
            checksum = 255
        End Try
        Return request + checksum.ToString("X2") + Chr(3)
    End Function
    ''' <summary>
    ''' A reply containing ACK (Chr(6)) passes without a checksum. Otherwise the last three
    ''' characters must be two hex digits followed by the terminator, and the hex must match the sum
    ''' of everything before them, computed as in AddChecksum.
    ''' </summary>
    Public Function CheckChecksum(request As String) As Boolean
        ' InStr returns a position, and any nonzero position counts as True.
        If InStr(request, Chr(6)) Then Return True

        Dim checksum As Integer = 0
        For i = 1 To Len(request) - 3
            checksum += Asc(Mid(request, i, 1))
        Next
        checksum = checksum And 255
        Return Mid(request, Len(request) - 2, 2) = checksum.ToString("X2")
    End Function
    ''' <summary>
    ''' Outcome of Ask. ComProblem means the port could not be opened; the others describe the
    ''' reply.
    ''' </summary>
    Public Enum eRetCode
        OK = 0
        NAK = 1
        Timeout = 2
        WrongChecksum = 3
        WrongDevice = 4
        ComProblem = 99
    End Enum
    ''' <summary>
    ''' On OK from a framed reply, response holds only the payload. For ACK, NAK or errors it holds
    ''' the raw text that was received.
    ''' </summary>
    Public Structure answer
        Dim response As String
        Dim retcode As eRetCode
    End Structure
    ''' <summary>
    ''' Builds the frame, makes sure the port matches the current settings, then sends up to twice.
    ''' Each attempt collects input until ETX arrives or 300 ms pass, and the reply is classified in
    ''' a fixed order. Every call ends with a 20 ms pause, so a Receive pass costs at least 20 ms
    ''' per query.
    ''' </summary>
    Public Function Ask(request As String) As answer

        Dim ans As answer
        ans.response = ""
        ans.retcode = eRetCode.OK
        ' With bus address 1, "?KAN=" becomes "G01?KAN=" before the checksum is added. A request
        ' that already starts with G (in either case) is sent with its own address, as the debug
        ' console allows.
        If Not request.ToUpper.StartsWith("G") Then request = "G" + Format(Gerät.BusAddress, "00") + request
        request = AddChecksum(request)

        ' Closing here forces the block below to reopen the port with the current PortName and
        ' Baud.
        If (ComPort.BaudRate <> Baud) Or (ComPort.PortName <> PortName) Then ComPort.Close()

        If Not ComPort.IsOpen Then
            ComPort = New SerialPort(PortName, Baud, Parity.None, 8, StopBits.One)
            Try
                ComPort.Open()
            Catch ex As Exception
                ans.retcode = eRetCode.ComProblem
                Return ans
            End Try
        End If

        ' A second attempt is made only when the first did not return OK.
        For i = 1 To 2            'Retry 2 times
            ans.response = ""        'reset the input buffer
            ComPort.Write(request)
            Dim t = GetTickCount() + 300
            ' Polls until the deadline or until the collected text contains ETX; the check only
            ' reads when bytes are waiting.
            While (GetTickCount() < t) And
                   InStr(ans.response, Chr(3)) = 0
                If ComPort.BytesToRead > 0 Then ans.response += ComPort.ReadExisting()      'Mono's ReadExisting waits while nothing is there
            End While
            ' The checks run in order: ACK, then NAK (Chr(21)), then missing ETX, then checksum,
            ' then address. An ACK reply therefore counts as OK even without framing, and its text
            ' is kept unstripped.
            If InStr(ans.response, Chr(6)) Then
                ans.retcode = eRetCode.OK
            ElseIf InStr(ans.response, Chr(21)) Then
                ans.retcode = eRetCode.NAK
            ElseIf InStr(ans.response, Chr(3)) = 0 Then
                ans.retcode = eRetCode.Timeout
            ElseIf Not CheckChecksum(ans.response) Then
                ans.retcode = eRetCode.WrongChecksum
            ElseIf Mid(request, 1, 3) <> Mid(ans.response, 1, 3) Then
                ans.retcode = eRetCode.WrongDevice
            Else
                ans.retcode = eRetCode.OK
                ' Drops the first four characters, which are the three-character address echo and
                ' the one after it, then the checksum and ETX. A 12-character reply leaves 5
                ' characters of payload.
                ans.response = Mid(ans.response, 5)
                ans.response = Mid(ans.response, 1, Len(ans.response) - 3)           'delete checksum (3 chars)
            End If
            If ans.retcode = eRetCode.OK Then Exit For
        Next
        Threading.Thread.Sleep(20)              'Mindestpause, um noch nacharbeitendes Gerät Zeit zu geben...
        Return ans
    End Function

    ''' <summary>
    ''' Re-reads every value and redraws the grids, which discards any yellow marks that LoadFile
    ''' set.
    ''' </summary>
    Private Sub btnReceive_Click(sender As Object, e As EventArgs) Handles btnReceive.Click
        Receive()
        FillTables()
    End Sub

    '--------------- Begin Editing
    Private Sub tab_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles tab_Global.CellBeginEdit, tab_Zone.CellBeginEdit
        ' The grid name decides the mapping. In the zone grid the row index is the parameter
        ' number and column + 1 is the zone; in the device grid row + 1 is the GParInfo index and
        ' Zon 0 marks a device parameter.
        Dim TabName = CType(sender, DataGridView).Name
        Select Case TabName
            Case tab_Zone.Name
                Edit.Par = CType(sender, DataGridView).CurrentCell.RowIndex
                Edit.Zon = CType(sender, DataGridView).CurrentCell.ColumnIndex + 1
                Edit.Min = ZParInfo(Edit.Par).Min
                Edit.Max = ZParInfo(Edit.Par).Max
                Edit.Txt = ZParInfo(Edit.Par).Name
                ToolStripStatusLabel1.Text = "Edit Zone " & Edit.Zon.ToString & ": " & Edit.Txt & " [min=" & Edit.Min.ToString & ", max=" & Edit.Max.ToString & "]"
            Case tab_Global.Name
                Edit.Par = CType(sender, DataGridView).CurrentCell.RowIndex + 1
                Edit.Zon = 0
                Edit.Min = GParInfo(Edit.Par).Min
                Edit.Max = GParInfo(Edit.Par).Max
                Edit.Txt = GParInfo(Edit.Par).Name
                ToolStripStatusLabel1.Text = "Edit " & Edit.Txt & " [min=" & Edit.Min.ToString & ", max=" & Edit.Max.ToString & "]"
        End Select
        If Edit.Min = Edit.Max Then                     'Informationszelle oder kein editieren gewünscht
            ' Clearing Txt makes CellValidating skip this cell.
            Edit.Txt = ""
            ToolStripStatusLabel1.Text = ""
            CType(sender, DataGridView).CancelEdit()
            CType(sender, DataGridView).CurrentCell.ReadOnly = True
        Else
            ' Re-enabled in CellEndEdit, so a Receive cannot overwrite the grid while a value is
            ' being typed.
            btnReceive.Enabled = False                 'Do avoid receiving during editing
        End If
    End Sub
    ''' <summary>
    ''' While process values are shown, the polling timer sends serial queries, so receive, file and
    ''' reset actions are disabled to avoid interleaving with them.
    ''' </summary>
    Sub ShowProcessValues(show As Boolean)
        timUpdateProcess.Enabled = show
        btnReceive.Enabled = (Not show) And Online
        btnOpen.Enabled = Not show
        btnSave.Enabled = Not show
        btnStandardPar.Enabled = (Not show) And Online
    End Sub
    Private Sub dispZonePar_Click(sender As Object, e As EventArgs) Handles dispZonePar.Click
        ShowTable(1)
    End Sub

    Private Sub dispDevicePar_Click(sender As Object, e As EventArgs) Handles dispDevicePar.Click
        ShowTable(2)
    End Sub

    Private Sub dispProcessValues_Click(sender As Object, e As EventArgs) Handles dispProcessValues.Click
        ShowTable(3)
    End Sub
    ''' <summary>
    ''' Brings grid 1, 2 or 3 to the front, checks the matching menu item, and starts the process
    ''' polling only for grid 3.
    ''' </summary>
    Sub ShowTable(TableNr As Integer)
        Select Case TableNr
            Case 1
                tab_Zone.BringToFront()
            Case 2
                tab_Global.BringToFront()
            Case 3
                tab_Process.BringToFront()
        End Select

        dispZonePar.Checked = (TableNr = 1)
        dispDevicePar.Checked = (TableNr = 2)
        dispProcessValues.Checked = (TableNr = 3)
        ShowProcessValues(TableNr = 3)

    End Sub
    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        SplashScreen1.Visible = True        ' or it gets position 0,0
        SplashScreen1.Visible = False
        ' Centers the splash over the main window: a 400-wide form at Left 100 and a 200-wide
        ' splash give Left 100 + 200 - 100 = 200.
        SplashScreen1.Left = Me.Left + Me.Width / 2 - SplashScreen1.Width / 2
        SplashScreen1.Top = Me.Top + Me.Height / 2 - SplashScreen1.Height / 2
        SplashScreen1.Show()
    End Sub
    ''' <summary>
    ''' Ends an edit: clears the row's error, ends the edit record and gives back the Receive button
    ''' when online.
    ''' </summary>
    Private Sub tab_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles tab_Global.CellEndEdit, tab_Zone.CellEndEdit
        sender.Rows(e.RowIndex).ErrorText = ""
        Edit.Txt = ""
        btnReceive.Enabled = Online
        ToolStripStatusLabel1.Text = ""
    End Sub

    ''' <summary>
    ''' Re-runs the full setup, including the settings dialog and a complete re-read of the device.
    ''' </summary>
    Private Sub mnuSettings_Click(sender As Object, e As EventArgs) Handles mnuSettings.Click
        StartUp()
    End Sub
    Private Sub timUpdateProcess_Tick(sender As Object, e As EventArgs) Handles timUpdateProcess.Tick
        ' Static, so one process value is queried per tick in round robin. Row j shows ProcInfo(j
        ' + 1): "KAL" plus "PII=" gives "KALPII=".
        Static j = 0
        Dim ans = Ask("KAL" & ProcInfo(j + 1).Prot)
        If ans.retcode = eRetCode.OK Then
            Dim r As DataGridViewRow
            r = tab_Process.Rows(j)
            r.HeaderCell.Value = ProcInfo(j + 1).Name

            Dim x = 0
            ' The reply is sliced by ProtLen just as in Receive, with cell x showing zone x + 1.
            For i = 1 To ans.response.Length Step Gerät.ProtLen
                If ProcInfo(j + 1).Prot.Contains("PSS") Then
                    ' Zone status values are decoded into text by Status; the others are shown as
                    ' plain integers.
                    r.Cells(x).Value = Status(Mid(ans.response, i, Gerät.ProtLen))
                Else
                    r.Cells(x).Value = CInt(Mid(ans.response, i, Gerät.ProtLen))
                End If
                SetDGVTextBoxColumnWidth(tab_Process.Columns(x))
                x += 1
            Next
            tab_Process.AutoResizeRows()
            tab_Process.AutoResizeColumns()
            tab_Process.AutoResizeRowHeadersWidth(DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders)

        End If
        j += 1
        ' After the third entry, ProcInfo(4).Prot is Nothing, which VB compares as equal to "", so
        ' j returns to 0.
        If ProcInfo(j + 1).Prot = "" Then j = 0
    End Sub
    ''' <summary>
    ''' Turns a status word into lines of flag names, followed by the mode taken from bits 5 and 6.
    ''' For example, 65 (&amp;H41) sets bit 0, giving "OK", and (65 And &amp;H60) / 32 = 2 selects
    ''' "PID".
    ''' </summary>
    Function Status(sta As Integer) As String
        Dim smod() As String = {"OFF", "Manual", "PID", "Standby"}
        Dim hsm As Integer = ((sta And &H60) / 32)             '0x60 = 0110 0000
        Dim txt = ""
        If (sta And 1) > 0 Then txt += "OK" & vbNewLine
        If (sta And 2) > 0 Then txt += "LO-Alarm" & vbNewLine
        If (sta And 4) > 0 Then txt += "HI-Alarm" & vbNewLine
        If (sta And 8) > 0 Then txt += "Sensor Break" & vbNewLine
        If (sta And 16) > 0 Then txt += "Sensor Short" & vbNewLine
        If (sta And 128) > 0 Then txt += "Tuning failed" & vbNewLine
        If (sta And 256) > 0 Then txt += "Tuning" & vbNewLine
        If (sta And 512) > 0 Then txt += "Neg. Deviation" & vbNewLine
        If (sta And 1024) > 0 Then txt += "Pos. Deviation" & vbNewLine
        ' Bit 11 adds only an empty line.
        If (sta And 2048) > 0 Then txt = txt & "" & vbNewLine
        If (sta And 4096) > 0 Then txt += "Heating Current" & vbNewLine
        If (sta And 8192) > 0 Then txt += "HiHi-Alarm" & vbNewLine
        txt = txt & "Mode:= " & smod(hsm)
        Return txt
    End Function
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Close()
    End Sub
    ''' <summary>
    ''' Checks the typed value and writes it to the device immediately, before the grid accepts it.
    ''' Text must be numeric, have no decimal separator, be at most 5 characters long and lie within
    ''' Edit.Min..Edit.Max. If there is any message, the edit is cancelled and the user stays in the
    ''' cell.
    ''' </summary>
    Private Sub tab_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles tab_Global.CellValidating, tab_Zone.CellValidating
        Dim msg As String
        Dim newValue As Integer
        Dim toastColor As Color
        Dim statusText As String

        ' Txt is empty when no edit was started or the cell is read-only; the value is then
        ' accepted without checks or sending.
        If Edit.Txt = "" Then Exit Sub
        msg = ""
        If Not IsNumeric(e.FormattedValue) Then
            msg = "only numeric values allowed."
        ElseIf e.FormattedValue.ToString.Contains(".") Or e.FormattedValue.ToString.Contains(",") Then
            msg = "do decimals allowed."
        ElseIf (e.FormattedValue.ToString.Length > 5) Then
            msg = "input too long."
        End If

        If msg = "" Then
            newValue = e.FormattedValue
            statusText = ""
            toastColor = System.Drawing.Color.White
            If (newValue > Edit.Max) Or (newValue < Edit.Min) Then
                msg = "input out of range [" & Edit.Min & ".." & Edit.Max & "]"
            Else
                Dim cans As answer
                Edit.Val = newValue
                If Edit.Zon = 0 Then            'Device Parameter changing
                    ' The value is zero-padded to ProtLen digits: with ProtLen 4, 150 is sent as
                    ' "0150", for example "?ENA=0150". Mid on "000000" limits this pattern to six
                    ' digits.
                    cans = Ask(GParInfo(Edit.Par).Prot & "=" & Format(Edit.Val, Mid("000000", 1, Gerät.ProtLen)))
                    If cans.retcode = eRetCode.OK Then
                        Gerät.GPar(Edit.Par) = Edit.Val
                        statusText = "OK"
                        toastColor = System.Drawing.Color.Lime
                    Else
                        statusText = "ERROR"
                        toastColor = System.Drawing.Color.Red
                    End If
                ElseIf Edit.Zon > 0 Then      'Zone Parameter changing
                    ' Zone 3, parameter 2, value 150 and ProtLen 4 give "K03P02=0150"; Ask then
                    ' prefixes the bus address.
                    cans = Ask("K" & Format(Edit.Zon, "00") & "P" & Format(Edit.Par, "00") & "=" & Format(Edit.Val, Mid("000000", 1, Gerät.ProtLen)))
                    If cans.retcode = eRetCode.OK Then
                        statusText = "OK"
                        toastColor = System.Drawing.Color.Lime
                        Gerät.ZPar(Edit.Zon, Edit.Par) = Edit.Val
                    Else
                        statusText = "ERROR"
                        toastColor = System.Drawing.Color.Red
                    End If
                End If
                ' Shows OK or ERROR for 1700 ms at the cell's position on screen.
                ShowToast(sender.PointToScreen(sender.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False).location), statusText, toastColor, 1700)
                If cans.retcode <> eRetCode.OK Then
                    msg = "value denied."
                End If
            End If
        End If

        If msg <> "" Then               'Zelle wieder normal machen
            MyMessageBox(msg, "Attention !",, MessageBoxIcon.Warning)
        End If
        ' An empty message clears the row's error mark, and any message cancels the change.
        sender.Rows(e.RowIndex).ErrorText = msg
        e.Cancel = (msg <> "")
    End Sub
    ''' <summary>
    ''' Converts a screen point into form coordinates by subtracting the form's Top and Left, then
    ''' moves the label 20 pixels up and 10 to the right. The timer hides it again after tim
    ''' milliseconds.
    ''' </summary>
    Public Sub ShowToast(pos As Point, txt As String, col As Color, tim As Integer)
        lblToast.BackColor = col
        lblToast.Text = txt
        lblToast.Location = pos
        lblToast.Top = lblToast.Top - Me.Top
        lblToast.Top = lblToast.Top - 20
        lblToast.Left = lblToast.Left - Me.Left
        lblToast.Left = lblToast.Left + 10
        lblToast.BringToFront()
        lblToast.Visible = True
        mytimer.Interval = tim
        mytimer.Start()
    End Sub
    Private Delegate Sub UpdateLabelDel()
    ''' <summary>
    ''' Called from the timer thread. Invoke runs this method again on the label's thread, where the
    ''' label is hidden; the timer is stopped on both paths.
    ''' </summary>
    Sub HideToast()
        If lblToast.InvokeRequired Then
            lblToast.Invoke(New UpdateLabelDel(AddressOf HideToast))
        Else
            lblToast.Visible = False

        End If
        mytimer.Stop()
    End Sub
    ''' <summary>
    ''' Ends the edit record so that a later validation without a new begin-edit does nothing.
    ''' </summary>
    Private Sub tab_CellValidated(sender As Object, e As DataGridViewCellEventArgs) Handles tab_Global.CellValidated, tab_Zone.CellValidated
        Edit.Txt = ""
    End Sub

    Private Sub btnStandardPar_Click(sender As Object, e As EventArgs) Handles btnStandardPar.Click
        If MyMessageBox("Do you really want to reset all settings ?", "Attention !",
                             MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            ' Sends the reset command with the value 1 padded to ProtLen (with ProtLen 4,
            ' "?STD=0001"), then re-reads and redraws everything once it succeeds.
            Dim ans = Ask("?STD=" & Format(1, Mid("000000", 1, Gerät.ProtLen)))
            If ans.retcode = eRetCode.OK Then
                Receive()
                FillTables()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sizes a process column to its widest text, measuring the header and each line of each cell
    ''' with one extra "_" character as margin. Columns with multi-line cells get a fixed width and
    ''' wrapping; the others switch to automatic sizing across all cells.
    ''' </summary>
    Private Sub SetDGVTextBoxColumnWidth(column As DataGridViewTextBoxColumn)

        'do not set column.HeaderText = instead HeaderText = "Temperature [°C]"
        Dim grid As DataGridView = column.DataGridView
        Dim g = grid.CreateGraphics()
        Dim cellFont = grid.Font
        Dim cells As New List(Of DataGridViewTextBoxCell)
        For Each row As DataGridViewRow In column.DataGridView.Rows
            cells.Add(TryCast(row.Cells(column.Index), DataGridViewTextBoxCell))
        Next
        Dim maxWidth As Integer = g.MeasureString(column.HeaderText, cellFont).ToSize.Width

        Dim needMultiline = False
        For Each cel As DataGridViewTextBoxCell In cells
            If cel.Value Is Nothing Then Continue For
            cellFont = IIf(cel.Style.Font IsNot Nothing, cel.Style.Font, grid.Font)
            ' Carriage returns are removed so that only line feeds split the lines that are
            ' measured.
            Dim cellText = cel.Value.ToString.Replace(vbCr, "")
            If cellText.Contains(vbLf) Then
                needMultiline = True
                cel.Style.WrapMode = DataGridViewTriState.True
                Dim strArr = cellText.Split(vbLf)
                For Each element In strArr
                    Dim textWidth = g.MeasureString(element & "_", cellFont).ToSize.Width
                    maxWidth = Math.Max(maxWidth, textWidth)
                Next
            Else
                Dim textWidth = g.MeasureString(cellText & "_", cellFont).ToSize.Width
                maxWidth = Math.Max(maxWidth, textWidth)
            End If
        Next
        If needMultiline Then
            column.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            column.Width = maxWidth
        Else
            column.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        End If
        column.Resizable = DataGridViewTriState.False
        g.Dispose()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        SaveFile()
    End Sub

    ''' <summary>
    ''' Writes a recipe: [DEVICE] with TYP, AZ, KAN and PAR; [GLOBAL] with one "Prot,Name=value"
    ''' line per device parameter; [PARAMETER] with one "Pnn,Name=v1,v2,..." line per zone
    ''' parameter, including P00. LoadFile reads these by prefix.
    ''' </summary>
    Sub SaveFile()
        ' Refused when there are no zones or no zone parameters beyond P00.
        If (Gerät.ZonCnt = 0) Or (Gerät.ZParCnt = 0) Then
            MyMessageBox("nothing to save", "Error",, MessageBoxIcon.Error)
            Exit Sub
        End If
        'schreiben <TYP><Serial><yyyymmdd><hhmmss>.pc3
        Dim dialog = New SaveFileDialog
        Dim mydate As String
        mydate = Format(Now, "yyyyMMddHHmmss")
        ' The default name is the type, serial number and a yyyyMMddHHmmss timestamp joined by
        ' underscores.
        dialog.FileName = Gerät.Typ & "_" & Gerät.Serial & "_" & mydate
        dialog.DefaultExt = ".pc3"
        dialog.Filter = "Paracon recipes (.pc3)|*.pc3"
        If dialog.ShowDialog() = DialogResult.OK Then
            Dim writer As New System.IO.StreamWriter(dialog.FileName)
            writer.WriteLine("[DEVICE]")
            writer.WriteLine("TYP=" + Gerät.Typ)
            writer.WriteLine("AZ=" + Gerät.AZ.ToString)
            writer.WriteLine("KAN=" + Gerät.ZonCnt.ToString)
            writer.WriteLine("PAR=" + Gerät.ZParCnt.ToString)
            writer.WriteLine("[GLOBAL]")
            For z = 1 To Gerät.GParCnt
                ' Device lines begin with the command prefix, for example "?ENA,Enable Output=1";
                ' LoadFile recognises them by the leading "?".
                writer.WriteLine(GParInfo(z).Prot + "," + GParInfo(z).Name + "=" + Gerät.GPar(z))
            Next
            writer.WriteLine("[PARAMETER]")
            For z = 0 To Gerät.ZParCnt
                Dim l = "P" & Format(z, "00") & "," & ZParInfo(z).Name & "="
                For y = 1 To Gerät.ZonCnt
                    ' With three zones this gives a line such as "P02,Name=100,200,150".
                    l = l & Gerät.ZPar(y, z).ToString
                    If y <> Gerät.ZonCnt Then l = l & ","
                Next
                writer.WriteLine(l)
            Next
            writer.Close()
        End If
    End Sub
    ''' <summary>
    ''' Lines are handled in file order, so AZ, KAN and PAR from [DEVICE] take effect before any
    ''' values. Offline they load the driver and resize the tables to match the file; online, a
    ''' different AZ or more zones or parameters than the device stops reading. Values differing
    ''' from the device go into the grids, marked yellow when online for SendValues; offline they
    ''' are kept as the device's values too, which SaveFile writes.
    ''' </summary>
    Sub LoadFile()
        Dim dialog = New OpenFileDialog
        dialog.FileName = "Document"
        dialog.DefaultExt = ".pc3"
        dialog.Filter = "Paracon Recipes (.pc3)|*.pc3"
        Dim changed As Boolean = False
        If dialog.ShowDialog = DialogResult.OK Then
            Using reader = New System.IO.StreamReader(dialog.FileName)
                Dim line As String
                line = reader.ReadLine
                ' On an empty file ReadLine returns Nothing and Trim turns it into "", which fails
                ' the check below.
                line = Trim(line)
                If Not line.StartsWith("[DEVICE]") Then
                    reader.Close()
                    MyMessageBox("Not a valid Paracon File", "Error",, MessageBoxIcon.Error)
                    reader.Close()
                    Exit Sub
                End If
                ' Section header lines match none of the prefixes below and are skipped. "PAR=" is
                ' tested before the general "P" branch, so it is not taken as a parameter line.
                While Not reader.EndOfStream          'Check Heade
                    line = reader.ReadLine
                    line = Trim(line)
                    If line.StartsWith("AZ=") Then
                        Dim deviceNO As Integer = Split(line, "=")(1)
                        If Not Online Then
                            Gerät.AZ = deviceNO
                            ' Offline, the file's device type is adopted, and reloading the driver
                            ' replaces the parameter definitions and counts.
                            ReadAZDriver(deviceNO)
                            Continue While
                        End If
                        If deviceNO <> Gerät.AZ Then
                            MyMessageBox("The file contains parameter for another type of device." & vbCrLf &
                                         "(File: AZ" & deviceNO & ", Device: AZ" & Gerät.AZ & ")", "cannot transfer parameters",, MessageBoxIcon.Warning)
                            Exit While
                        End If
                    End If
                    If line.StartsWith("TYP=") Then
                        Gerät.Typ = Split(line, "=")(1)
                    ElseIf line.StartsWith("KAN=") Then
                        Dim channels As Integer = Split(line, "=")(1)
                        If Not Online Then
                            ' Offline, arrays and grids are resized to the file's zone count so
                            ' that the P lines that follow fit.
                            Gerät.ZonCnt = channels          'In case of Offline, all possible settings can be changed
                            ReDim Gerät.ZPar(Gerät.ZonCnt, Gerät.ZParCnt)
                            ReDim Gerät.GPar(Gerät.GParCnt)
                            FillTables()
                            Continue While
                        End If
                        If channels > Gerät.ZonCnt Then
                            MyMessageBox("The file contains more zones than the device has." & vbCrLf &
                                         "(File:" & channels & " Zones, Device:" & Gerät.ZonCnt & " Zones)",
                                         "cannot transfer parameters",, MessageBoxIcon.Warning)
                            Exit While
                        End If
                    ElseIf line.StartsWith("PAR=") Then
                        Dim pcnt As Integer = Split(line, "=")(1)
                        If Not Online Then
                            ' Offline, ZParCnt takes the file's value and the grids are rebuilt
                            ' with that many rows.
                            Gerät.ZParCnt = pcnt             'In case of Offline, all possible settings can be changed
                            ReDim Gerät.ZPar(Gerät.ZonCnt, Gerät.ZParCnt)
                            ReDim Gerät.GPar(Gerät.GParCnt)
                            FillTables()
                            Continue While
                        End If
                        If pcnt > Gerät.ZParCnt Then
                            MyMessageBox("The file contains more parameters than the device has." & vbCrLf &
                                         "(File:" & pcnt & " Parameters, Device:" & Gerät.ZParCnt & " Parameters)",
                                         "cannot transfer parameters",, MessageBoxIcon.Warning)
                            Exit While
                        End If
                    ElseIf line.StartsWith("?") Then
                        ' Looks through all definition entries for the one whose prefix equals the
                        ' text before the first comma. Index 0 has no prefix, so it cannot match a
                        ' line that starts with "?".
                        For j = 0 To GParInfo.Count - 1
                            If GParInfo(j).Prot = Split(line, ",")(0) Then
                                ' Read-only parameters (Min = Max) are taken from the file only
                                ' when offline.
                                Dim chg = GParInfo(j).Min = GParInfo(j).Max
                                Dim a = Split(line, "=")              'Split("?ZIN=1888", "=")
                                ' The value is the text after the last "=". When online, only the
                                ' grid cell changes and it is marked yellow for SendValues;
                                ' offline, the value is also stored in Gerät.
                                If ((Gerät.GPar(j) <> a(a.Count - 1)) And (Not chg Or Not Online)) Then
                                    tab_Global.Rows(j - 1).Cells(0).Value = a(a.Count - 1)
                                    If Online Then
                                        tab_Global.Rows(j - 1).Cells(0).Style.BackColor = Color.Yellow
                                    Else
                                        Gerät.GPar(j) = a(a.Count - 1)
                                    End If
                                    changed = True
                                End If
                            End If
                        Next
                    ElseIf line.StartsWith("P") Then
                        ' The two digits after "P" give the parameter row; the values after the last
                        ' "=" are per zone in order, and zones the recipe has no value for keep theirs.
                        Dim j = CInt(Mid(line, 2, 2))
                        ' Read-only zone parameters are applied only when offline, as with the
                        ' device parameters.
                        Dim chg = ZParInfo(j).Min = ZParInfo(j).Max
                        Dim aa = Split(line, "=")
                        Dim a = aa(aa.Count - 1).Split(",")              'Split("?ZIN=1888", "=")
                        If (Not chg Or Not Online) Then
                            ' Math.Min ignores values beyond the device's zone count.
                            For k = 1 To Math.Min(Gerät.ZonCnt, a.Length)
                                ' The stored Integer is compared with the file's text after
                                ' numeric conversion; only differing zones are marked.
                                If Gerät.ZPar(k, j) <> a(k - 1) Then
                                    tab_Zone.Rows(j).Cells(k - 1).Value = a(k - 1)
                                    If Online Then
                                        tab_Zone.Rows(j).Cells(k - 1).Style.BackColor = Color.Yellow
                                    Else
                                        Gerät.ZPar(k, j) = a(k - 1)
                                    End If
                                    changed = True
                                End If
                            Next
                        End If
                    End If
                End While
                ' The Send button is enabled here only when online and something differed;
                ' otherwise it keeps its previous state.
                If changed And Online Then
                    MyMessageBox("Please use 'SEND' function to transfer changed parameters to device.", "'" + Path.GetFileName(dialog.FileName) + "' loaded successfully.", , MessageBoxIcon.Information)
                    btnSend.Enabled = changed
                End If

                reader.Close()
            End Using
        End If
    End Sub
    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        LoadFile()
    End Sub
    ''' <summary>
    ''' Shows a message box inside a Centered_MessageBox scope, which is disposed when the box
    ''' closes. The omitted buttons and icon default to 0, which are OK and None, and the second
    ''' button is the default.
    ''' </summary>
    Function MyMessageBox(msg As String, hdr As String, Optional buttons As MessageBoxButtons = Nothing, Optional icon As MessageBoxIcon = Nothing, Optional defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button2) As DialogResult
        Using New Centered_MessageBox(Me, hdr)
            Return MessageBox.Show(msg, hdr, buttons, icon, defaultButton)
        End Using
    End Function
    ''' <summary>
    ''' InputBox returns "" when cancelled, which the callers treat as an abort.
    ''' </summary>
    Function MyInputBox(msg As String, hdr As String, def As String) As String
        Using New Centered_MessageBox(Me, hdr)
            Return InputBox(msg, hdr, def)
        End Using
    End Function

    Private Sub tab_Process_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles tab_Process.CellContentClick

    End Sub
    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        SendValues()
    End Sub

    ''' <summary>
    ''' Writes only the cells that LoadFile marked yellow or that failed before and were marked red,
    ''' skipping read-only parameters. A success updates Gerät and restores the row's background; a
    ''' failure marks the cell red so the next Send retries it.
    ''' </summary>
    Sub SendValues()
        Dim NoError As Boolean = True

        For z = 0 To Gerät.ZParCnt                                                      'Mal alle ZonPars durchgehen,..
            If ZParInfo(z).Min <> ZParInfo(z).Max Then                                  'der zu schreiben ist ???
                For k = 1 To Gerät.ZonCnt                                               'Jetzt alle Zones rausholen...
                    Dim cell = tab_Zone.Rows(z).Cells(k - 1)
                    If cell.Style.BackColor = System.Drawing.Color.Yellow Or
                        cell.Style.BackColor = System.Drawing.Color.Red Then             'Verändert oder vorhergehend nicht ok
                        ' The cell text is converted to Integer and then padded to ProtLen digits,
                        ' as in CellValidating.
                        Dim v = CInt(cell.Value)
                        If Ask("K" & Format(k, "00") & "P" & Format(z, "00") & "=" &
                               Format(v, Mid("000000", 1, Gerät.ProtLen))).retcode = eRetCode.OK Then
                            Gerät.ZPar(k, z) = v
                            ' Odd rows get light gray and even rows white: with z = 3, z And 1 =
                            ' 1, which gives LightGray.
                            cell.Style.BackColor = If(z And 1, Color.LightGray, Color.White)
                        Else
                            NoError = False
                            cell.Style.BackColor = System.Drawing.Color.Red
                        End If
                    End If
                Next
            End If
        Next
        For z = 1 To Gerät.GParCnt                                                          'Mal alle GPars durchgehen,..
            If GParInfo(z).Min <> GParInfo(z).Max Then                                      'der zu schreiben ist ???
                Dim cell = tab_Global.Rows(z - 1).Cells(0)
                If cell.Style.BackColor = System.Drawing.Color.Yellow Or
                   cell.Style.BackColor = System.Drawing.Color.Red Then                      'Verändert oder vorhergehend nicht ok
                    Dim v = CInt(cell.Value)
                    If Ask(GParInfo(z).Prot & "=" & Format(v, Mid("000000", 1, Gerät.ProtLen))).retcode = eRetCode.OK Then
                        Gerät.GPar(z) = v
                        ' Device parameter z is in row z - 1, so the shading is based on the row
                        ' index.
                        cell.Style.BackColor = If((z - 1) And 1, Color.LightGray, Color.White)
                    Else
                        cell.Style.BackColor = System.Drawing.Color.Red
                        NoError = False
                    End If
                End If
            End If
        Next
        ' Send stays enabled after any failure, and the closing check then warns about the unsent
        ' values.
        btnSend.Enabled = Not NoError
        Dim txt = If(NoError, "Parameters have been successfully set", "Not all parameters were set successfully")
        Dim ico = If(NoError, MessageBoxIcon.Information, MessageBoxIcon.Warning)
        MyMessageBox(txt, "Info:",, ico)
    End Sub

    ''' <summary>
    ''' A console for raw commands: each entry is sent through Ask, which adds the bus address
    ''' unless the text starts with G. The next prompt shows the last request, its response and the
    ''' result code, and an empty entry ends the loop.
    ''' </summary>
    Private Sub mnuDebug_Click(sender As Object, e As EventArgs) Handles mnuDebug.Click
        ShowTable(1)
        Dim last = ""
        While (True)
            Dim txt = MyInputBox(last, "Enter FE3 - Command:", "")
            If txt = "" Then Exit While
            Dim ans = Ask(txt)
            last = "Last request: " & txt & vbCrLf &
                   "Last response: " & ans.response & " {" & [Enum].GetName(GetType(eRetCode), ans.retcode) & "}"
        End While
    End Sub
    Private Sub ToolStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ToolStrip1.ItemClicked
    End Sub

    Private Sub btnView_Click(sender As Object, e As EventArgs) Handles btnView.Click

    End Sub
    ''' <summary>
    ''' When online with Send still enabled, meaning values were loaded but not sent or failed, the
    ''' user is asked to confirm; answering No keeps the window open.
    ''' </summary>
    Private Sub frmMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Online And btnSend.Enabled Then

            Dim txt = "do you want to terminate Paracon" & vbCrLf &
                      "without sending them to the device ?"
            Dim result = MyMessageBox(txt, "There are still modified parameters",
                     MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            e.Cancel = (result = DialogResult.No)
        End If
    End Sub

    ''' <summary>
    ''' Builds the download address from the DRIVER/URL setting read through Ini.GetVal, with a
    ''' built-in default, plus "az&lt;AZ&gt;.drv". As an Async Sub it returns to ReadAZDriver at its
    ''' first Await, and completion is reported only through UrlFound.
    ''' </summary>
    Public Async Sub DownloadAZDriver(AZ As Integer)
        Dim url = Ini.GetVal("DRIVER", "URL", "https://drivers.example/driver/", "") + "az" + AZ.ToString + ".drv"
        Dim dest As String = DriverDIR & ("az" + AZ.ToString + ".drv")
        Await DownloadAndSave(url, dest)
    End Sub

    ''' <summary>
    ''' Stream.Null signals that the download failed. UrlFound is set to True only after the file
    ''' has been written, so ReadAZDriver reads a complete file.
    ''' </summary>
    Private Async Function DownloadAndSave(sourceFile As String, dest As String) As Task
        Dim downloaded = Await GetFileStream(sourceFile)
        If downloaded IsNot Stream.Null Then
            Await SaveStream(downloaded, dest)
            downloaded.Dispose()
            UrlFound = TriState.True
        Else
            UrlFound = TriState.False
        End If
    End Function

    ''' <summary>
    ''' Any exception, including an unsuccessful HTTP status that GetStreamAsync raises, is turned
    ''' into Stream.Null.
    ''' </summary>
    Private Async Function GetFileStream(fileUrl As String) As Task(Of Stream)
        Dim client As New HttpClient
        Try
            Dim result = Await client.GetStreamAsync(fileUrl)
            Return result
        Catch ex As Exception
            Return Stream.Null
        End Try
    End Function

    ''' <summary>
    ''' FileMode.CreateNew throws if the file already exists; it is reached only after Dir found no
    ''' driver file.
    ''' </summary>
    Private Async Function SaveStream(fileStream As Stream, dest As String) As Task
        Using target = New IO.FileStream(dest, IO.FileMode.CreateNew)
            Await fileStream.CopyToAsync(target)
        End Using
    End Function

    ''' <summary>
    ''' Zon 0 means a device parameter; 1 and up are zone numbers. Par is the index into GParInfo or
    ''' ZParInfo that matches Zon.
    ''' </summary>
    Public Structure sEdit
        Dim Min As Integer
        Dim Max As Integer
        Dim Txt As String
        Dim Zon As Integer
        Dim Par As Integer
        Dim Val As Integer
    End Structure
    Public Structure sGParameter
        Dim Name As String
        Dim Prot As String
        Dim Min As Integer
        Dim Max As Integer
    End Structure
    ''' <summary>
    ''' GPar is String because device replies may be non-numeric, while ZPar holds only Integer
    ''' values. ProtLen is the width of one value in multi-value replies and of padded outgoing
    ''' values.
    ''' </summary>
    Public Structure sGerät
        Dim AZ As Integer
        Dim Typ As String
        Dim BusAddress As Integer
        Dim Serial As Integer
        Dim ZonCnt As Integer
        Dim ZParCnt As Integer
        Dim GParCnt As Integer
        Dim ProtLen As Integer
        Dim ZPar(,) As Integer
        Dim GPar() As String
    End Structure
    Public Structure sParameter
        Dim Name As String
        Dim Min As Integer
        Dim Max As Integer
    End Structure
    Public Structure sProcess
        Dim Name As String
        Dim Prot As String
    End Structure

End Class

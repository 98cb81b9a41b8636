Imports System.IO

''' <summary>What talks to the stand-in controller (stubs/FE3Controller) on Port.</summary>
Public Class DeviceTests
    ''' <summary>
    ''' Connecting fetches the AZ1346 driver into driver/ and fills the grids from it. The 6 zone
    ''' rows are the Setpoint row P00 put in front of the driver's 5 zone parameters. The 4 columns
    ''' are the zones the device reports; the debug test sees ?KAN= answer 0004.
    ''' </summary>
    <Fact>
    Sub Connect_downloads_the_driver_and_receives_all_parameters()
        Run(Sub()
                Dim main = Connect("az=1346", server:=True)
                Assert.Equal("PARACON 3 (AZ1346: IR20/23/30, Bus-Address 1, Online at " & Port & ":)", main.Text)
                Assert.True(File.Exists(Here("driver/az1346.drv")))
                Assert.Equal(6, main.tab_Zone.Rows.Count)
                Assert.Equal(4, main.tab_Zone.ColumnCount)
                Assert.Equal("P03: Sensor Type", main.tab_Zone.Rows(3).HeaderCell.Value)
                ' The grid is indexed (column, row), so (3, 0) is zone 4's setpoint, which the
                ' controller's Reset sets to 100.
                Assert.Equal("100", main.tab_Zone(3, 0).Value.ToString)
                ' Sensor Type (row 3) is shown read-only in blue, and a recipe that sets it to 3
                ' leaves it at 2 in RecipeTests.
                Assert.True(main.tab_Zone(0, 3).ReadOnly And main.tab_Zone(0, 3).Style.ForeColor = Color.Blue)
                Assert.Equal({"Enable Output", "Temperature Unit", "Autotune"}, main.tab_Global.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.HeaderCell.Value))
                Assert.True(main.btnReceive.Enabled And main.btnStandardPar.Enabled And main.mnuDebug.Enabled)
            End Sub)
    End Sub

    <Fact>
    Sub More_than_99_zones_leave_the_program_offline()
        Run(Sub()
                ' Expect is queued before Connect because the error box is modal and would block
                ' the call. The controller answers ?KAN= in its 4-digit field, so 120 zones arrive
                ' as "0120", which the message quotes unchanged.
                Expect("ERROR", Press("OK"))
                Dim main = Connect("zones=120")
                Assert.Equal("PARACON 3 [OFFLINE]", main.Text)
                Assert.Equal({"Unit has 0120 zones, but Paracon only supports devices up to 99 Zones"}, Said)
                Assert.False(main.btnReceive.Enabled Or main.btnStandardPar.Enabled Or main.mnuDebug.Enabled)
                ' With more than 99 zones no grid is built, and the buttons that talk to the
                ' device stay off.
                Assert.Equal(0, main.tab_Zone.Rows.Count)
            End Sub)
    End Sub

    <Fact>
    Sub Scan_finds_the_device_at_another_address_and_saves_it()
        Run(Sub()
                ' The program first tries bus address 1, but the controller answers only frames
                ' headed G03. The first box therefore offers a scan, and the second reports the AZ
                ' number found.
                Expect("Device address 1 not found", Press("Yes"))
                Expect("AZ1346", Press("OK"))
                Dim main = Connect("address=3")
                Assert.Equal({"Do you want to scan for devices ?", "Address 3 found."}, Said)
                ' GetVal with an empty file name reads the program's own INI. The default 1 would
                ' come back if nothing were saved, so "3" shows that the found address was
                ' written.
                Assert.Equal("3", Ini.GetVal("DEVICE", "FE3ADDRESS", 1, ""))
                Assert.Contains("Bus-Address 3", main.Text)
            End Sub)
    End Sub

    ''' <summary>Types into a cell of the zone grid and leaves it, as a user does.</summary>
    Sub EditCell(main As frmMain, zone As Integer, parameter As Integer, text As String)
        ' Column zone - 1, row parameter.
        main.tab_Zone.CurrentCell = main.tab_Zone(zone - 1, parameter)
        main.tab_Zone.BeginEdit(True)
        main.tab_Zone.EditingControl.Text = text
        ' Moving to another row of the same column ends the edit and commits it. Row 1 is used
        ' when editing row 0, so that the current cell really changes.
        main.tab_Zone.CurrentCell = main.tab_Zone(zone - 1, If(parameter = 0, 1, 0))
    End Sub

    <Fact>
    Sub An_edited_cell_is_written_to_the_device_at_once()
        Run(Sub()
                Dim main = Connect()
                EditCell(main, 2, 1, "250")
                Assert.Equal("OK", main.lblToast.Text)
                ' KALP01= returns parameter 1 for all zones, 4 digits each: 0000, 0250, 0000,
                ' 0000.
                Assert.Equal("0000025000000000", main.Ask("KALP01=").response)
            End Sub)
    End Sub

    <Fact>
    Sub Edits_that_are_not_whole_numbers_in_range_are_refused()
        Run(Sub()
                Dim main = Connect()
                ' Each entry is refused for one reason: not a number, a decimal, more digits than
                ' the 4-digit field, and 1000, which is above the Heating Rate range 0..999.
                For Each entry In {"abc", "12.5", "123456", "1000"}
                    Expect("Attention !", Press("OK"))
                    EditCell(main, 1, 1, entry)
                    ' Cancelling discards the refused text, so the next entry starts from the
                    ' unchanged cell.
                    main.tab_Zone.CancelEdit()
                    main.tab_Zone.EndEdit()
                Next
                Assert.Equal({"only numeric values allowed.", "do decimals allowed.", "input too long.", "input out of range [0..999]"}, Said)
                ' All zeros means none of the refused entries reached the device.
                Assert.Equal("0000000000000000", main.Ask("KALP01=").response)
            End Sub)
    End Sub

    <Fact>
    Sub Process_values_are_polled_while_shown()
        Run(Sub()
                Dim main = Connect()
                ' Enabling the output makes the controller move each act value from 20 toward the
                ' setpoint 100 at 5 per second. After about 1.7 s it lies near 28, inside 21..99.
                main.Ask("?ENA=0001")
                main.dispProcessValues.PerformClick()
                ' While polling, the buttons that would read, load, save or reset are off.
                Assert.False(main.btnReceive.Enabled Or main.btnOpen.Enabled Or main.btnSave.Enabled Or main.btnStandardPar.Enabled)
                Wait(1700)
                Assert.Equal({"Act Value", "Output Power", "Zone Status"}, main.tab_Process.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.HeaderCell.Value))
                Assert.InRange(CInt(main.tab_Process(0, 0).Value), 21, 99)
                ' Zone 4 is still more than 10 below its setpoint, so status bit 9 gives Neg.
                ' Deviation. With the output enabled, the mode bits read PID.
                Assert.Equal("OK" & vbNewLine & "Neg. Deviation" & vbNewLine & "Mode:= PID", main.tab_Process(3, 2).Value)
            End Sub)
    End Sub

    <Fact>
    Sub Factory_settings_are_asked_for_and_then_read_again()
        Run(Sub()
                Dim main = Connect()
                ' The write goes straight to the device, and Receive below brings 250 into the
                ' grid. Reading 0 afterwards proves the grid was read again after the reset.
                main.Ask("K01P01=0250")
                ' Answering No must leave the device untouched, so its value is still 0250.
                Expect("Attention !", Press("No"))
                main.btnStandardPar.PerformClick()
                Assert.Equal("0250", main.Ask("KALP01=").response.Substring(0, 4))
                main.btnReceive.PerformClick()
                Expect("Attention !", Press("Yes"))
                main.btnStandardPar.PerformClick()
                Assert.Equal("0", main.tab_Zone(0, 1).Value.ToString)
                Assert.Equal("0000", main.Ask("KALP01=").response.Substring(0, 4))
            End Sub)
    End Sub

    <Fact>
    Sub Debug_console_shows_each_answer_with_its_return_code()
        Run(Sub()
                Dim main = Connect()
                ' The input boxes are answered in turn, and the empty third entry closes the
                ' console.
                Expect("Enter FE3 - Command:", Type("?KAN=", "OK"))
                Expect("Enter FE3 - Command:", Type("?XYZ=", "OK"))
                Expect("Enter FE3 - Command:", Type("", "OK"))
                main.mnuDebug.PerformClick()
                Assert.Equal("Last request: ?KAN=" & vbCrLf & "Last response: 0004 {OK}", Said(1))
                ' The controller knows no command ?XYZ= and replies with a bare NAK, character 21.
                Assert.Equal("Last request: ?XYZ=" & vbCrLf & "Last response: " & Chr(21) & " {NAK}", Said(2))
            End Sub)
    End Sub

    <Fact>
    Sub Ask_reports_refusal_and_silence()
        Run(Sub()
                Dim main = Connect()
                Assert.Equal(frmMain.eRetCode.NAK, main.Ask("?NOPE=").retcode)
                ' Zone 9 is beyond the 4 zones, so the write is refused. With bus address 2 the
                ' frame is headed G02, the controller stays silent and Ask times out. A port that
                ' does not exist gives ComProblem.
                Assert.Equal(frmMain.eRetCode.NAK, main.Ask("K09P01=0001").retcode)
                main.Gerät.BusAddress = 2
                Assert.Equal(frmMain.eRetCode.Timeout, main.Ask("?AZ#=").retcode)
                main.PortName = "/dev/ttyUSB98"
                Assert.Equal(frmMain.eRetCode.ComProblem, main.Ask("?AZ#=").retcode)
            End Sub)
    End Sub

    <Fact>
    Sub Driver_lines_with_too_few_fields_are_skipped()
        Run(Sub()
                Dim main As New frmMain
                Directory.CreateDirectory(Here("driver"))
                ' Kept lines: @P01 and @P with 4 fields, @Z,Unit with 5, and @I,Tune with 3. @P02
                ' (3 fields), @Z,bad (4), @I,bad (2) and the comment line are dropped, leaving 2
                ' zone and 2 device parameters.
                File.WriteAllLines(Here("driver/az77.drv"), {"@P01,Rate,0,10", "@P02,short,1", "@P,Fixed,3,3",
                                   "@Z,Unit,0,1,?UNI", "@Z,bad,0,1", "@I,Tune,?TUN", "@I,bad", "comment"})
                main.ReadAZDriver(77)
                Assert.Equal(2, main.Gerät.ZParCnt)
                Assert.Equal(2, main.Gerät.GParCnt)
                ' FillTables reads the zone and device arrays, so they are sized here by hand for
                ' one zone.
                main.Gerät.ZonCnt = 1
                ReDim main.Gerät.ZPar(1, 2), main.Gerät.GPar(2)
                main.FillTables()
                Assert.Equal({"P00: Setpoint", "P01: Rate", "P02: Fixed"}, main.tab_Zone.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.HeaderCell.Value))
                Assert.Equal({False, False, True}, main.tab_Zone.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).ReadOnly))
                Assert.Equal({"Unit", "Tune"}, main.tab_Global.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.HeaderCell.Value))
                Assert.True(main.tab_Global(0, 1).ReadOnly)

                File.WriteAllLines(Here("driver/az78.drv"), {"@P01,Rate,0,10"})
                main.ReadAZDriver(78)
                main.FillTables()
                Assert.Equal({2, 0}, {main.tab_Zone.Rows.Count, main.tab_Global.Rows.Count})
            End Sub)
    End Sub

    <Fact>
    Sub Without_a_driver_the_number_of_parameters_is_asked()
        Run(Sub()
                ' The driver server runs but has no az4711.drv, so the download fails and the
                ' program asks for the number of zone parameters.
                Serve()
                Dim main As New frmMain
                Expect("Please contact your support", Press("OK"))
                Expect("-", Type("abc", "OK"))
                Expect("-", Type("12", "OK"))
                ' "abc" and "12" are answered before 4 is accepted. Acceptance gives 4 zone
                ' parameters and the single Enable Output device parameter.
                Expect("-", Type("4", "OK"))
                main.ReadAZDriver(4711)
                Assert.Equal("Devicedriver 'AZ4711' not found.", Said(0))
                Assert.Equal(4, main.Gerät.ZParCnt)
                Assert.Equal(1, main.Gerät.GParCnt)
                Expect("Please contact your support", Press("OK"))
                ' An empty answer gives no zone parameters, yet the grid still shows the Setpoint
                ' row.
                Expect("-", Type("", "OK"))
                main.ReadAZDriver(4711)
                Assert.Equal(0, main.Gerät.ZParCnt)
                main.Gerät.ZonCnt = 1
                ReDim main.Gerät.ZPar(1, 0), main.Gerät.GPar(1)
                main.FillTables()
                Assert.Equal(1, main.tab_Zone.Rows.Count)
                Assert.Equal("Enable Output", main.tab_Global.Rows(0).HeaderCell.Value)
                Directory.CreateDirectory(Here("driver"))
                ' With the driver folder in place, AZ1346 is fetched and gives its 5 zone
                ' parameters.
                main.ReadAZDriver(1346)
                Assert.Equal(5, main.Gerät.ZParCnt)
            End Sub)
    End Sub
End Class

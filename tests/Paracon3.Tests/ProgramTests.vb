Imports System.IO

Public Class ProgramTests
    ''' <summary>
    ''' The checksum is the low byte of the sum of the characters, in two hex digits: "A" 65 plus
    ''' "B" 66 is 131, hex 83. For "G01A0004" the sum is 429, low byte AD, so 99 fails. A bare ACK
    ''' carries no checksum and passes.
    ''' </summary>
    <Fact>
    Sub Frames_carry_the_sum_of_their_characters_as_checksum()
        Run(Sub()
                Dim main As New frmMain
                Assert.Equal("AB83" & Chr(3), main.AddChecksum("AB"))
                Assert.True(main.CheckChecksum(main.AddChecksum("G01A0004")))
                Assert.False(main.CheckChecksum("G01A000499" & Chr(3)))
                Assert.True(main.CheckChecksum(Chr(6)))
            End Sub)
    End Sub

    ''' <summary>
    ''' Bit 0 is OK and bits 5-6 hold the mode: 65 is 1 + 64, mode 2, PID, and 96 is mode 3,
    ''' Standby. The values 2, 8 and 1024 add LO-Alarm, Sensor Break and Pos. Deviation, and 0 gives
    ''' only the mode OFF.
    ''' </summary>
    <Fact>
    Sub Status_words_decode_to_flags_and_mode()
        Run(Sub()
                Dim main As New frmMain
                Assert.Equal("OK" & vbNewLine & "Mode:= PID", main.Status(65))
                Assert.Equal("LO-Alarm" & vbNewLine & "Sensor Break" & vbNewLine & "Pos. Deviation" & vbNewLine & "Mode:= Standby", main.Status(2 + 8 + 1024 + 96))
                Assert.Equal("Mode:= OFF", main.Status(0))
            End Sub)
    End Sub

    <Fact>
    Sub Start_offline_then_views_settings_menu_and_exit()
        Run(Sub()
                ' StartOffline answers the Settings box that opens at launch, so the program
                ' starts without a device.
                Expect("Settings", StartOffline())
                Dim main = Launch()
                Assert.Equal("PARACON 3 [OFFLINE]", main.Text)
                Assert.False(main.btnReceive.Enabled Or main.btnStandardPar.Enabled Or main.mnuDebug.Enabled)

                main.dispDevicePar.PerformClick()
                Assert.True(main.dispDevicePar.Checked And Not main.dispZonePar.Checked)
                ' The chosen view is brought to child index 0, the front. Only the process view
                ' runs the poll timer, and it turns Save and Open off.
                Assert.Equal(0, main.Controls.GetChildIndex(main.tab_Global))
                main.dispProcessValues.PerformClick()
                Assert.Equal(0, main.Controls.GetChildIndex(main.tab_Process))
                Assert.True(main.timUpdateProcess.Enabled And Not main.btnSave.Enabled And Not main.btnOpen.Enabled)
                main.dispZonePar.PerformClick()
                Assert.False(main.timUpdateProcess.Enabled)

                ' Closing Settings without a choice reports that no device was found and leaves
                ' the program offline.
                Expect("Settings", Sub(f) f.Close())
                Expect("No device found.", Press("OK"))
                main.mnuSettings.PerformClick()
                Assert.Equal({"Paracon is offline now"}, Said)

                main.mnuExit.PerformClick()
                Assert.True(main.IsDisposed)
            End Sub)
    End Sub

    <Fact>
    Sub Settings_chosen_are_read_back_at_the_next_start()
        Run(Sub()
                Device("")
                Dim settings = Global.Paracon3.My.MyProject.Forms.frmSettings
                settings.Show()
                settings.cmb_ComPort.SelectedItem = Port
                ' Index 0 of the baud list is 9600 and index 4 of the address list is "Address 5",
                ' as the new form reads them back below.
                settings.cmb_Baud.SelectedIndex = 0
                settings.cmb_Address.SelectedIndex = 4
                settings.SaveSettings()
                Expect("No device found.", Press("OK"))
                settings.Close()

                ' A new form reads its selections on Show, so they come from the INI file and not
                ' from the first form.
                Dim again As New frmSettings
                again.Show()
                Assert.Equal(9600, again.cmb_Baud.SelectedItem)
                Assert.Equal("Address 5", again.cmb_Address.SelectedItem)
                Assert.Equal(Port, again.cmb_ComPort.SelectedItem)
                Assert.Contains("FE3ADDRESS=5", File.ReadAllLines(Path.ChangeExtension(Application.ExecutablePath, ".ini")))
            End Sub)
    End Sub

    <Fact>
    Sub Ini_gives_the_default_where_file_section_or_key_is_missing()
        Dim file = Path.GetTempFileName()
        ' The temp file is deleted so the first read finds no file and returns the default.
        IO.File.Delete(file)
        Assert.Equal("1", Ini.GetVal("DEVICE", "FE3ADDRESS", 1, file))
        Ini.SetVal("SERIAL", "BAUD", 9600, file)
        Ini.SetVal("DEVICE", "FE3ADDRESS", 7, file)
        ' COMPORT goes into the existing SERIAL section. Find gives header 0 as -0 - 1 = -1, so
        ' Insert(1) puts it right after the header, before BAUD.
        Ini.SetVal("SERIAL", "COMPORT", "/dev/ttyS1", file)
        Assert.Equal("19200", Ini.GetVal("OTHER", "BAUD", 19200, file))
        ' The DEVICE section exists but has no COMPORT, so the default comes back.
        Assert.Equal("[OFFLINE]", Ini.GetVal("DEVICE", "COMPORT", "[OFFLINE]", file))
        Assert.Equal({"[SERIAL]", "COMPORT=/dev/ttyS1", "BAUD=9600", "[DEVICE]", "FE3ADDRESS=7"}, IO.File.ReadAllLines(file))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Sub About_and_message_boxes_open_centred_on_the_main_window()
        Run(Sub()
                Dim main As New frmMain With {.StartPosition = FormStartPosition.Manual, .Location = New Point(40, 30)}
                ' Compares the midpoint of the main window with that of a box, across and down.
                Dim centre = Sub(f As Form)
                                 Assert.Equal(main.Left + main.Width \ 2, f.Left + f.Width \ 2, 1)
                                 Assert.Equal(main.Top + main.Height \ 2, f.Top + f.Height \ 2, 1)
                             End Sub
                main.mnuAbout.PerformClick()
                Dim about = Global.Paracon3.My.MyProject.Forms.SplashScreen1
                Assert.True(about.Visible)
                centre(about)

                ' The box raised by saving with nothing loaded is checked for its place before OK
                ' closes it.
                Expect("Error", Sub(f)
                                    centre(f)
                                    Press("OK")(f)
                                End Sub)
                main.btnSave.PerformClick()
                Assert.Equal({"nothing to save"}, Said)
            End Sub)
    End Sub
End Class

Imports System.IO

''' <summary>Recipes (.pc3): saved from and opened into the grids, sent to the stand-in controller.</summary>
Public Class RecipeTests
    ''' <summary>
    ''' One fixed path in the temp folder, which each test writes or deletes before use.
    ''' </summary>
    Private ReadOnly File = Path.Combine(Path.GetTempPath(), "recipe.pc3")

    Sub Open(main As frmMain, ParamArray lines As String())
        IO.File.WriteAllLines(File, lines)
        ' The file dialog is modal, so the answer that types the path and presses Open is queued
        ' before the click.
        Expect("Open", Type(File, "Open"))
        main.btnOpen.PerformClick()
    End Sub

    <Fact>
    Sub A_saved_recipe_holds_device_global_and_zone_values()
        Run(Sub()
                Dim main = Connect()
                ' The write changes the device directly, and Receive copies it into the grid, so
                ' the saved P01 of zone 2 holds 250.
                main.Ask("K02P01=0250")
                main.btnReceive.PerformClick()
                IO.File.Delete(File)
                Expect("Save As", Type(File, "Save"))
                main.btnSave.PerformClick()
                ' A recipe holds the device header (type, AZ, zone count KAN, parameter count
                ' PAR). Each device parameter follows as code,name=value, and each zone parameter
                ' as Pnn,name= with one value per zone.
                Assert.Equal({"[DEVICE]", "TYP=IR20/23/30", "AZ=1346", "KAN=4", "PAR=5", "[GLOBAL]",
                              "?ENA,Enable Output=0", "?UNI,Temperature Unit=0", "?TUN,Autotune=0", "[PARAMETER]",
                              "P00,Setpoint=100,100,100,100", "P01,Heating Rate=0,250,0,0", "P02,Cooling Rate=0,0,0,0",
                              "P03,Sensor Type=2,2,2,2", "P04,Alarm Low=0,0,0,0", "P05,Alarm High=0,0,0,0"}, IO.File.ReadAllLines(File))
            End Sub)
    End Sub

    <Fact>
    Sub Differing_values_are_marked_sent_and_kept_for_exit()
        Run(Sub()
                Dim main = Connect()
                Expect("'recipe.pc3' loaded successfully.", Press("OK"))
                ' Values that differ from the device are marked yellow: zone 2 Heating Rate is 250
                ' against 0, and Enable Output is 1 against 0. Sensor Type is read-only, so its 3
                ' is not taken and the cell keeps 2.
                Open(main, "[DEVICE]", "AZ=1346", "KAN=4", "PAR=5", "[GLOBAL]", "?ENA,Enable Output=1", "[PARAMETER]",
                     "P01,Heating Rate=0,250,0,0", "P03,Sensor Type=3,3,3,3")
                Assert.Equal(Color.Yellow, main.tab_Zone(1, 1).Style.BackColor)
                Assert.Equal(Color.Yellow, main.tab_Global(0, 0).Style.BackColor)
                Assert.Equal("2", main.tab_Zone(0, 3).Value)
                Assert.True(main.btnSend.Enabled)

                Expect("Info:", Press("OK"))
                main.btnSend.PerformClick()
                ' After Send the device holds the recipe's values, the sent cells turn light gray
                ' and nothing is left to send.
                Assert.Equal("0000025000000000", main.Ask("KALP01=").response)
                Assert.Equal("0001", main.Ask("?ENA=").response)
                Assert.Equal(Color.LightGray, main.tab_Zone(1, 1).Style.BackColor)
                Assert.False(main.btnSend.Enabled)

                Expect("'recipe.pc3' loaded successfully.", Press("OK"))
                ' A recipe with fewer zones than the device, 3 against 4, is accepted. The device
                ' refuses 5000 for zone 3's Cooling Rate, so that cell turns red and Send stays
                ' on.
                Open(main, "[DEVICE]", "AZ=1346", "KAN=3", "[PARAMETER]", "P02,Cooling Rate=0,0,5000")
                Expect("Info:", Press("OK"))
                main.btnSend.PerformClick()
                Assert.Equal(Color.Red, main.tab_Zone(2, 2).Style.BackColor)
                Assert.True(main.btnSend.Enabled)
                Assert.Equal({"Please use 'SEND' function to transfer changed parameters to device.", "Parameters have been successfully set",
                              "Please use 'SEND' function to transfer changed parameters to device.", "Not all parameters were set successfully"}, Said)

                ' A refused value stays modified, so leaving asks first, and No keeps the window
                ' open.
                Expect("There are still modified parameters", Press("No"))
                main.mnuExit.PerformClick()
                Assert.False(main.IsDisposed)
                Expect("There are still modified parameters", Press("Yes"))
                main.mnuExit.PerformClick()
                Assert.True(main.IsDisposed)
            End Sub)
    End Sub

    <Fact>
    Sub Recipes_that_do_not_fit_the_device_are_refused()
        Run(Sub()
                Dim main = Connect()
                Expect("Error", Press("OK"))
                ' A file without a [DEVICE] section is not taken as a recipe. Each of the next
                ' three differs from the AZ1346 device with 4 zones and 5 parameters in one header
                ' value.
                Open(main, "P00,Setpoint=1,2,3,4")
                For Each head In {"AZ=1347", "KAN=5", "PAR=6"}
                    Expect("cannot transfer parameters", Press("OK"))
                    Open(main, "[DEVICE]", head, "[PARAMETER]", "P00,Setpoint=1,2,3,4")
                Next
                Assert.Equal({"Not a valid Paracon File",
                              "The file contains parameter for another type of device." & vbCrLf & "(File: AZ1347, Device: AZ1346)",
                              "The file contains more zones than the device has." & vbCrLf & "(File:5 Zones, Device:4 Zones)",
                              "The file contains more parameters than the device has." & vbCrLf & "(File:6 Parameters, Device:5 Parameters)"}, Said)
                ' The refused files change nothing: zone 1's setpoint stays 100 and nothing awaits
                ' sending.
                Assert.Equal("100", main.tab_Zone(0, 0).Value)
                Assert.False(main.btnSend.Enabled)
            End Sub)
    End Sub

    <Fact>
    Sub Offline_a_recipe_loads_its_driver_and_fills_the_grids()
        Run(Sub()
                Directory.CreateDirectory(Here("driver"))
                ' Offline there is no server to fetch from, so the driver is copied into the
                ' folder the program reads.
                IO.File.Copy(Here("drivers/az1346.drv"), Here("driver/az1346.drv"))
                Expect("Settings", StartOffline())
                Dim main = Launch()
                Open(main, "[DEVICE]", "AZ=1346", "KAN=2", "PAR=5", "[GLOBAL]", "?UNI,Temperature Unit=1", "[PARAMETER]",
                     "P00,Setpoint=150,160", "P03,Sensor Type=3,4")
                ' The recipe shapes the grids: KAN=2 gives 2 columns, and the driver gives 6 zone
                ' rows and 3 device rows.
                Assert.Equal({2, 6, 3}, {main.tab_Zone.ColumnCount, main.tab_Zone.Rows.Count, main.tab_Global.Rows.Count})
                Assert.Equal({"150", "160", "3", "1"}, {main.tab_Zone(0, 0).Value, main.tab_Zone(1, 0).Value, main.tab_Zone(0, 3).Value, main.tab_Global(0, 1).Value})
                ' With no device to compare against, loaded values are not marked and Send stays
                ' off.
                Assert.NotEqual(Color.Yellow, main.tab_Zone(0, 0).Style.BackColor)
                Assert.False(main.btnSend.Enabled)

                IO.File.Delete(File)
                Expect("Save As", Type(File, "Save"))
                main.btnSave.PerformClick()
                Dim saved = IO.File.ReadAllLines(File)
                ' Saving writes back the values just loaded.
                For Each line In {"AZ=1346", "?UNI,Temperature Unit=1", "P00,Setpoint=150,160", "P03,Sensor Type=3,4"}
                    Assert.Contains(line, saved)
                Next
            End Sub)
    End Sub
End Class

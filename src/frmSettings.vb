''' <summary>
''' Lets the user choose a serial port, baud rate and bus address, keeps them in the ini sections
''' SERIAL and DEVICE, and mirrors them into frmMain. Load reads the ini, fills the three combo
''' boxes and starts a one-second timer that keeps calling WatchComPorts, which refreshes the port
''' list and the status label. Start either probes the current address with "?AZ#=" or runs
''' SearchDevices, which tries addresses 1 to 30. AbortSearch is shared between the button and that
''' scan, and it can change mid-scan because DoEvents lets clicks run. SaveSettings writes the
''' combos back and expects the baud and address boxes to have a selection.
''' </summary>
Public Class frmSettings
  Dim AbortSearch As Boolean = False

  Private Sub frmSettings_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
    Dim baud() As Integer = {9600, 19200} 'define baud rates to be available
    ' The third argument is the default used when the key is missing.
    frmMain.PortName = Ini.GetVal("SERIAL", "COMPORT", "[OFFLINE]", "")
    frmMain.Baud = Ini.GetVal("SERIAL", "BAUD", 19200, "")
    frmMain.Gerät.BusAddress = Ini.GetVal("DEVICE", "FE3ADDRESS", 1, "")

    ' Fills cmb_ComPort before the check below. On this first call previousPorts is empty, so the
    ' counts always differ and the list is built.
    WatchComPorts()

    cmb_Baud.Items.Clear()
    For row As Integer = 1 To baud.Count
      cmb_Baud.Items.Add(baud(row - 1))
      ' A stored baud other than 9600 or 19200 leaves the box without a selection.
      If baud(row - 1) = frmMain.Baud Then cmb_Baud.SelectedIndex = row - 1
    Next row

    cmb_Address.Items.Clear()
    For row = 1 To 30
      cmb_Address.Items.Add("Address " & row)
    Next
    ' Addresses 1 to 30 map to indexes 0 to 29, so address 5 selects index 4.
    cmb_Address.SelectedIndex = frmMain.Gerät.BusAddress - 1

    ' A count of 2 means "[OFFLINE]" plus exactly one real port. If the stored setting was
    ' offline, that port is chosen and saved.
    If (frmMain.PortName = "[OFFLINE]" And cmb_ComPort.Items.Count = 2) Then
      cmb_ComPort.SelectedIndex = 1
      SaveSettings()
    End If
    ' Index 0 is always "[OFFLINE]", so any higher index means online.
    SetOnline(cmb_ComPort.SelectedIndex > 0)

    MonitorDeviceChanges()

  End Sub

  Public Sub ListSerialPortNames(pn As List(Of String))
    Dim row As Integer
    cmb_ComPort.Items.Clear()
    If pn.Count = 0 Then
      cmb_ComPort.SelectedIndex = 0
      Return
    End If

    For row = 1 To pn.Count
      cmb_ComPort.Items.Add(pn(row - 1))
      ' If the stored name is not in the list, nothing stays selected, and SaveSettings then falls
      ' back to index 0.
      If (pn(row - 1) = frmMain.PortName) Then cmb_ComPort.SelectedIndex = row - 1
    Next
  End Sub

  Public Delegate Sub SetText(ByVal [text] As String)
  Private Sub SetLabelText(ByVal text As String)
    If Me.lbl_ComPorts.InvokeRequired Then
      Me.lbl_ComPorts.Invoke(New SetText(AddressOf SetLabelText), [text])
    Else
      Me.lbl_ComPorts.Text = text
    End If
  End Sub

  Private WithEvents ComChecker As Windows.Forms.Timer

  Private Sub MonitorDeviceChanges()
    ' Create a new instance of the Timer class; the one of an earlier load is released.
    If Me.ComChecker IsNot Nothing Then Me.ComChecker.Dispose()
    Me.ComChecker = New Windows.Forms.Timer()

    ' Set the Interval to 1000 milliseconds (1 second). 
    Me.ComChecker.Interval = 1000

    ' Add an event handler for the Tick event.
    AddHandler Me.ComChecker.Tick, _
    Sub(a, e) WatchComPorts()

    ' Start the timer.
    Me.ComChecker.Start()

  End Sub

  Public Sub WatchComPorts()
    ' Static keeps the last snapshot from one timer tick to the next.
    Static previousPorts As New List(Of String)
    Dim currentPorts As New List(Of String)
    Dim cp() As String = IO.Ports.SerialPort.GetPortNames()

    ' Putting this entry first keeps index 0 as offline for every other method.
    currentPorts.Add("[OFFLINE]")
    For i As Integer = 1 To cp.Length
      currentPorts.Add(cp(i - 1))
    Next

    ' With no real port the label says so, and the list is still reset to "[OFFLINE]" alone.
    If (cp.Length = 0) Then
      SetLabelText("no serial COM-Port found.")
    ElseIf (currentPorts.Count <> previousPorts.Count) Then
      ' A difference of one names the single port: [OFFLINE, COM3] followed by [OFFLINE, COM3,
      ' COM5] shows "inserted: COM5".
      If Math.Abs(currentPorts.Count - previousPorts.Count) = 1 Then
        If currentPorts.Count > previousPorts.Count Then
          For index As Integer = 1 To currentPorts.Count
            If Not previousPorts.Contains(currentPorts(index - 1)) Then
              SetLabelText("inserted: " & currentPorts(index - 1))
              Exit For
            End If
          Next
        Else
          For index As Integer = 1 To previousPorts.Count
            If Not currentPorts.Contains(previousPorts(index - 1)) Then
              SetLabelText("removed:" & previousPorts(index - 1))
              Exit For
            End If
          Next
        End If
      Else
        ' Larger jumps list every name except index 0. For example, with COM3 and COM5 present the
        ' label reads "found: COM3, COM5".
        Dim s As String = "found: "
        If currentPorts.Count = 0 Then
          s += "nothing"
        Else
          For index As Integer = 1 To currentPorts.Count
            If index > 1 Then
              s += currentPorts(index - 1)
              If index < currentPorts.Count Then
                s += ", "
              End If
            End If
          Next
        End If
        SetLabelText(s)
      End If
    Else
      Exit Sub
    End If
    ' The snapshot is updated only after a change was reported.
    previousPorts = currentPorts
    ListSerialPortNames(currentPorts)
  End Sub

  Private Sub btnStart_Click(sender As System.Object, e As System.EventArgs) Handles btnStart.Click
    If btnStart.Text = "Abort" Then
      AbortSearch = True
    Else
      ' When online, a valid reply at the current address is enough to close the form. Otherwise a
      ' scan is offered. When offline, the form simply hides.
      If frmMain.Online Then
        Dim a = frmMain.Ask("?AZ#=")
        If a.retcode = frmMain.eRetCode.OK Then
          frmMain.Online = True
          Me.Hide()
          Exit Sub
        Else
          If SearchDevices() Then Me.Hide()
        End If
      Else
        Me.Hide()
      End If
    End If


  End Sub

  Public Function SearchDevices() As Boolean
    Dim txt1 = "Device address " & frmMain.Gerät.BusAddress & " not found"
    Dim txt2 = "Do you want to scan for devices ?"
    Dim symbol As MessageBoxIcon = MessageBoxIcon.Question
    Dim resp As frmMain.answer
    Dim row As Integer
    Dim address = frmMain.Gerät.BusAddress
    ' Cleared here so an earlier abort cannot end this scan.
    AbortSearch = False
    Do
      If (frmMain.MyMessageBox(txt2, txt1, MessageBoxButtons.YesNo, symbol, MessageBoxDefaultButton.Button2) = DialogResult.Yes) Then

        btnStart.Text = "Abort"
        cmb_ComPort.Enabled = False
        cmb_Baud.Enabled = False
        cmb_Address.Enabled = False


        ' DoEvents lets an Abort click set AbortSearch, which is checked after each address.
        For row = 1 To 30
          cmb_Address.SelectedIndex = row - 1
          Application.DoEvents()
          Threading.Thread.Sleep(10) 'needed for visual display of progress
          frmMain.Gerät.BusAddress = row
          resp = frmMain.Ask("?AZ#=")
          ' The first address that answers OK is kept and saved. Leaving with row at 30 or less
          ' makes the loop condition false.
          If resp.retcode = frmMain.eRetCode.OK Then
            cmb_Address.SelectedIndex = row - 1
            SaveSettings()
            frmMain.MyMessageBox("Address " & row & " found.", "AZ" & Val(resp.response), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button2)
            Exit For
          End If
          If AbortSearch Then Exit For
        Next

        ' These texts are used only if the loop asks again.
        txt1 = "no devices found."
        txt2 = "Please check serial connection and/or Baudrate." & vbCrLf & "Do you want to repeat the scan for devices ?"
        symbol = MessageBoxIcon.Exclamation
      Else
        AbortSearch = True
        Exit Do
      End If
    Loop While row > 30 And Not AbortSearch

    btnStart.Text = "Start"
    cmb_ComPort.Enabled = True
    cmb_Baud.Enabled = True
    cmb_Address.Enabled = True
    If AbortSearch Then                 'nothing found: the address set before the scan stays
      frmMain.Gerät.BusAddress = address
      cmb_Address.SelectedIndex = address - 1
    End If
    ' True only when a device answered.
    Return Not AbortSearch
  End Function

  Private Sub ComboBox_DropDownClosed(sender As System.Object, e As System.EventArgs) Handles cmb_ComPort.DropDownClosed, cmb_Address.DropDownClosed, cmb_Baud.DropDownClosed
    ' Only the port box changes the online state. The baud and address boxes just get saved.
    If sender.name = cmb_ComPort.Name Then SetOnline(sender.selectedindex > 0)
    SaveSettings()
  End Sub

  Public Sub SetOnline(online As Boolean)
    frmMain.Online = online
    cmb_Baud.Visible = online
    cmb_Address.Visible = online
    Label2.Visible = online
    Label4.Visible = online
  End Sub

  Public Sub SaveSettings()
    ' With no port selected, index 0 ("[OFFLINE]") is used.
    If cmb_ComPort.SelectedIndex < 0 Then cmb_ComPort.SelectedIndex = 0
    frmMain.PortName = cmb_ComPort.SelectedItem.ToString
    Ini.SetVal("SERIAL", "COMPORT", frmMain.PortName, "")

    frmMain.Baud = CInt(cmb_Baud.SelectedItem.ToString)
    Ini.SetVal("SERIAL", "BAUD", frmMain.Baud, "")

    frmMain.Gerät.BusAddress = cmb_Address.SelectedIndex + 1
    Ini.SetVal("DEVICE", "FE3ADDRESS", frmMain.Gerät.BusAddress, "")

  End Sub

  Private Sub frmSettings_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
    ' A zone count of 0 is treated as no device, so the form switches offline before saving.
    If frmMain.Gerät.ZonCnt = 0 Then
      frmMain.MyMessageBox("Paracon is offline now", "No device found.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
      SetOnline(False)
    End If
    SaveSettings()
  End Sub


End Class

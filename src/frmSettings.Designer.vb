<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
  Inherits System.Windows.Forms.Form

  'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Wird vom Windows Form-Designer benötigt.
  Private components As System.ComponentModel.IContainer

  'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
  'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
  'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    lbl_ComPorts = New Label()
    cmb_ComPort = New ComboBox()
    Label1 = New Label()
    Label2 = New Label()
    cmb_Baud = New ComboBox()
    btnStart = New Button()
    Label4 = New Label()
    cmb_Address = New ComboBox()
    SuspendLayout()
    ' 
    ' lbl_ComPorts
    ' 
    lbl_ComPorts.AutoSize = True
    lbl_ComPorts.Font = New Font("Segoe UI", 8.25F, FontStyle.Regular, GraphicsUnit.Point)
    lbl_ComPorts.ForeColor = SystemColors.ControlDarkDark
    lbl_ComPorts.Location = New Point(23, 143)
    lbl_ComPorts.Name = "lbl_ComPorts"
    lbl_ComPorts.Size = New Size(102, 13)
    lbl_ComPorts.TabIndex = 25
    lbl_ComPorts.Text = "(Verfügbar sind: - )"
    ' 
    ' cmb_ComPort
    ' 
    cmb_ComPort.DropDownStyle = ComboBoxStyle.DropDownList
    cmb_ComPort.FormattingEnabled = True
    cmb_ComPort.Location = New Point(118, 12)
    cmb_ComPort.Name = "cmb_ComPort"
    cmb_ComPort.Size = New Size(124, 23)
    cmb_ComPort.TabIndex = 26
    ' 
    ' Label1
    ' 
    Label1.AutoSize = True
    Label1.Location = New Point(23, 15)
    Label1.Name = "Label1"
    Label1.Size = New Size(62, 15)
    Label1.TabIndex = 27
    Label1.Text = "COM-Port"
    ' 
    ' Label2
    ' 
    Label2.AutoSize = True
    Label2.Location = New Point(23, 44)
    Label2.Name = "Label2"
    Label2.Size = New Size(54, 15)
    Label2.TabIndex = 29
    Label2.Text = "Baudrate"
    ' 
    ' cmb_Baud
    ' 
    cmb_Baud.DropDownStyle = ComboBoxStyle.DropDownList
    cmb_Baud.FormattingEnabled = True
    cmb_Baud.Location = New Point(118, 41)
    cmb_Baud.Name = "cmb_Baud"
    cmb_Baud.Size = New Size(124, 23)
    cmb_Baud.TabIndex = 28
    ' 
    ' btnStart
    ' 
    btnStart.Location = New Point(118, 103)
    btnStart.Name = "btnStart"
    btnStart.Size = New Size(124, 25)
    btnStart.TabIndex = 32
    btnStart.Text = "Start"
    btnStart.UseVisualStyleBackColor = True
    ' 
    ' Label4
    ' 
    Label4.AutoSize = True
    Label4.Location = New Point(23, 74)
    Label4.Name = "Label4"
    Label4.Size = New Size(87, 15)
    Label4.TabIndex = 34
    Label4.Text = "Device Address"
    ' 
    ' cmb_Address
    ' 
    cmb_Address.DropDownStyle = ComboBoxStyle.DropDownList
    cmb_Address.FormattingEnabled = True
    cmb_Address.Location = New Point(118, 71)
    cmb_Address.Name = "cmb_Address"
    cmb_Address.Size = New Size(124, 23)
    cmb_Address.TabIndex = 33
    ' 
    ' frmSettings
    ' 
    AutoScaleDimensions = New SizeF(7F, 15F)
    AutoScaleMode = AutoScaleMode.Font
    ClientSize = New Size(260, 166)
    Controls.Add(Label4)
    Controls.Add(cmb_Address)
    Controls.Add(btnStart)
    Controls.Add(Label2)
    Controls.Add(cmb_Baud)
    Controls.Add(Label1)
    Controls.Add(cmb_ComPort)
    Controls.Add(lbl_ComPorts)
    FormBorderStyle = FormBorderStyle.FixedToolWindow
    Name = "frmSettings"
    StartPosition = FormStartPosition.CenterParent
    Text = "Settings"
    ResumeLayout(False)
    PerformLayout()
  End Sub


  Friend WithEvents lbl_ComPorts As System.Windows.Forms.Label
  Friend WithEvents cmb_ComPort As System.Windows.Forms.ComboBox
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents cmb_Baud As System.Windows.Forms.ComboBox
  Friend WithEvents btnStart As System.Windows.Forms.Button
  Friend WithEvents Label4 As Label
  Friend WithEvents cmb_Address As ComboBox
End Class

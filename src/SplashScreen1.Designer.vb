<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SplashScreen1
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblTitle = New Label()
        lblVersion = New Label()
        SuspendLayout()
        ' 
        ' lblTitle
        ' 
        lblTitle.Font = New Font("Segoe UI", 20.25F, FontStyle.Bold, GraphicsUnit.Point)
        lblTitle.Location = New Point(12, 30)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(336, 45)
        lblTitle.TabIndex = 0
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lblVersion
        ' 
        lblVersion.Location = New Point(12, 90)
        lblVersion.Name = "lblVersion"
        lblVersion.Size = New Size(336, 23)
        lblVersion.TabIndex = 1
        lblVersion.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' SplashScreen1
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(360, 150)
        Controls.Add(lblVersion)
        Controls.Add(lblTitle)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Name = "SplashScreen1"
        ShowInTaskbar = False
        Text = "About"
        ResumeLayout(False)
    End Sub

    Friend WithEvents lblTitle As Label
    Friend WithEvents lblVersion As Label
End Class

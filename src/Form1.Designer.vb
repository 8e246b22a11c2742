<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        cboAudioDevice = New ComboBox()
        Label9 = New Label()
        Label8 = New Label()
        TrkVolume = New TrackBar()
        Label1 = New Label()
        TimerConnection = New Timer(components)
        TimerSpeach = New Timer(components)
        Button1 = New Button()
        CType(TrkVolume, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' cboAudioDevice
        ' 
        cboAudioDevice.FormattingEnabled = True
        cboAudioDevice.Location = New Point(110, 17)
        cboAudioDevice.Name = "cboAudioDevice"
        cboAudioDevice.Size = New Size(350, 23)
        cboAudioDevice.TabIndex = 0
        ' 
        ' Label9
        ' 
        Label9.AutoSize = True
        Label9.Location = New Point(12, 20)
        Label9.Name = "Label9"
        Label9.Size = New Size(81, 15)
        Label9.TabIndex = 1
        Label9.Text = "Sound device:"
        ' 
        ' Label8
        ' 
        Label8.AutoSize = True
        Label8.Location = New Point(12, 61)
        Label8.Name = "Label8"
        Label8.Size = New Size(50, 15)
        Label8.TabIndex = 2
        Label8.Text = "Volume:"
        ' 
        ' TrkVolume
        ' 
        TrkVolume.Location = New Point(110, 55)
        TrkVolume.Name = "TrkVolume"
        TrkVolume.Size = New Size(350, 45)
        TrkVolume.TabIndex = 3
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(17, 102)
        Label1.Name = "Label1"
        Label1.Size = New Size(122, 15)
        Label1.TabIndex = 4
        Label1.Text = "FSUIPC: disconnected"
        ' 
        ' TimerConnection
        ' 
        TimerConnection.Enabled = True
        TimerConnection.Interval = 1000
        ' 
        ' Button1
        ' 
        Button1.Location = New Point(360, 96)
        Button1.Name = "Button1"
        Button1.Size = New Size(100, 26)
        Button1.TabIndex = 5
        Button1.Text = "Sound test"
        Button1.UseVisualStyleBackColor = True
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(478, 139)
        Controls.Add(Button1)
        Controls.Add(Label1)
        Controls.Add(TrkVolume)
        Controls.Add(Label8)
        Controls.Add(Label9)
        Controls.Add(cboAudioDevice)
        Name = "Form1"
        Text = "Cabin Speech"
        CType(TrkVolume, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents cboAudioDevice As ComboBox
    Friend WithEvents Label9 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents TrkVolume As TrackBar
    Friend WithEvents Label1 As Label
    Friend WithEvents TimerConnection As Timer
    Friend WithEvents TimerSpeach As Timer
    Friend WithEvents Button1 As Button
End Class

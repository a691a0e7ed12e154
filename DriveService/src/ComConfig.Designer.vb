<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ComConfig
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.GB_Serial = New System.Windows.Forms.GroupBox
        Me.Btn_RefreshRS232 = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.CboSelectComSpeed = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.CboSelectComPort = New System.Windows.Forms.ComboBox
        Me.Btn_StartStopCOM = New System.Windows.Forms.Button
        Me.GB_CommunicationType = New System.Windows.Forms.GroupBox
        Me.Opt_Ethercat = New System.Windows.Forms.RadioButton
        Me.Opt_CanIxxat = New System.Windows.Forms.RadioButton
        Me.Opt_Serial = New System.Windows.Forms.RadioButton
        Me.GB_CanIXXAT = New System.Windows.Forms.GroupBox
        Me.Btn_RefreshIXXAT = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.CboSelectIXXATSpeed = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.CboSelectIXXATInterface = New System.Windows.Forms.ComboBox
        Me.Btn_Close = New System.Windows.Forms.Button
        Me.GB_Ethercat = New System.Windows.Forms.GroupBox
        Me.CboSelectEthercatType = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Btn_RefreshEthercat = New System.Windows.Forms.Button
        Me.Label7 = New System.Windows.Forms.Label
        Me.CboSelectEthercatInterface = New System.Windows.Forms.ComboBox
        Me.ttEcType = New System.Windows.Forms.ToolTip(Me.components)
        Me.GB_Serial.SuspendLayout()
        Me.GB_CommunicationType.SuspendLayout()
        Me.GB_CanIXXAT.SuspendLayout()
        Me.GB_Ethercat.SuspendLayout()
        Me.SuspendLayout()
        '
        'GB_Serial
        '
        Me.GB_Serial.BackColor = System.Drawing.SystemColors.Control
        Me.GB_Serial.Controls.Add(Me.Btn_RefreshRS232)
        Me.GB_Serial.Controls.Add(Me.Label3)
        Me.GB_Serial.Controls.Add(Me.CboSelectComSpeed)
        Me.GB_Serial.Controls.Add(Me.Label1)
        Me.GB_Serial.Controls.Add(Me.CboSelectComPort)
        Me.GB_Serial.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GB_Serial.ForeColor = System.Drawing.Color.Blue
        Me.GB_Serial.Location = New System.Drawing.Point(12, 102)
        Me.GB_Serial.Name = "GB_Serial"
        Me.GB_Serial.Size = New System.Drawing.Size(278, 130)
        Me.GB_Serial.TabIndex = 101
        Me.GB_Serial.TabStop = False
        Me.GB_Serial.Text = "Serial communication"
        '
        'Btn_RefreshRS232
        '
        Me.Btn_RefreshRS232.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_RefreshRS232.ForeColor = System.Drawing.Color.Black
        Me.Btn_RefreshRS232.Location = New System.Drawing.Point(87, 98)
        Me.Btn_RefreshRS232.Name = "Btn_RefreshRS232"
        Me.Btn_RefreshRS232.Size = New System.Drawing.Size(95, 25)
        Me.Btn_RefreshRS232.TabIndex = 107
        Me.Btn_RefreshRS232.Text = "Refresh"
        Me.Btn_RefreshRS232.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(15, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(66, 13)
        Me.Label3.TabIndex = 106
        Me.Label3.Text = "COM speed:"
        '
        'CboSelectComSpeed
        '
        Me.CboSelectComSpeed.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CboSelectComSpeed.FormattingEnabled = True
        Me.CboSelectComSpeed.Location = New System.Drawing.Point(87, 61)
        Me.CboSelectComSpeed.Name = "CboSelectComSpeed"
        Me.CboSelectComSpeed.Size = New System.Drawing.Size(95, 21)
        Me.CboSelectComSpeed.TabIndex = 105
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(15, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 13)
        Me.Label1.TabIndex = 101
        Me.Label1.Text = "COM port:"
        '
        'CboSelectComPort
        '
        Me.CboSelectComPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CboSelectComPort.FormattingEnabled = True
        Me.CboSelectComPort.Location = New System.Drawing.Point(87, 31)
        Me.CboSelectComPort.Name = "CboSelectComPort"
        Me.CboSelectComPort.Size = New System.Drawing.Size(95, 21)
        Me.CboSelectComPort.TabIndex = 100
        '
        'Btn_StartStopCOM
        '
        Me.Btn_StartStopCOM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_StartStopCOM.ForeColor = System.Drawing.Color.Black
        Me.Btn_StartStopCOM.Location = New System.Drawing.Point(12, 246)
        Me.Btn_StartStopCOM.Name = "Btn_StartStopCOM"
        Me.Btn_StartStopCOM.Size = New System.Drawing.Size(134, 35)
        Me.Btn_StartStopCOM.TabIndex = 105
        Me.Btn_StartStopCOM.Text = "Start the peripheral"
        Me.Btn_StartStopCOM.UseVisualStyleBackColor = True
        '
        'GB_CommunicationType
        '
        Me.GB_CommunicationType.BackColor = System.Drawing.SystemColors.Control
        Me.GB_CommunicationType.Controls.Add(Me.Opt_Ethercat)
        Me.GB_CommunicationType.Controls.Add(Me.Opt_CanIxxat)
        Me.GB_CommunicationType.Controls.Add(Me.Opt_Serial)
        Me.GB_CommunicationType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GB_CommunicationType.ForeColor = System.Drawing.Color.Blue
        Me.GB_CommunicationType.Location = New System.Drawing.Point(12, 12)
        Me.GB_CommunicationType.Name = "GB_CommunicationType"
        Me.GB_CommunicationType.Size = New System.Drawing.Size(278, 84)
        Me.GB_CommunicationType.TabIndex = 106
        Me.GB_CommunicationType.TabStop = False
        Me.GB_CommunicationType.Text = "Communication type"
        '
        'Opt_Ethercat
        '
        Me.Opt_Ethercat.AutoSize = True
        Me.Opt_Ethercat.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Opt_Ethercat.ForeColor = System.Drawing.Color.Black
        Me.Opt_Ethercat.Location = New System.Drawing.Point(13, 61)
        Me.Opt_Ethercat.Name = "Opt_Ethercat"
        Me.Opt_Ethercat.Size = New System.Drawing.Size(66, 17)
        Me.Opt_Ethercat.TabIndex = 113
        Me.Opt_Ethercat.Text = "EtherCat"
        Me.Opt_Ethercat.UseVisualStyleBackColor = True
        '
        'Opt_CanIxxat
        '
        Me.Opt_CanIxxat.AutoSize = True
        Me.Opt_CanIxxat.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Opt_CanIxxat.ForeColor = System.Drawing.Color.Black
        Me.Opt_CanIxxat.Location = New System.Drawing.Point(13, 42)
        Me.Opt_CanIxxat.Name = "Opt_CanIxxat"
        Me.Opt_CanIxxat.Size = New System.Drawing.Size(182, 17)
        Me.Opt_CanIxxat.TabIndex = 1
        Me.Opt_CanIxxat.Text = "CANopen bus (IXXAT cards only)"
        Me.Opt_CanIxxat.UseVisualStyleBackColor = True
        '
        'Opt_Serial
        '
        Me.Opt_Serial.AutoSize = True
        Me.Opt_Serial.Checked = True
        Me.Opt_Serial.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Opt_Serial.ForeColor = System.Drawing.Color.Black
        Me.Opt_Serial.Location = New System.Drawing.Point(13, 23)
        Me.Opt_Serial.Name = "Opt_Serial"
        Me.Opt_Serial.Size = New System.Drawing.Size(71, 17)
        Me.Opt_Serial.TabIndex = 0
        Me.Opt_Serial.TabStop = True
        Me.Opt_Serial.Text = "Serial bus"
        Me.Opt_Serial.UseVisualStyleBackColor = True
        '
        'GB_CanIXXAT
        '
        Me.GB_CanIXXAT.BackColor = System.Drawing.SystemColors.Control
        Me.GB_CanIXXAT.Controls.Add(Me.Btn_RefreshIXXAT)
        Me.GB_CanIXXAT.Controls.Add(Me.Label2)
        Me.GB_CanIXXAT.Controls.Add(Me.CboSelectIXXATSpeed)
        Me.GB_CanIXXAT.Controls.Add(Me.Label4)
        Me.GB_CanIXXAT.Controls.Add(Me.CboSelectIXXATInterface)
        Me.GB_CanIXXAT.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GB_CanIXXAT.ForeColor = System.Drawing.Color.Blue
        Me.GB_CanIXXAT.Location = New System.Drawing.Point(12, 102)
        Me.GB_CanIXXAT.Name = "GB_CanIXXAT"
        Me.GB_CanIXXAT.Size = New System.Drawing.Size(278, 130)
        Me.GB_CanIXXAT.TabIndex = 108
        Me.GB_CanIXXAT.TabStop = False
        Me.GB_CanIXXAT.Text = "CANopen communication"
        '
        'Btn_RefreshIXXAT
        '
        Me.Btn_RefreshIXXAT.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_RefreshIXXAT.ForeColor = System.Drawing.Color.Black
        Me.Btn_RefreshIXXAT.Location = New System.Drawing.Point(87, 98)
        Me.Btn_RefreshIXXAT.Name = "Btn_RefreshIXXAT"
        Me.Btn_RefreshIXXAT.Size = New System.Drawing.Size(95, 25)
        Me.Btn_RefreshIXXAT.TabIndex = 108
        Me.Btn_RefreshIXXAT.Text = "Refresh"
        Me.Btn_RefreshIXXAT.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(6, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(78, 13)
        Me.Label2.TabIndex = 106
        Me.Label2.Text = "Speed (kBit/s):"
        '
        'CboSelectIXXATSpeed
        '
        Me.CboSelectIXXATSpeed.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CboSelectIXXATSpeed.FormattingEnabled = True
        Me.CboSelectIXXATSpeed.Location = New System.Drawing.Point(97, 61)
        Me.CboSelectIXXATSpeed.Name = "CboSelectIXXATSpeed"
        Me.CboSelectIXXATSpeed.Size = New System.Drawing.Size(175, 21)
        Me.CboSelectIXXATSpeed.TabIndex = 105
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(6, 34)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(85, 13)
        Me.Label4.TabIndex = 101
        Me.Label4.Text = "IXXAT interface:"
        '
        'CboSelectIXXATInterface
        '
        Me.CboSelectIXXATInterface.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CboSelectIXXATInterface.FormattingEnabled = True
        Me.CboSelectIXXATInterface.Location = New System.Drawing.Point(97, 31)
        Me.CboSelectIXXATInterface.Name = "CboSelectIXXATInterface"
        Me.CboSelectIXXATInterface.Size = New System.Drawing.Size(175, 21)
        Me.CboSelectIXXATInterface.TabIndex = 100
        '
        'Btn_Close
        '
        Me.Btn_Close.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_Close.ForeColor = System.Drawing.Color.Black
        Me.Btn_Close.Location = New System.Drawing.Point(152, 246)
        Me.Btn_Close.Name = "Btn_Close"
        Me.Btn_Close.Size = New System.Drawing.Size(138, 35)
        Me.Btn_Close.TabIndex = 109
        Me.Btn_Close.Text = "Close"
        Me.Btn_Close.UseVisualStyleBackColor = True
        '
        'GB_Ethercat
        '
        Me.GB_Ethercat.BackColor = System.Drawing.SystemColors.Control
        Me.GB_Ethercat.Controls.Add(Me.CboSelectEthercatType)
        Me.GB_Ethercat.Controls.Add(Me.Label5)
        Me.GB_Ethercat.Controls.Add(Me.Btn_RefreshEthercat)
        Me.GB_Ethercat.Controls.Add(Me.Label7)
        Me.GB_Ethercat.Controls.Add(Me.CboSelectEthercatInterface)
        Me.GB_Ethercat.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GB_Ethercat.ForeColor = System.Drawing.Color.Blue
        Me.GB_Ethercat.Location = New System.Drawing.Point(12, 102)
        Me.GB_Ethercat.Name = "GB_Ethercat"
        Me.GB_Ethercat.Size = New System.Drawing.Size(278, 130)
        Me.GB_Ethercat.TabIndex = 109
        Me.GB_Ethercat.TabStop = False
        Me.GB_Ethercat.Text = "EtherCat communication"
        '
        'CboSelectEthercatType
        '
        Me.CboSelectEthercatType.BackColor = System.Drawing.SystemColors.Window
        Me.CboSelectEthercatType.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.CboSelectEthercatType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CboSelectEthercatType.FormattingEnabled = True
        Me.CboSelectEthercatType.Location = New System.Drawing.Point(106, 61)
        Me.CboSelectEthercatType.Name = "CboSelectEthercatType"
        Me.CboSelectEthercatType.Size = New System.Drawing.Size(166, 21)
        Me.CboSelectEthercatType.TabIndex = 110
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(6, 64)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(77, 13)
        Me.Label5.TabIndex = 109
        Me.Label5.Text = "Connec. Type:"
        '
        'Btn_RefreshEthercat
        '
        Me.Btn_RefreshEthercat.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_RefreshEthercat.ForeColor = System.Drawing.Color.Black
        Me.Btn_RefreshEthercat.Location = New System.Drawing.Point(87, 98)
        Me.Btn_RefreshEthercat.Name = "Btn_RefreshEthercat"
        Me.Btn_RefreshEthercat.Size = New System.Drawing.Size(95, 25)
        Me.Btn_RefreshEthercat.TabIndex = 108
        Me.Btn_RefreshEthercat.Text = "Refresh"
        Me.Btn_RefreshEthercat.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(6, 34)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(94, 13)
        Me.Label7.TabIndex = 101
        Me.Label7.Text = "Network interface:"
        '
        'CboSelectEthercatInterface
        '
        Me.CboSelectEthercatInterface.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CboSelectEthercatInterface.FormattingEnabled = True
        Me.CboSelectEthercatInterface.Location = New System.Drawing.Point(106, 31)
        Me.CboSelectEthercatInterface.Name = "CboSelectEthercatInterface"
        Me.CboSelectEthercatInterface.Size = New System.Drawing.Size(166, 21)
        Me.CboSelectEthercatInterface.TabIndex = 100
        '
        'ComConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange
        Me.ClientSize = New System.Drawing.Size(303, 293)
        Me.Controls.Add(Me.GB_Ethercat)
        Me.Controls.Add(Me.Btn_Close)
        Me.Controls.Add(Me.GB_CanIXXAT)
        Me.Controls.Add(Me.GB_CommunicationType)
        Me.Controls.Add(Me.Btn_StartStopCOM)
        Me.Controls.Add(Me.GB_Serial)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ComConfig"
        Me.Padding = New System.Windows.Forms.Padding(9)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Communication configuration"
        Me.TopMost = True
        Me.GB_Serial.ResumeLayout(False)
        Me.GB_Serial.PerformLayout()
        Me.GB_CommunicationType.ResumeLayout(False)
        Me.GB_CommunicationType.PerformLayout()
        Me.GB_CanIXXAT.ResumeLayout(False)
        Me.GB_CanIXXAT.PerformLayout()
        Me.GB_Ethercat.ResumeLayout(False)
        Me.GB_Ethercat.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents GB_Serial As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CboSelectComSpeed As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CboSelectComPort As System.Windows.Forms.ComboBox
    Friend WithEvents Btn_StartStopCOM As System.Windows.Forms.Button
    Public WithEvents GB_CommunicationType As System.Windows.Forms.GroupBox
    Friend WithEvents Opt_CanIxxat As System.Windows.Forms.RadioButton
    Friend WithEvents Opt_Serial As System.Windows.Forms.RadioButton
    Friend WithEvents Btn_RefreshRS232 As System.Windows.Forms.Button
    Public WithEvents GB_CanIXXAT As System.Windows.Forms.GroupBox
    Friend WithEvents Btn_RefreshIXXAT As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CboSelectIXXATSpeed As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents CboSelectIXXATInterface As System.Windows.Forms.ComboBox
    Friend WithEvents Btn_Close As System.Windows.Forms.Button
    Friend WithEvents Opt_Ethercat As System.Windows.Forms.RadioButton
    Public WithEvents GB_Ethercat As System.Windows.Forms.GroupBox
    Friend WithEvents Btn_RefreshEthercat As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents CboSelectEthercatInterface As System.Windows.Forms.ComboBox
    Friend WithEvents CboSelectEthercatType As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ttEcType As ToolTip
End Class

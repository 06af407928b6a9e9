<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QUARENO_Util_Form
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblInfo1 = New System.Windows.Forms.Label()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.tmrUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblTime = New System.Windows.Forms.Label()
        Me.lblHasPowerData = New System.Windows.Forms.Label()
        Me.lblDynDataUpdateTimeData = New System.Windows.Forms.Label()
        Me.lblHasPowerLabel = New System.Windows.Forms.Label()
        Me.lblIsReadyLabel = New System.Windows.Forms.Label()
        Me.lblIsReadyData = New System.Windows.Forms.Label()
        Me.lstMessages = New System.Windows.Forms.ListBox()
        Me.lblComPortLabel = New System.Windows.Forms.Label()
        Me.lblComPortData = New System.Windows.Forms.Label()
        Me.btnZeroSpeed = New System.Windows.Forms.Button()
        Me.btnZeroTorque = New System.Windows.Forms.Button()
        Me.btnZeroWeight = New System.Windows.Forms.Button()
        Me.lblTargetWeightLabel = New System.Windows.Forms.Label()
        Me.txtTargetWeightData = New System.Windows.Forms.TextBox()
        Me.btnSpanWeight = New System.Windows.Forms.Button()
        Me.tmrProcess = New System.Windows.Forms.Timer(Me.components)
        Me.lblLiftLabel = New System.Windows.Forms.Label()
        Me.lblLiftData = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblWeightData = New System.Windows.Forms.Label()
        Me.lblWeightLabel = New System.Windows.Forms.Label()
        Me.lblTorqueData = New System.Windows.Forms.Label()
        Me.lblTorqueLabel = New System.Windows.Forms.Label()
        Me.lblSpeedData = New System.Windows.Forms.Label()
        Me.lblSpeedLabel = New System.Windows.Forms.Label()
        Me.btnLiftUp = New System.Windows.Forms.Button()
        Me.btnLiftDown = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblInfo1
        '
        Me.lblInfo1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfo1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblInfo1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInfo1.Location = New System.Drawing.Point(12, 38)
        Me.lblInfo1.Name = "lblInfo1"
        Me.lblInfo1.Size = New System.Drawing.Size(520, 25)
        Me.lblInfo1.TabIndex = 0
        Me.lblInfo1.Text = "Information"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(292, 331)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(80, 28)
        Me.btnExit.TabIndex = 0
        Me.btnExit.Text = "&Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'tmrUpdate
        '
        Me.tmrUpdate.Interval = 200
        '
        'lblDate
        '
        Me.lblDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDate.Location = New System.Drawing.Point(12, 9)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(110, 23)
        Me.lblDate.TabIndex = 0
        Me.lblDate.Text = "DD-MMM-YYYY"
        '
        'lblTime
        '
        Me.lblTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTime.Location = New System.Drawing.Point(422, 9)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(110, 23)
        Me.lblTime.TabIndex = 0
        Me.lblTime.Text = "HH:MM:SS"
        Me.lblTime.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblHasPowerData
        '
        Me.lblHasPowerData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblHasPowerData.Location = New System.Drawing.Point(78, 173)
        Me.lblHasPowerData.Name = "lblHasPowerData"
        Me.lblHasPowerData.Size = New System.Drawing.Size(40, 16)
        Me.lblHasPowerData.TabIndex = 0
        Me.lblHasPowerData.Text = "False"
        Me.lblHasPowerData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDynDataUpdateTimeData
        '
        Me.lblDynDataUpdateTimeData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDynDataUpdateTimeData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDynDataUpdateTimeData.Location = New System.Drawing.Point(12, 147)
        Me.lblDynDataUpdateTimeData.Name = "lblDynDataUpdateTimeData"
        Me.lblDynDataUpdateTimeData.Size = New System.Drawing.Size(520, 15)
        Me.lblDynDataUpdateTimeData.TabIndex = 0
        Me.lblDynDataUpdateTimeData.Text = "Last Update Time"
        Me.lblDynDataUpdateTimeData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblHasPowerLabel
        '
        Me.lblHasPowerLabel.Location = New System.Drawing.Point(12, 173)
        Me.lblHasPowerLabel.Name = "lblHasPowerLabel"
        Me.lblHasPowerLabel.Size = New System.Drawing.Size(66, 16)
        Me.lblHasPowerLabel.TabIndex = 0
        Me.lblHasPowerLabel.Text = "Has Power"
        Me.lblHasPowerLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblIsReadyLabel
        '
        Me.lblIsReadyLabel.Location = New System.Drawing.Point(135, 173)
        Me.lblIsReadyLabel.Name = "lblIsReadyLabel"
        Me.lblIsReadyLabel.Size = New System.Drawing.Size(56, 16)
        Me.lblIsReadyLabel.TabIndex = 0
        Me.lblIsReadyLabel.Text = "Is Ready"
        Me.lblIsReadyLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblIsReadyData
        '
        Me.lblIsReadyData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblIsReadyData.Location = New System.Drawing.Point(192, 173)
        Me.lblIsReadyData.Name = "lblIsReadyData"
        Me.lblIsReadyData.Size = New System.Drawing.Size(40, 16)
        Me.lblIsReadyData.TabIndex = 0
        Me.lblIsReadyData.Text = "False"
        Me.lblIsReadyData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lstMessages
        '
        Me.lstMessages.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstMessages.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstMessages.FormattingEnabled = True
        Me.lstMessages.Location = New System.Drawing.Point(12, 68)
        Me.lstMessages.Name = "lstMessages"
        Me.lstMessages.Size = New System.Drawing.Size(520, 67)
        Me.lstMessages.TabIndex = 8
        '
        'lblComPortLabel
        '
        Me.lblComPortLabel.Location = New System.Drawing.Point(427, 173)
        Me.lblComPortLabel.Name = "lblComPortLabel"
        Me.lblComPortLabel.Size = New System.Drawing.Size(58, 16)
        Me.lblComPortLabel.TabIndex = 0
        Me.lblComPortLabel.Text = "Com Port"
        Me.lblComPortLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblComPortData
        '
        Me.lblComPortData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblComPortData.Location = New System.Drawing.Point(486, 173)
        Me.lblComPortData.Name = "lblComPortData"
        Me.lblComPortData.Size = New System.Drawing.Size(40, 16)
        Me.lblComPortData.TabIndex = 0
        Me.lblComPortData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnZeroSpeed
        '
        Me.btnZeroSpeed.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnZeroSpeed.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnZeroSpeed.Location = New System.Drawing.Point(15, 298)
        Me.btnZeroSpeed.Name = "btnZeroSpeed"
        Me.btnZeroSpeed.Size = New System.Drawing.Size(110, 28)
        Me.btnZeroSpeed.TabIndex = 1
        Me.btnZeroSpeed.Text = "Zero &Speed"
        Me.btnZeroSpeed.UseVisualStyleBackColor = True
        '
        'btnZeroTorque
        '
        Me.btnZeroTorque.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnZeroTorque.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnZeroTorque.Location = New System.Drawing.Point(149, 298)
        Me.btnZeroTorque.Name = "btnZeroTorque"
        Me.btnZeroTorque.Size = New System.Drawing.Size(110, 28)
        Me.btnZeroTorque.TabIndex = 2
        Me.btnZeroTorque.Text = "Zero &Torque"
        Me.btnZeroTorque.UseVisualStyleBackColor = True
        '
        'btnZeroWeight
        '
        Me.btnZeroWeight.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnZeroWeight.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnZeroWeight.Location = New System.Drawing.Point(15, 331)
        Me.btnZeroWeight.Name = "btnZeroWeight"
        Me.btnZeroWeight.Size = New System.Drawing.Size(110, 28)
        Me.btnZeroWeight.TabIndex = 3
        Me.btnZeroWeight.Text = "Zero &Weight"
        Me.btnZeroWeight.UseVisualStyleBackColor = True
        '
        'lblTargetWeightLabel
        '
        Me.lblTargetWeightLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTargetWeightLabel.Location = New System.Drawing.Point(390, 290)
        Me.lblTargetWeightLabel.Name = "lblTargetWeightLabel"
        Me.lblTargetWeightLabel.Size = New System.Drawing.Size(140, 24)
        Me.lblTargetWeightLabel.TabIndex = 0
        Me.lblTargetWeightLabel.Text = "Target Weight"
        Me.lblTargetWeightLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtTargetWeightData
        '
        Me.txtTargetWeightData.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTargetWeightData.Location = New System.Drawing.Point(390, 313)
        Me.txtTargetWeightData.MaxLength = 4
        Me.txtTargetWeightData.Name = "txtTargetWeightData"
        Me.txtTargetWeightData.Size = New System.Drawing.Size(140, 26)
        Me.txtTargetWeightData.TabIndex = 7
        '
        'btnSpanWeight
        '
        Me.btnSpanWeight.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSpanWeight.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSpanWeight.Location = New System.Drawing.Point(149, 331)
        Me.btnSpanWeight.Name = "btnSpanWeight"
        Me.btnSpanWeight.Size = New System.Drawing.Size(110, 28)
        Me.btnSpanWeight.TabIndex = 4
        Me.btnSpanWeight.Text = "Span Weight"
        Me.btnSpanWeight.UseVisualStyleBackColor = True
        '
        'tmrProcess
        '
        Me.tmrProcess.Interval = 200
        '
        'lblLiftLabel
        '
        Me.lblLiftLabel.Location = New System.Drawing.Point(251, 173)
        Me.lblLiftLabel.Name = "lblLiftLabel"
        Me.lblLiftLabel.Size = New System.Drawing.Size(26, 16)
        Me.lblLiftLabel.TabIndex = 0
        Me.lblLiftLabel.Text = "Lift"
        Me.lblLiftLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblLiftData
        '
        Me.lblLiftData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLiftData.Location = New System.Drawing.Point(278, 173)
        Me.lblLiftData.Name = "lblLiftData"
        Me.lblLiftData.Size = New System.Drawing.Size(40, 16)
        Me.lblLiftData.TabIndex = 0
        Me.lblLiftData.Text = "?"
        Me.lblLiftData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblWeightData)
        Me.Panel1.Controls.Add(Me.lblWeightLabel)
        Me.Panel1.Controls.Add(Me.lblTorqueData)
        Me.Panel1.Controls.Add(Me.lblTorqueLabel)
        Me.Panel1.Controls.Add(Me.lblSpeedData)
        Me.Panel1.Controls.Add(Me.lblSpeedLabel)
        Me.Panel1.Location = New System.Drawing.Point(12, 202)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(518, 81)
        Me.Panel1.TabIndex = 0
        '
        'lblWeightData
        '
        Me.lblWeightData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblWeightData.Font = New System.Drawing.Font("Courier New", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeightData.Location = New System.Drawing.Point(370, 26)
        Me.lblWeightData.Name = "lblWeightData"
        Me.lblWeightData.Size = New System.Drawing.Size(140, 43)
        Me.lblWeightData.TabIndex = 0
        Me.lblWeightData.Text = "999.9"
        Me.lblWeightData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblWeightLabel
        '
        Me.lblWeightLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeightLabel.Location = New System.Drawing.Point(370, 2)
        Me.lblWeightLabel.Name = "lblWeightLabel"
        Me.lblWeightLabel.Size = New System.Drawing.Size(140, 24)
        Me.lblWeightLabel.TabIndex = 0
        Me.lblWeightLabel.Text = "Weight"
        Me.lblWeightLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTorqueData
        '
        Me.lblTorqueData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTorqueData.Font = New System.Drawing.Font("Courier New", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTorqueData.Location = New System.Drawing.Point(190, 26)
        Me.lblTorqueData.Name = "lblTorqueData"
        Me.lblTorqueData.Size = New System.Drawing.Size(140, 43)
        Me.lblTorqueData.TabIndex = 0
        Me.lblTorqueData.Text = "999.9"
        Me.lblTorqueData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTorqueLabel
        '
        Me.lblTorqueLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTorqueLabel.Location = New System.Drawing.Point(190, 2)
        Me.lblTorqueLabel.Name = "lblTorqueLabel"
        Me.lblTorqueLabel.Size = New System.Drawing.Size(140, 24)
        Me.lblTorqueLabel.TabIndex = 0
        Me.lblTorqueLabel.Text = "Torque"
        Me.lblTorqueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSpeedData
        '
        Me.lblSpeedData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSpeedData.Font = New System.Drawing.Font("Courier New", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSpeedData.Location = New System.Drawing.Point(10, 26)
        Me.lblSpeedData.Name = "lblSpeedData"
        Me.lblSpeedData.Size = New System.Drawing.Size(140, 43)
        Me.lblSpeedData.TabIndex = 0
        Me.lblSpeedData.Text = "999.9"
        Me.lblSpeedData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSpeedLabel
        '
        Me.lblSpeedLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSpeedLabel.Location = New System.Drawing.Point(10, 2)
        Me.lblSpeedLabel.Name = "lblSpeedLabel"
        Me.lblSpeedLabel.Size = New System.Drawing.Size(140, 24)
        Me.lblSpeedLabel.TabIndex = 0
        Me.lblSpeedLabel.Text = "Speed"
        Me.lblSpeedLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnLiftUp
        '
        Me.btnLiftUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLiftUp.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLiftUp.Location = New System.Drawing.Point(15, 365)
        Me.btnLiftUp.Name = "btnLiftUp"
        Me.btnLiftUp.Size = New System.Drawing.Size(110, 28)
        Me.btnLiftUp.TabIndex = 5
        Me.btnLiftUp.Text = "Lift Up"
        Me.btnLiftUp.UseVisualStyleBackColor = True
        '
        'btnLiftDown
        '
        Me.btnLiftDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLiftDown.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLiftDown.Location = New System.Drawing.Point(149, 365)
        Me.btnLiftDown.Name = "btnLiftDown"
        Me.btnLiftDown.Size = New System.Drawing.Size(110, 28)
        Me.btnLiftDown.TabIndex = 6
        Me.btnLiftDown.Text = "Lift Down"
        Me.btnLiftDown.UseVisualStyleBackColor = True
        '
        'QUARENO_Util_Form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(544, 402)
        Me.Controls.Add(Me.btnLiftDown)
        Me.Controls.Add(Me.btnLiftUp)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblLiftData)
        Me.Controls.Add(Me.lblLiftLabel)
        Me.Controls.Add(Me.btnSpanWeight)
        Me.Controls.Add(Me.txtTargetWeightData)
        Me.Controls.Add(Me.lblTargetWeightLabel)
        Me.Controls.Add(Me.btnZeroWeight)
        Me.Controls.Add(Me.btnZeroTorque)
        Me.Controls.Add(Me.btnZeroSpeed)
        Me.Controls.Add(Me.lblComPortData)
        Me.Controls.Add(Me.lblComPortLabel)
        Me.Controls.Add(Me.lstMessages)
        Me.Controls.Add(Me.lblIsReadyData)
        Me.Controls.Add(Me.lblIsReadyLabel)
        Me.Controls.Add(Me.lblDynDataUpdateTimeData)
        Me.Controls.Add(Me.lblHasPowerData)
        Me.Controls.Add(Me.lblHasPowerLabel)
        Me.Controls.Add(Me.lblTime)
        Me.Controls.Add(Me.lblDate)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.lblInfo1)
        Me.MaximumSize = New System.Drawing.Size(800, 500)
        Me.MinimumSize = New System.Drawing.Size(560, 440)
        Me.Name = "QUARENO_Util_Form"
        Me.Text = "QUARENO_Util_Form"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblInfo1 As System.Windows.Forms.Label
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents tmrUpdate As System.Windows.Forms.Timer
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents lblHasPowerData As System.Windows.Forms.Label
    Friend WithEvents lblDynDataUpdateTimeData As System.Windows.Forms.Label
    Friend WithEvents lblHasPowerLabel As System.Windows.Forms.Label
    Friend WithEvents lblIsReadyLabel As System.Windows.Forms.Label
    Friend WithEvents lblIsReadyData As System.Windows.Forms.Label
    Friend WithEvents lstMessages As System.Windows.Forms.ListBox
    Friend WithEvents lblComPortLabel As System.Windows.Forms.Label
    Friend WithEvents lblComPortData As System.Windows.Forms.Label
    Friend WithEvents btnZeroSpeed As System.Windows.Forms.Button
    Friend WithEvents btnZeroTorque As System.Windows.Forms.Button
    Friend WithEvents btnZeroWeight As System.Windows.Forms.Button
    Friend WithEvents lblTargetWeightLabel As System.Windows.Forms.Label
    Friend WithEvents txtTargetWeightData As System.Windows.Forms.TextBox
    Friend WithEvents btnSpanWeight As System.Windows.Forms.Button
    Friend WithEvents tmrProcess As System.Windows.Forms.Timer
    Friend WithEvents lblLiftLabel As System.Windows.Forms.Label
    Friend WithEvents lblLiftData As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblWeightData As System.Windows.Forms.Label
    Friend WithEvents lblWeightLabel As System.Windows.Forms.Label
    Friend WithEvents lblTorqueData As System.Windows.Forms.Label
    Friend WithEvents lblTorqueLabel As System.Windows.Forms.Label
    Friend WithEvents lblSpeedData As System.Windows.Forms.Label
    Friend WithEvents lblSpeedLabel As System.Windows.Forms.Label
    Friend WithEvents btnLiftUp As System.Windows.Forms.Button
    Friend WithEvents btnLiftDown As System.Windows.Forms.Button

End Class

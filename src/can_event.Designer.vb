Namespace can_event
Partial Class can_event
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        m_bRun1 = False
        m_bRun2 = 0
        Device1.acCanClose()
        Device2.acCanClose()
        On Error GoTo ReleaseComponents
        Thread1.Abort()
        Thread1.Join()
        Thread2.Abort()
        Thread2.Join()
ReleaseComponents:
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents StartStop As System.Windows.Forms.Button
    Friend WithEvents LeftStatus As System.Windows.Forms.ListBox
    Friend WithEvents RightStatus As System.Windows.Forms.ListBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LeftCanPort As System.Windows.Forms.ComboBox
    Friend WithEvents RightCanPort As System.Windows.Forms.ComboBox
    Friend WithEvents RightRTR As System.Windows.Forms.CheckBox

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LeftStatus = New System.Windows.Forms.ListBox()
        Me.RightStatus = New System.Windows.Forms.ListBox()
        Me.StartStop = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LeftCanPort = New System.Windows.Forms.ComboBox()
        Me.RightCanPort = New System.Windows.Forms.ComboBox()
        Me.RightRTR = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(24, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(125, 14)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "CAN Port (Receive)"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(256, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(125, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "CAN Port (Send)"
        '
        'LeftStatus
        '
        Me.LeftStatus.HorizontalScrollbar = True
        Me.LeftStatus.Location = New System.Drawing.Point(24, 48)
        Me.LeftStatus.Name = "LeftStatus"
        Me.LeftStatus.Size = New System.Drawing.Size(184, 147)
        Me.LeftStatus.TabIndex = 4
        '
        'RightStatus
        '
        Me.RightStatus.HorizontalScrollbar = True
        Me.RightStatus.Location = New System.Drawing.Point(256, 48)
        Me.RightStatus.Name = "RightStatus"
        Me.RightStatus.Size = New System.Drawing.Size(184, 147)
        Me.RightStatus.TabIndex = 5
        '
        'StartStop
        '
        Me.StartStop.Location = New System.Drawing.Point(24, 208)
        Me.StartStop.Name = "StartStop"
        Me.StartStop.Size = New System.Drawing.Size(96, 32)
        Me.StartStop.TabIndex = 5
        Me.StartStop.Text = "Start"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(24, 248)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(456, 32)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "In the CAN port box you can enter the name of the CAN port you have installed,suc" & _
    "h as can1 and can2 In other boxes you can use the default value or enter a new v" & _
    "alue."
        '
        'LeftCanPort
        '
        Me.LeftCanPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.LeftCanPort.FormattingEnabled = True
        Me.LeftCanPort.Location = New System.Drawing.Point(24, 25)
        Me.LeftCanPort.Name = "LeftCanPort"
        Me.LeftCanPort.Size = New System.Drawing.Size(70, 21)
        Me.LeftCanPort.TabIndex = 1
        '
        'RightCanPort
        '
        Me.RightCanPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.RightCanPort.FormattingEnabled = True
        Me.RightCanPort.Location = New System.Drawing.Point(256, 24)
        Me.RightCanPort.Name = "RightCanPort"
        Me.RightCanPort.Size = New System.Drawing.Size(70, 21)
        Me.RightCanPort.TabIndex = 3
        '
        'RightRTR
        '
        Me.RightRTR.AutoSize = True
        Me.RightRTR.Location = New System.Drawing.Point(332, 27)
        Me.RightRTR.Name = "RightRTR"
        Me.RightRTR.Size = New System.Drawing.Size(49, 17)
        Me.RightRTR.TabIndex = 4
        Me.RightRTR.Text = "RTR"
        Me.RightRTR.UseVisualStyleBackColor = True
        '
        'can_event
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(472, 286)
        Me.Controls.Add(Me.RightRTR)
        Me.Controls.Add(Me.RightCanPort)
        Me.Controls.Add(Me.LeftCanPort)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.StartStop)
        Me.Controls.Add(Me.RightStatus)
        Me.Controls.Add(Me.LeftStatus)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "can_event"
        Me.Text = "CAN Event"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace

Partial Class baker
    Inherits System.Windows.Forms.Form

    'This method override is used for cleaning up the resources.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(baker))
        Me.btExit = New System.Windows.Forms.Button
        Me.lblNumDevices = New System.Windows.Forms.Label
        Me.lblNumDevicesText = New System.Windows.Forms.Label
        Me.btLogClear = New System.Windows.Forms.Button
        Me.btActiveAltSetChange = New System.Windows.Forms.Button
        Me.lbLog = New System.Windows.Forms.Label
        Me.txtLog = New System.Windows.Forms.TextBox
        Me.tabDevices = New System.Windows.Forms.TabControl
        Me.btPipeWrite = New System.Windows.Forms.Button
        Me.btPipeRead = New System.Windows.Forms.Button
        Me.btPipeListen = New System.Windows.Forms.Button
        Me.btPipeReset = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.cbModel = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.tbFileName = New System.Windows.Forms.TextBox
        Me.btBrowse = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.tbCheck = New System.Windows.Forms.TextBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.tbStatus = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.btStart = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.llInfo = New System.Windows.Forms.LinkLabel
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btExit
        '
        Me.btExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btExit.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btExit.Location = New System.Drawing.Point(776, 480)
        Me.btExit.Name = "btExit"
        Me.btExit.Size = New System.Drawing.Size(88, 47)
        Me.btExit.TabIndex = 35
        Me.btExit.Text = "&Exit"
        '
        'lblNumDevices
        '
        Me.lblNumDevices.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblNumDevices.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblNumDevices.Location = New System.Drawing.Point(640, 8)
        Me.lblNumDevices.Name = "lblNumDevices"
        Me.lblNumDevices.Size = New System.Drawing.Size(16, 18)
        Me.lblNumDevices.TabIndex = 25
        Me.lblNumDevices.Text = "0"
        Me.lblNumDevices.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblNumDevicesText
        '
        Me.lblNumDevicesText.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblNumDevicesText.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblNumDevicesText.Location = New System.Drawing.Point(464, 0)
        Me.lblNumDevicesText.Name = "lblNumDevicesText"
        Me.lblNumDevicesText.Size = New System.Drawing.Size(152, 37)
        Me.lblNumDevicesText.TabIndex = 24
        Me.lblNumDevicesText.Text = "Number of attached devices:"
        Me.lblNumDevicesText.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btLogClear
        '
        Me.btLogClear.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btLogClear.Location = New System.Drawing.Point(776, 408)
        Me.btLogClear.Name = "btLogClear"
        Me.btLogClear.Size = New System.Drawing.Size(88, 46)
        Me.btLogClear.TabIndex = 32
        Me.btLogClear.Text = "&Clear Log"
        '
        'btActiveAltSetChange
        '
        Me.btActiveAltSetChange.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btActiveAltSetChange.Location = New System.Drawing.Point(780, 344)
        Me.btActiveAltSetChange.Name = "btActiveAltSetChange"
        Me.btActiveAltSetChange.Size = New System.Drawing.Size(88, 55)
        Me.btActiveAltSetChange.TabIndex = 31
        Me.btActiveAltSetChange.Text = "Change active &alternate setting"
        '
        'lbLog
        '
        Me.lbLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lbLog.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lbLog.Location = New System.Drawing.Point(456, 360)
        Me.lbLog.Name = "lbLog"
        Me.lbLog.Size = New System.Drawing.Size(72, 19)
        Me.lbLog.TabIndex = 33
        Me.lbLog.Text = "Log"
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(464, 384)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(236, 221)
        Me.txtLog.TabIndex = 34
        '
        'tabDevices
        '
        Me.tabDevices.ItemSize = New System.Drawing.Size(350, 18)
        Me.tabDevices.Location = New System.Drawing.Point(456, 32)
        Me.tabDevices.Name = "tabDevices"
        Me.tabDevices.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tabDevices.SelectedIndex = 0
        Me.tabDevices.Size = New System.Drawing.Size(292, 323)
        Me.tabDevices.SizeMode = System.Windows.Forms.TabSizeMode.Fixed
        Me.tabDevices.TabIndex = 26
        '
        'btPipeWrite
        '
        Me.btPipeWrite.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btPipeWrite.Location = New System.Drawing.Point(780, 159)
        Me.btPipeWrite.Name = "btPipeWrite"
        Me.btPipeWrite.Size = New System.Drawing.Size(88, 46)
        Me.btPipeWrite.TabIndex = 28
        Me.btPipeWrite.Text = "&Write To Pipe"
        '
        'btPipeRead
        '
        Me.btPipeRead.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btPipeRead.Location = New System.Drawing.Point(780, 104)
        Me.btPipeRead.Name = "btPipeRead"
        Me.btPipeRead.Size = New System.Drawing.Size(88, 46)
        Me.btPipeRead.TabIndex = 27
        Me.btPipeRead.Text = "&Read From Pipe"
        '
        'btPipeListen
        '
        Me.btPipeListen.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btPipeListen.Location = New System.Drawing.Point(780, 215)
        Me.btPipeListen.Name = "btPipeListen"
        Me.btPipeListen.Size = New System.Drawing.Size(88, 55)
        Me.btPipeListen.TabIndex = 29
        Me.btPipeListen.Text = "&Listen To Pipe"
        '
        'btPipeReset
        '
        Me.btPipeReset.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btPipeReset.Location = New System.Drawing.Point(780, 279)
        Me.btPipeReset.Name = "btPipeReset"
        Me.btPipeReset.Size = New System.Drawing.Size(88, 56)
        Me.btPipeReset.TabIndex = 30
        Me.btPipeReset.Text = "Re&set Pipe"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(208, 16)
        Me.Label1.TabIndex = 36
        Me.Label1.Text = "Step 1: Select your projector model:"
        '
        'cbModel
        '
        Me.cbModel.CausesValidation = False
        Me.cbModel.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbModel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.cbModel.ItemHeight = 15
        Me.cbModel.Items.AddRange(New Object() {"Select ...", "RenlaVik IN2102 (AZFxxxxxxxxx)", "RenlaVik IN2104 (AZGxxxxxxxxx)", "RenlaVik IN2106 (AZHxxxxxxxxx)", "RenlaVik IN2102EP (AZMxxxxxxxxx)", "RenlaVik IN2104EP (AZNxxxxxxxxx)", "RenlaVik IN2106EP (BACxxxxxxxxx)", "RenlaVik IN25 (BADxxxxxxxxx)", "RenlaVik IN27 (BAExxxxxxxxx)", "RenlaVik IN27W (BAFxxxxxxxx)", "Velvolio IN2104EP (AZNxxxxxxxxx)"})
        Me.cbModel.Location = New System.Drawing.Point(16, 40)
        Me.cbModel.Name = "cbModel"
        Me.cbModel.Size = New System.Drawing.Size(424, 23)
        Me.cbModel.TabIndex = 37
        Me.cbModel.Text = "Select ..."
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label2.Location = New System.Drawing.Point(16, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(256, 16)
        Me.Label2.TabIndex = 38
        Me.Label2.Text = "Step 2: Select a firmware update file (.img) :"
        '
        'tbFileName
        '
        Me.tbFileName.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbFileName.Location = New System.Drawing.Point(16, 104)
        Me.tbFileName.Name = "tbFileName"
        Me.tbFileName.ReadOnly = True
        Me.tbFileName.Size = New System.Drawing.Size(344, 21)
        Me.tbFileName.TabIndex = 39
        Me.tbFileName.Text = "C:\"
        '
        'btBrowse
        '
        Me.btBrowse.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btBrowse.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btBrowse.Location = New System.Drawing.Point(368, 104)
        Me.btBrowse.Name = "btBrowse"
        Me.btBrowse.Size = New System.Drawing.Size(72, 23)
        Me.btBrowse.TabIndex = 40
        Me.btBrowse.Text = "Browse..."
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label3.Location = New System.Drawing.Point(16, 144)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(72, 16)
        Me.Label3.TabIndex = 41
        Me.Label3.Text = "Checksum :"
        '
        'tbCheck
        '
        Me.tbCheck.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbCheck.Location = New System.Drawing.Point(96, 136)
        Me.tbCheck.Name = "tbCheck"
        Me.tbCheck.ReadOnly = True
        Me.tbCheck.Size = New System.Drawing.Size(96, 21)
        Me.tbCheck.TabIndex = 42
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ProgressBar1)
        Me.GroupBox1.Controls.Add(Me.tbStatus)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 232)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(424, 88)
        Me.GroupBox1.TabIndex = 43
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Status"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 56)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(408, 23)
        Me.ProgressBar1.TabIndex = 41
        '
        'tbStatus
        '
        Me.tbStatus.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbStatus.Location = New System.Drawing.Point(8, 24)
        Me.tbStatus.Name = "tbStatus"
        Me.tbStatus.ReadOnly = True
        Me.tbStatus.Size = New System.Drawing.Size(408, 21)
        Me.tbStatus.TabIndex = 40
        Me.tbStatus.Text = "Select projector model above."
        Me.tbStatus.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label4.Location = New System.Drawing.Point(16, 176)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(432, 16)
        Me.Label4.TabIndex = 44
        Me.Label4.Text = "Step 3: Click Start to update projector firmware (this will take several minutes" & _
            "):"
        '
        'btStart
        '
        Me.btStart.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btStart.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btStart.Location = New System.Drawing.Point(16, 200)
        Me.btStart.Name = "btStart"
        Me.btStart.Size = New System.Drawing.Size(72, 23)
        Me.btStart.TabIndex = 45
        Me.btStart.Text = "Start"
        '
        'Button3
        '
        Me.Button3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Button3.Location = New System.Drawing.Point(184, 336)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(72, 23)
        Me.Button3.TabIndex = 46
        Me.Button3.Text = "Exit"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 2
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.InitialDirectory = "c:\"
        '
        'llInfo
        '
        Me.llInfo.Location = New System.Drawing.Point(104, 208)
        Me.llInfo.Name = "llInfo"
        Me.llInfo.Size = New System.Drawing.Size(112, 16)
        Me.llInfo.TabIndex = 47
        Me.llInfo.TabStop = True
        Me.llInfo.Text = "Click here for info."
        '
        'baker
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 14)
        Me.ClientSize = New System.Drawing.Size(446, 366)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.btStart)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.tbCheck)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btBrowse)
        Me.Controls.Add(Me.tbFileName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cbModel)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btExit)
        Me.Controls.Add(Me.lblNumDevices)
        Me.Controls.Add(Me.lblNumDevicesText)
        Me.Controls.Add(Me.btLogClear)
        Me.Controls.Add(Me.btActiveAltSetChange)
        Me.Controls.Add(Me.lbLog)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.tabDevices)
        Me.Controls.Add(Me.btPipeWrite)
        Me.Controls.Add(Me.btPipeRead)
        Me.Controls.Add(Me.btPipeListen)
        Me.Controls.Add(Me.btPipeReset)
        Me.Controls.Add(Me.llInfo)
        Me.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(460, 400)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(425, 400)
        Me.Name = "baker"
        Me.Text = "RenlaVik IN21xx Firmware Update Utility v1.3"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btExit As System.Windows.Forms.Button
    Friend WithEvents lblNumDevices As System.Windows.Forms.Label
    Friend WithEvents lblNumDevicesText As System.Windows.Forms.Label
    Friend WithEvents btLogClear As System.Windows.Forms.Button
    Friend WithEvents btActiveAltSetChange As System.Windows.Forms.Button
    Friend WithEvents lbLog As System.Windows.Forms.Label
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents tabDevices As System.Windows.Forms.TabControl
    Friend WithEvents btPipeWrite As System.Windows.Forms.Button
    Friend WithEvents btPipeRead As System.Windows.Forms.Button
    Friend WithEvents btPipeListen As System.Windows.Forms.Button
    Friend WithEvents btPipeReset As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btBrowse As System.Windows.Forms.Button
    Friend WithEvents btStart As System.Windows.Forms.Button
    Friend WithEvents tbStatus As System.Windows.Forms.TextBox
    Friend WithEvents tbFileName As System.Windows.Forms.TextBox
    Friend WithEvents tbCheck As System.Windows.Forms.TextBox
    Friend WithEvents llInfo As System.Windows.Forms.LinkLabel
    Friend WithEvents cbModel As System.Windows.Forms.ComboBox

End Class

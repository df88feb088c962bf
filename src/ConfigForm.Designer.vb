Namespace CrmSynchAddIn
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents grpSynch As System.Windows.Forms.GroupBox
    Friend WithEvents chkContacts As System.Windows.Forms.CheckBox
    Friend WithEvents chkCalendar As System.Windows.Forms.CheckBox
    Friend WithEvents chkAuto As System.Windows.Forms.CheckBox
    Friend WithEvents cboInterval As System.Windows.Forms.ComboBox
    Friend WithEvents btnLogin As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents radMin As System.Windows.Forms.RadioButton
    Friend WithEvents radNormal As System.Windows.Forms.RadioButton
    Private WithEvents picCalendar As System.Windows.Forms.PictureBox
    Private WithEvents picContacts As System.Windows.Forms.PictureBox
    Friend WithEvents cboContactSync As System.Windows.Forms.ComboBox
    Friend WithEvents chkRecur As System.Windows.Forms.CheckBox
    Friend WithEvents chkResync As System.Windows.Forms.CheckBox
    Friend WithEvents radMax As System.Windows.Forms.RadioButton

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfigForm))
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.grpSynch = New System.Windows.Forms.GroupBox
        Me.chkRecur = New System.Windows.Forms.CheckBox
        Me.cboContactSync = New System.Windows.Forms.ComboBox
        Me.picCalendar = New System.Windows.Forms.PictureBox
        Me.picContacts = New System.Windows.Forms.PictureBox
        Me.cboInterval = New System.Windows.Forms.ComboBox
        Me.chkAuto = New System.Windows.Forms.CheckBox
        Me.chkCalendar = New System.Windows.Forms.CheckBox
        Me.chkContacts = New System.Windows.Forms.CheckBox
        Me.btnLogin = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.radMax = New System.Windows.Forms.RadioButton
        Me.radNormal = New System.Windows.Forms.RadioButton
        Me.radMin = New System.Windows.Forms.RadioButton
        Me.chkResync = New System.Windows.Forms.CheckBox
        Me.grpSynch.SuspendLayout()
        CType(Me.picCalendar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picContacts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(71, 329)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 9
        Me.btnOK.Text = "&OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(159, 329)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "&Cancel"
        '
        'grpSynch
        '
        Me.grpSynch.Controls.Add(Me.chkResync)
        Me.grpSynch.Controls.Add(Me.chkRecur)
        Me.grpSynch.Controls.Add(Me.cboContactSync)
        Me.grpSynch.Controls.Add(Me.picCalendar)
        Me.grpSynch.Controls.Add(Me.picContacts)
        Me.grpSynch.Controls.Add(Me.cboInterval)
        Me.grpSynch.Controls.Add(Me.chkAuto)
        Me.grpSynch.Controls.Add(Me.chkCalendar)
        Me.grpSynch.Controls.Add(Me.chkContacts)
        Me.grpSynch.Location = New System.Drawing.Point(13, 12)
        Me.grpSynch.Name = "grpSynch"
        Me.grpSynch.Size = New System.Drawing.Size(278, 207)
        Me.grpSynch.TabIndex = 4
        Me.grpSynch.TabStop = False
        Me.grpSynch.Text = "Synchronize"
        '
        'chkRecur
        '
        Me.chkRecur.AutoSize = True
        Me.chkRecur.Location = New System.Drawing.Point(37, 114)
        Me.chkRecur.Name = "chkRecur"
        Me.chkRecur.Size = New System.Drawing.Size(180, 17)
        Me.chkRecur.TabIndex = 4
        Me.chkRecur.Text = "Copy &recurring events to server"
        Me.chkRecur.UseVisualStyleBackColor = True
        '
        'cboContactSync
        '
        Me.cboContactSync.FormattingEnabled = True
        Me.cboContactSync.Items.AddRange(New Object() {"Just sync with existing Outlook contacts", "Sync all server contacts down to Outlook"})
        Me.cboContactSync.Location = New System.Drawing.Point(33, 49)
        Me.cboContactSync.Name = "cboContactSync"
        Me.cboContactSync.Size = New System.Drawing.Size(225, 21)
        Me.cboContactSync.TabIndex = 2
        '
        'picCalendar
        '
        Me.picCalendar.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.picCalendar.Image = CType(resources.GetObject("picCalendar.Image"), System.Drawing.Image)
        Me.picCalendar.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.picCalendar.Location = New System.Drawing.Point(34, 90)
        Me.picCalendar.Name = "picCalendar"
        Me.picCalendar.Size = New System.Drawing.Size(20, 28)
        Me.picCalendar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picCalendar.TabIndex = 26
        Me.picCalendar.TabStop = False
        '
        'picContacts
        '
        Me.picContacts.Image = CType(resources.GetObject("picContacts.Image"), System.Drawing.Image)
        Me.picContacts.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.picContacts.Location = New System.Drawing.Point(34, 17)
        Me.picContacts.Name = "picContacts"
        Me.picContacts.Size = New System.Drawing.Size(20, 28)
        Me.picContacts.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picContacts.TabIndex = 25
        Me.picContacts.TabStop = False
        '
        'cboInterval
        '
        Me.cboInterval.Enabled = False
        Me.cboInterval.Items.AddRange(New Object() {"5 mins", "15 mins", "30 mins", "hour", "day", "week", "month"})
        Me.cboInterval.Location = New System.Drawing.Point(170, 154)
        Me.cboInterval.Name = "cboInterval"
        Me.cboInterval.Size = New System.Drawing.Size(78, 21)
        Me.cboInterval.TabIndex = 6
        '
        'chkAuto
        '
        Me.chkAuto.Location = New System.Drawing.Point(16, 152)
        Me.chkAuto.Name = "chkAuto"
        Me.chkAuto.Size = New System.Drawing.Size(148, 24)
        Me.chkAuto.TabIndex = 5
        Me.chkAuto.Text = "&Sync automatically every"
        '
        'chkCalendar
        '
        Me.chkCalendar.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkCalendar.Location = New System.Drawing.Point(16, 79)
        Me.chkCalendar.Name = "chkCalendar"
        Me.chkCalendar.Size = New System.Drawing.Size(126, 24)
        Me.chkCalendar.TabIndex = 3
        Me.chkCalendar.Text = "        C&alendar"
        '
        'chkContacts
        '
        Me.chkContacts.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkContacts.Location = New System.Drawing.Point(16, 19)
        Me.chkContacts.Name = "chkContacts"
        Me.chkContacts.Size = New System.Drawing.Size(114, 24)
        Me.chkContacts.TabIndex = 1
        Me.chkContacts.Text = "        Con&tacts"
        '
        'btnLogin
        '
        Me.btnLogin.Location = New System.Drawing.Point(70, 287)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(160, 24)
        Me.btnLogin.TabIndex = 8
        Me.btnLogin.Text = "Enter CRM Sync &Login..."
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.radMax)
        Me.GroupBox1.Controls.Add(Me.radNormal)
        Me.GroupBox1.Controls.Add(Me.radMin)
        Me.GroupBox1.Location = New System.Drawing.Point(13, 225)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(278, 56)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Logging"
        '
        'radMax
        '
        Me.radMax.Location = New System.Drawing.Point(176, 24)
        Me.radMax.Name = "radMax"
        Me.radMax.Size = New System.Drawing.Size(72, 24)
        Me.radMax.TabIndex = 2
        Me.radMax.Text = "Ma&ximum"
        '
        'radNormal
        '
        Me.radNormal.Location = New System.Drawing.Point(100, 24)
        Me.radNormal.Name = "radNormal"
        Me.radNormal.Size = New System.Drawing.Size(64, 24)
        Me.radNormal.TabIndex = 1
        Me.radNormal.Text = "&Normal"
        '
        'radMin
        '
        Me.radMin.Location = New System.Drawing.Point(16, 24)
        Me.radMin.Name = "radMin"
        Me.radMin.Size = New System.Drawing.Size(72, 24)
        Me.radMin.TabIndex = 0
        Me.radMin.Text = "M&inimum"
        '
        'chkResync
        '
        Me.chkResync.AutoSize = True
        Me.chkResync.Location = New System.Drawing.Point(16, 182)
        Me.chkResync.Name = "chkResync"
        Me.chkResync.Size = New System.Drawing.Size(192, 17)
        Me.chkResync.TabIndex = 27
        Me.chkResync.Text = "&Force a full resync on the next run"
        Me.chkResync.UseVisualStyleBackColor = True
        '
        'frmConfig
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(304, 367)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnLogin)
        Me.Controls.Add(Me.grpSynch)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmConfig"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "CRM Sync Configuration"
        Me.grpSynch.ResumeLayout(False)
        Me.grpSynch.PerformLayout()
        CType(Me.picCalendar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picContacts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace

Namespace CrmSynchAddIn
Partial Class frmInit
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnRemoveAll As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnAddAll As System.Windows.Forms.Button
    Friend WithEvents lvwSynch As System.Windows.Forms.ListView
    Friend WithEvents lvwPrivate As System.Windows.Forms.ListView
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents pbFront As System.Windows.Forms.ProgressBar
    Friend WithEvents pbBack As System.Windows.Forms.ProgressBar
    Friend WithEvents lblProgress2 As System.Windows.Forms.Label
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents pnl1 As System.Windows.Forms.Panel
    Friend WithEvents pnl2 As System.Windows.Forms.Panel
    Friend WithEvents pnlProgress As System.Windows.Forms.Panel
    Friend WithEvents pnl0 As System.Windows.Forms.Panel
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents pnl3 As System.Windows.Forms.Panel
    Friend WithEvents lblSynch As System.Windows.Forms.Label
    Friend WithEvents lblPrivate As System.Windows.Forms.Label
    Friend WithEvents lblIntro2 As System.Windows.Forms.Label
    Friend WithEvents lblIntro1 As System.Windows.Forms.Label
    Friend WithEvents grpLine1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnFinish As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblIntro3 As System.Windows.Forms.Label
    Friend WithEvents lblIntro0 As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnRemoveAll = New System.Windows.Forms.Button
        Me.btnRemove = New System.Windows.Forms.Button
        Me.btnAdd = New System.Windows.Forms.Button
        Me.btnAddAll = New System.Windows.Forms.Button
        Me.lvwSynch = New System.Windows.Forms.ListView
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.lvwPrivate = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnNext = New System.Windows.Forms.Button
        Me.pnl1 = New System.Windows.Forms.Panel
        Me.lblSynch = New System.Windows.Forms.Label
        Me.lblPrivate = New System.Windows.Forms.Label
        Me.pnl2 = New System.Windows.Forms.Panel
        Me.pnlProgress = New System.Windows.Forms.Panel
        Me.pbFront = New System.Windows.Forms.ProgressBar
        Me.pbBack = New System.Windows.Forms.ProgressBar
        Me.lblProgress2 = New System.Windows.Forms.Label
        Me.lblProgress = New System.Windows.Forms.Label
        Me.pnl0 = New System.Windows.Forms.Panel
        Me.lblIntro3 = New System.Windows.Forms.Label
        Me.lblIntro0 = New System.Windows.Forms.Label
        Me.lblIntro2 = New System.Windows.Forms.Label
        Me.lblIntro1 = New System.Windows.Forms.Label
        Me.btnBack = New System.Windows.Forms.Button
        Me.pnl3 = New System.Windows.Forms.Panel
        Me.Label2 = New System.Windows.Forms.Label
        Me.grpLine1 = New System.Windows.Forms.GroupBox
        Me.btnFinish = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnl1.SuspendLayout()
        Me.pnl2.SuspendLayout()
        Me.pnlProgress.SuspendLayout()
        Me.pnl0.SuspendLayout()
        Me.pnl3.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnRemoveAll
        '
        Me.btnRemoveAll.Location = New System.Drawing.Point(208, 172)
        Me.btnRemoveAll.Name = "btnRemoveAll"
        Me.btnRemoveAll.Size = New System.Drawing.Size(32, 23)
        Me.btnRemoveAll.TabIndex = 14
        Me.btnRemoveAll.Text = "<<"
        Me.ToolTip1.SetToolTip(Me.btnRemoveAll, "Remove All")
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(208, 140)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(32, 23)
        Me.btnRemove.TabIndex = 13
        Me.btnRemove.Text = "< "
        Me.ToolTip1.SetToolTip(Me.btnRemove, "Remove")
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(208, 52)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(32, 23)
        Me.btnAdd.TabIndex = 12
        Me.btnAdd.Text = "> "
        Me.ToolTip1.SetToolTip(Me.btnAdd, "Add")
        '
        'btnAddAll
        '
        Me.btnAddAll.Location = New System.Drawing.Point(208, 84)
        Me.btnAddAll.Name = "btnAddAll"
        Me.btnAddAll.Size = New System.Drawing.Size(32, 23)
        Me.btnAddAll.TabIndex = 11
        Me.btnAddAll.Text = ">>"
        Me.ToolTip1.SetToolTip(Me.btnAddAll, "Add All")
        '
        'lvwSynch
        '
        Me.lvwSynch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lvwSynch.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader2, Me.ColumnHeader3})
        Me.lvwSynch.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvwSynch.Location = New System.Drawing.Point(256, 20)
        Me.lvwSynch.Name = "lvwSynch"
        Me.lvwSynch.Size = New System.Drawing.Size(176, 222)
        Me.lvwSynch.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.lvwSynch, "Changes to these Contacts will be synchronized by CRM Tools")
        Me.lvwSynch.UseCompatibleStateImageBehavior = False
        Me.lvwSynch.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = ""
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = ""
        Me.ColumnHeader3.Width = 0
        '
        'lvwPrivate
        '
        Me.lvwPrivate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lvwPrivate.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader4})
        Me.lvwPrivate.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvwPrivate.Location = New System.Drawing.Point(16, 20)
        Me.lvwPrivate.Name = "lvwPrivate"
        Me.lvwPrivate.Size = New System.Drawing.Size(176, 222)
        Me.lvwPrivate.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvwPrivate.TabIndex = 9
        Me.ToolTip1.SetToolTip(Me.lvwPrivate, "Contacts marked 'Private' will not be synchronized")
        Me.lvwPrivate.UseCompatibleStateImageBehavior = False
        Me.lvwPrivate.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = ""
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = ""
        Me.ColumnHeader4.Width = 0
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(320, 278)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "Cancel"
        '
        'btnNext
        '
        Me.btnNext.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnNext.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnNext.Location = New System.Drawing.Point(224, 278)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(75, 23)
        Me.btnNext.TabIndex = 11
        Me.btnNext.Text = "Next >"
        '
        'pnl1
        '
        Me.pnl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl1.Controls.Add(Me.lblSynch)
        Me.pnl1.Controls.Add(Me.lblPrivate)
        Me.pnl1.Controls.Add(Me.btnRemoveAll)
        Me.pnl1.Controls.Add(Me.btnRemove)
        Me.pnl1.Controls.Add(Me.btnAdd)
        Me.pnl1.Controls.Add(Me.btnAddAll)
        Me.pnl1.Controls.Add(Me.lvwSynch)
        Me.pnl1.Controls.Add(Me.lvwPrivate)
        Me.pnl1.Location = New System.Drawing.Point(0, 0)
        Me.pnl1.Name = "pnl1"
        Me.pnl1.Size = New System.Drawing.Size(448, 254)
        Me.pnl1.TabIndex = 13
        '
        'lblSynch
        '
        Me.lblSynch.Location = New System.Drawing.Point(256, 4)
        Me.lblSynch.Name = "lblSynch"
        Me.lblSynch.Size = New System.Drawing.Size(176, 16)
        Me.lblSynch.TabIndex = 16
        Me.lblSynch.Text = "Synchronize to server"
        '
        'lblPrivate
        '
        Me.lblPrivate.Location = New System.Drawing.Point(16, 4)
        Me.lblPrivate.Name = "lblPrivate"
        Me.lblPrivate.Size = New System.Drawing.Size(176, 16)
        Me.lblPrivate.TabIndex = 15
        Me.lblPrivate.Text = "Private - do not synchronize"
        '
        'pnl2
        '
        Me.pnl2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl2.Controls.Add(Me.pnlProgress)
        Me.pnl2.Controls.Add(Me.lblProgress2)
        Me.pnl2.Controls.Add(Me.lblProgress)
        Me.pnl2.Location = New System.Drawing.Point(0, 0)
        Me.pnl2.Name = "pnl2"
        Me.pnl2.Size = New System.Drawing.Size(448, 254)
        Me.pnl2.TabIndex = 20
        '
        'pnlProgress
        '
        Me.pnlProgress.Controls.Add(Me.pbFront)
        Me.pnlProgress.Controls.Add(Me.pbBack)
        Me.pnlProgress.Location = New System.Drawing.Point(64, 64)
        Me.pnlProgress.Name = "pnlProgress"
        Me.pnlProgress.Size = New System.Drawing.Size(312, 24)
        Me.pnlProgress.TabIndex = 6
        '
        'pbFront
        '
        Me.pbFront.Location = New System.Drawing.Point(0, 0)
        Me.pbFront.Name = "pbFront"
        Me.pbFront.Size = New System.Drawing.Size(312, 16)
        Me.pbFront.TabIndex = 8
        Me.pbFront.Visible = False
        '
        'pbBack
        '
        Me.pbBack.Location = New System.Drawing.Point(0, 0)
        Me.pbBack.Name = "pbBack"
        Me.pbBack.Size = New System.Drawing.Size(312, 16)
        Me.pbBack.TabIndex = 6
        '
        'lblProgress2
        '
        Me.lblProgress2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgress2.Location = New System.Drawing.Point(64, 96)
        Me.lblProgress2.Name = "lblProgress2"
        Me.lblProgress2.Size = New System.Drawing.Size(312, 40)
        Me.lblProgress2.TabIndex = 2
        Me.lblProgress2.Text = "Assembling Outlook Contacts"
        '
        'lblProgress
        '
        Me.lblProgress.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgress.Location = New System.Drawing.Point(64, 40)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(312, 24)
        Me.lblProgress.TabIndex = 1
        Me.lblProgress.Text = "Synchronizing Contacts..."
        '
        'pnl0
        '
        Me.pnl0.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl0.Controls.Add(Me.lblIntro3)
        Me.pnl0.Controls.Add(Me.lblIntro0)
        Me.pnl0.Controls.Add(Me.lblIntro2)
        Me.pnl0.Controls.Add(Me.lblIntro1)
        Me.pnl0.Location = New System.Drawing.Point(0, 0)
        Me.pnl0.Name = "pnl0"
        Me.pnl0.Size = New System.Drawing.Size(448, 254)
        Me.pnl0.TabIndex = 21
        '
        'lblIntro3
        '
        Me.lblIntro3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIntro3.Location = New System.Drawing.Point(64, 192)
        Me.lblIntro3.Name = "lblIntro3"
        Me.lblIntro3.Size = New System.Drawing.Size(328, 48)
        Me.lblIntro3.TabIndex = 3
        Me.lblIntro3.Text = "To enable synchronization for a Contact that was originally skipped just clear the 'Private' checkbox."
        '
        'lblIntro0
        '
        Me.lblIntro0.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIntro0.Location = New System.Drawing.Point(64, 48)
        Me.lblIntro0.Name = "lblIntro0"
        Me.lblIntro0.Size = New System.Drawing.Size(312, 24)
        Me.lblIntro0.TabIndex = 2
        Me.lblIntro0.Text = "Initializing Contact Synchronization"
        '
        'lblIntro2
        '
        Me.lblIntro2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIntro2.Location = New System.Drawing.Point(64, 126)
        Me.lblIntro2.Name = "lblIntro2"
        Me.lblIntro2.Size = New System.Drawing.Size(328, 58)
        Me.lblIntro2.TabIndex = 1
        Me.lblIntro2.Text = "Contacts that you don't want to sync will be marked 'Private'."
        '
        'lblIntro1
        '
        Me.lblIntro1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIntro1.Location = New System.Drawing.Point(64, 78)
        Me.lblIntro1.Name = "lblIntro1"
        Me.lblIntro1.Size = New System.Drawing.Size(328, 42)
        Me.lblIntro1.TabIndex = 0
        Me.lblIntro1.Text = "This wizard will help you prepare your existing Contacts to synchronize with the server"
        '
        'btnBack
        '
        Me.btnBack.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnBack.Enabled = False
        Me.btnBack.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBack.Location = New System.Drawing.Point(143, 278)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(75, 23)
        Me.btnBack.TabIndex = 22
        Me.btnBack.Text = "< Back"
        '
        'pnl3
        '
        Me.pnl3.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl3.Controls.Add(Me.Label2)
        Me.pnl3.Location = New System.Drawing.Point(0, 0)
        Me.pnl3.Name = "pnl3"
        Me.pnl3.Size = New System.Drawing.Size(448, 254)
        Me.pnl3.TabIndex = 24
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(176, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(120, 56)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Initial Synch Finished!"
        '
        'grpLine1
        '
        Me.grpLine1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grpLine1.Location = New System.Drawing.Point(0, 256)
        Me.grpLine1.Name = "grpLine1"
        Me.grpLine1.Size = New System.Drawing.Size(448, 8)
        Me.grpLine1.TabIndex = 25
        Me.grpLine1.TabStop = False
        '
        'btnFinish
        '
        Me.btnFinish.Location = New System.Drawing.Point(320, 280)
        Me.btnFinish.Name = "btnFinish"
        Me.btnFinish.Size = New System.Drawing.Size(75, 23)
        Me.btnFinish.TabIndex = 26
        Me.btnFinish.TabStop = False
        Me.btnFinish.Text = "Finish"
        Me.btnFinish.Visible = False
        '
        'frmInit
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(450, 318)
        Me.Controls.Add(Me.pnl0)
        Me.Controls.Add(Me.pnl2)
        Me.Controls.Add(Me.pnl3)
        Me.Controls.Add(Me.pnl1)
        Me.Controls.Add(Me.grpLine1)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnFinish)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximumSize = New System.Drawing.Size(456, 1000)
        Me.MinimumSize = New System.Drawing.Size(456, 350)
        Me.Name = "frmInit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Initialize Synch - Contacts"
        Me.pnl1.ResumeLayout(False)
        Me.pnl2.ResumeLayout(False)
        Me.pnlProgress.ResumeLayout(False)
        Me.pnl0.ResumeLayout(False)
        Me.pnl3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace

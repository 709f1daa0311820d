<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblAvailableJobs = New System.Windows.Forms.Label()
        Me.dgvAvailableJobs = New System.Windows.Forms.DataGridView()
        Me.lblWelcome = New System.Windows.Forms.Label()
        Me.btnStopJob = New System.Windows.Forms.Button()
        Me.btnStartJob = New System.Windows.Forms.Button()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.txtActionLog = New System.Windows.Forms.TextBox()
        Me.lblActionLog = New System.Windows.Forms.Label()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnRebuildObjects = New System.Windows.Forms.Button()
        Me.lblRebuild = New System.Windows.Forms.Label()
        Me.btnManageUsers = New System.Windows.Forms.Button()
        Me.txtServerName = New System.Windows.Forms.TextBox()
        Me.btnServerSave = New System.Windows.Forms.Button()
        Me.lblServerName = New System.Windows.Forms.Label()
        Me.btnManageJobs = New System.Windows.Forms.Button()
        CType(Me.dgvAvailableJobs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(9, 31)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(384, 18)
        Me.lblStatus.TabIndex = 0
        '
        'lblAvailableJobs
        '
        Me.lblAvailableJobs.AutoSize = True
        Me.lblAvailableJobs.Location = New System.Drawing.Point(9, 55)
        Me.lblAvailableJobs.Name = "lblAvailableJobs"
        Me.lblAvailableJobs.Size = New System.Drawing.Size(75, 13)
        Me.lblAvailableJobs.TabIndex = 2
        Me.lblAvailableJobs.Text = "Available Jobs"
        '
        'dgvAvailableJobs
        '
        Me.dgvAvailableJobs.AllowUserToAddRows = False
        Me.dgvAvailableJobs.AllowUserToDeleteRows = False
        Me.dgvAvailableJobs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvAvailableJobs.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvAvailableJobs.Location = New System.Drawing.Point(12, 71)
        Me.dgvAvailableJobs.Name = "dgvAvailableJobs"
        Me.dgvAvailableJobs.ReadOnly = True
        Me.dgvAvailableJobs.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvAvailableJobs.Size = New System.Drawing.Size(813, 229)
        Me.dgvAvailableJobs.TabIndex = 3
        '
        'lblWelcome
        '
        Me.lblWelcome.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblWelcome.Location = New System.Drawing.Point(10, 10)
        Me.lblWelcome.Name = "lblWelcome"
        Me.lblWelcome.Size = New System.Drawing.Size(816, 18)
        Me.lblWelcome.TabIndex = 4
        Me.lblWelcome.Text = "Welcome to the ZENNOLIN SQL Server Job Control App.  This app provides a mechanism to " & _
            "start and stop SQL Server Agent Jobs."
        '
        'btnStopJob
        '
        Me.btnStopJob.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStopJob.Location = New System.Drawing.Point(751, 306)
        Me.btnStopJob.Name = "btnStopJob"
        Me.btnStopJob.Size = New System.Drawing.Size(75, 23)
        Me.btnStopJob.TabIndex = 5
        Me.btnStopJob.Text = "Stop Job"
        Me.btnStopJob.UseVisualStyleBackColor = True
        '
        'btnStartJob
        '
        Me.btnStartJob.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStartJob.Location = New System.Drawing.Point(670, 306)
        Me.btnStartJob.Name = "btnStartJob"
        Me.btnStartJob.Size = New System.Drawing.Size(75, 23)
        Me.btnStartJob.TabIndex = 6
        Me.btnStartJob.Text = "Start Job"
        Me.btnStartJob.UseVisualStyleBackColor = True
        '
        'btnRefresh
        '
        Me.btnRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRefresh.Location = New System.Drawing.Point(12, 306)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(75, 23)
        Me.btnRefresh.TabIndex = 7
        Me.btnRefresh.Text = "Refresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'txtActionLog
        '
        Me.txtActionLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtActionLog.Location = New System.Drawing.Point(12, 358)
        Me.txtActionLog.Multiline = True
        Me.txtActionLog.Name = "txtActionLog"
        Me.txtActionLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtActionLog.Size = New System.Drawing.Size(814, 246)
        Me.txtActionLog.TabIndex = 8
        '
        'lblActionLog
        '
        Me.lblActionLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblActionLog.AutoSize = True
        Me.lblActionLog.Location = New System.Drawing.Point(9, 342)
        Me.lblActionLog.Name = "lblActionLog"
        Me.lblActionLog.Size = New System.Drawing.Size(58, 13)
        Me.lblActionLog.TabIndex = 9
        Me.lblActionLog.Text = "Action Log"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Location = New System.Drawing.Point(751, 610)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(75, 23)
        Me.btnExit.TabIndex = 10
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnRebuildObjects
        '
        Me.btnRebuildObjects.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRebuildObjects.Location = New System.Drawing.Point(13, 610)
        Me.btnRebuildObjects.Name = "btnRebuildObjects"
        Me.btnRebuildObjects.Size = New System.Drawing.Size(223, 23)
        Me.btnRebuildObjects.TabIndex = 11
        Me.btnRebuildObjects.Text = "Drop-and-Recreate Objects in MSDB"
        Me.btnRebuildObjects.UseVisualStyleBackColor = True
        '
        'lblRebuild
        '
        Me.lblRebuild.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblRebuild.AutoSize = True
        Me.lblRebuild.Location = New System.Drawing.Point(242, 615)
        Me.lblRebuild.Name = "lblRebuild"
        Me.lblRebuild.Size = New System.Drawing.Size(404, 13)
        Me.lblRebuild.TabIndex = 12
        Me.lblRebuild.Text = "<-- This button is only visible to principals with CONTROL rights on msdb.dbo.sys" & _
            "jobs"
        '
        'btnManageUsers
        '
        Me.btnManageUsers.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnManageUsers.Location = New System.Drawing.Point(230, 306)
        Me.btnManageUsers.Name = "btnManageUsers"
        Me.btnManageUsers.Size = New System.Drawing.Size(100, 23)
        Me.btnManageUsers.TabIndex = 13
        Me.btnManageUsers.Text = "Manage Users"
        Me.btnManageUsers.UseVisualStyleBackColor = True
        '
        'txtServerName
        '
        Me.txtServerName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtServerName.Location = New System.Drawing.Point(472, 31)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Size = New System.Drawing.Size(273, 20)
        Me.txtServerName.TabIndex = 14
        '
        'btnServerSave
        '
        Me.btnServerSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnServerSave.Image = My.Resources.Resources.Save
        Me.btnServerSave.Location = New System.Drawing.Point(750, 28)
        Me.btnServerSave.Name = "btnServerSave"
        Me.btnServerSave.Size = New System.Drawing.Size(24, 24)
        Me.btnServerSave.TabIndex = 15
        Me.btnServerSave.UseVisualStyleBackColor = True
        '
        'lblServerName
        '
        Me.lblServerName.Location = New System.Drawing.Point(399, 31)
        Me.lblServerName.Name = "lblServerName"
        Me.lblServerName.Size = New System.Drawing.Size(70, 18)
        Me.lblServerName.TabIndex = 16
        Me.lblServerName.Text = "SQL Server:"
        Me.lblServerName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'btnManageJobs
        '
        Me.btnManageJobs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnManageJobs.Location = New System.Drawing.Point(336, 306)
        Me.btnManageJobs.Name = "btnManageJobs"
        Me.btnManageJobs.Size = New System.Drawing.Size(100, 23)
        Me.btnManageJobs.TabIndex = 17
        Me.btnManageJobs.Text = "Manage Jobs"
        Me.btnManageJobs.UseVisualStyleBackColor = True
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(837, 645)
        Me.Controls.Add(Me.btnManageJobs)
        Me.Controls.Add(Me.lblServerName)
        Me.Controls.Add(Me.btnServerSave)
        Me.Controls.Add(Me.txtServerName)
        Me.Controls.Add(Me.btnManageUsers)
        Me.Controls.Add(Me.lblRebuild)
        Me.Controls.Add(Me.btnRebuildObjects)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.lblActionLog)
        Me.Controls.Add(Me.txtActionLog)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.btnStartJob)
        Me.Controls.Add(Me.btnStopJob)
        Me.Controls.Add(Me.lblWelcome)
        Me.Controls.Add(Me.dgvAvailableJobs)
        Me.Controls.Add(Me.lblAvailableJobs)
        Me.Controls.Add(Me.lblStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Main"
        Me.Text = "ZENNOLIN SQL Server Job Control"
        CType(Me.dgvAvailableJobs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblAvailableJobs As System.Windows.Forms.Label
    Friend WithEvents dgvAvailableJobs As System.Windows.Forms.DataGridView
    Friend WithEvents lblWelcome As System.Windows.Forms.Label
    Friend WithEvents btnStopJob As System.Windows.Forms.Button
    Friend WithEvents btnStartJob As System.Windows.Forms.Button
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents txtActionLog As System.Windows.Forms.TextBox
    Friend WithEvents lblActionLog As System.Windows.Forms.Label
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnRebuildObjects As System.Windows.Forms.Button
    Friend WithEvents lblRebuild As System.Windows.Forms.Label
    Friend WithEvents btnManageUsers As System.Windows.Forms.Button
    Friend WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents btnServerSave As System.Windows.Forms.Button
    Friend WithEvents lblServerName As System.Windows.Forms.Label
    Friend WithEvents btnManageJobs As System.Windows.Forms.Button

End Class

Partial Class Form1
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.PullDataButton = New System.Windows.Forms.Button()
        Me.UpdateSAButton = New System.Windows.Forms.Button()
        Me.pullProfilesButton = New System.Windows.Forms.Button()
        Me.pushProfilesButton = New System.Windows.Forms.Button()
        Me.downloadSoftwareButton = New System.Windows.Forms.Button()
        Me.downloadUpdateButton = New System.Windows.Forms.Button()
        Me.convertLogExcelButton = New System.Windows.Forms.Button()
        Me.pullLogButton = New System.Windows.Forms.Button()
        Me.PushSettingsButton = New System.Windows.Forms.Button()
        Me.PullSettingsButton = New System.Windows.Forms.Button()
        Me.ChangeTimezoneButton = New System.Windows.Forms.Button()
        Me.ChangeTimeButton = New System.Windows.Forms.Button()
        Me.convertButton = New System.Windows.Forms.Button()
        Me.MTPPullButton = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InstallDriverToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InstalldbViewerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BasicToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdvancedADBToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteAfterPullToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BasicModeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdvancedModeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MoreHelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PullAndConvertButton = New System.Windows.Forms.Button()
        Me.OpenOutputButton = New System.Windows.Forms.Button()
        Me.downloadBetaButton = New System.Windows.Forms.Button()
        Me.downloadInstallBetaButton = New System.Windows.Forms.Button()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PullDataButton
        '
        resources.ApplyResources(Me.PullDataButton, "PullDataButton")
        Me.PullDataButton.Name = "PullDataButton"
        Me.PullDataButton.UseVisualStyleBackColor = True
        '
        'UpdateSAButton
        '
        resources.ApplyResources(Me.UpdateSAButton, "UpdateSAButton")
        Me.UpdateSAButton.Name = "UpdateSAButton"
        Me.UpdateSAButton.UseVisualStyleBackColor = True
        '
        'pullProfilesButton
        '
        resources.ApplyResources(Me.pullProfilesButton, "pullProfilesButton")
        Me.pullProfilesButton.Name = "pullProfilesButton"
        Me.pullProfilesButton.UseVisualStyleBackColor = True
        '
        'pushProfilesButton
        '
        resources.ApplyResources(Me.pushProfilesButton, "pushProfilesButton")
        Me.pushProfilesButton.Name = "pushProfilesButton"
        Me.pushProfilesButton.UseVisualStyleBackColor = True
        '
        'downloadSoftwareButton
        '
        resources.ApplyResources(Me.downloadSoftwareButton, "downloadSoftwareButton")
        Me.downloadSoftwareButton.Name = "downloadSoftwareButton"
        Me.downloadSoftwareButton.UseVisualStyleBackColor = True
        '
        'downloadUpdateButton
        '
        resources.ApplyResources(Me.downloadUpdateButton, "downloadUpdateButton")
        Me.downloadUpdateButton.Name = "downloadUpdateButton"
        Me.downloadUpdateButton.UseVisualStyleBackColor = True
        '
        'convertLogExcelButton
        '
        resources.ApplyResources(Me.convertLogExcelButton, "convertLogExcelButton")
        Me.convertLogExcelButton.Name = "convertLogExcelButton"
        Me.convertLogExcelButton.UseVisualStyleBackColor = True
        '
        'pullLogButton
        '
        resources.ApplyResources(Me.pullLogButton, "pullLogButton")
        Me.pullLogButton.Name = "pullLogButton"
        Me.pullLogButton.UseVisualStyleBackColor = True
        '
        'PushSettingsButton
        '
        resources.ApplyResources(Me.PushSettingsButton, "PushSettingsButton")
        Me.PushSettingsButton.Name = "PushSettingsButton"
        Me.PushSettingsButton.UseVisualStyleBackColor = True
        '
        'PullSettingsButton
        '
        resources.ApplyResources(Me.PullSettingsButton, "PullSettingsButton")
        Me.PullSettingsButton.Name = "PullSettingsButton"
        Me.PullSettingsButton.UseVisualStyleBackColor = True
        '
        'ChangeTimezoneButton
        '
        resources.ApplyResources(Me.ChangeTimezoneButton, "ChangeTimezoneButton")
        Me.ChangeTimezoneButton.Name = "ChangeTimezoneButton"
        Me.ChangeTimezoneButton.UseVisualStyleBackColor = True
        '
        'ChangeTimeButton
        '
        resources.ApplyResources(Me.ChangeTimeButton, "ChangeTimeButton")
        Me.ChangeTimeButton.Name = "ChangeTimeButton"
        Me.ChangeTimeButton.UseVisualStyleBackColor = True
        '
        'convertButton
        '
        resources.ApplyResources(Me.convertButton, "convertButton")
        Me.convertButton.Name = "convertButton"
        Me.convertButton.UseVisualStyleBackColor = True
        '
        'MTPPullButton
        '
        resources.ApplyResources(Me.MTPPullButton, "MTPPullButton")
        Me.MTPPullButton.Name = "MTPPullButton"
        Me.MTPPullButton.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.GripMargin = New System.Windows.Forms.Padding(2, 2, 0, 2)
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ModeToolStripMenuItem, Me.DeleteToolStripMenuItem, Me.ViewerToolStripMenuItem, Me.HelpToolStripMenuItem})
        resources.ApplyResources(Me.MenuStrip1, "MenuStrip1")
        Me.MenuStrip1.Name = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InstallDriverToolStripMenuItem, Me.InstalldbViewerToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        resources.ApplyResources(Me.FileToolStripMenuItem, "FileToolStripMenuItem")
        '
        'InstallDriverToolStripMenuItem
        '
        Me.InstallDriverToolStripMenuItem.Name = "InstallDriverToolStripMenuItem"
        resources.ApplyResources(Me.InstallDriverToolStripMenuItem, "InstallDriverToolStripMenuItem")
        '
        'InstalldbViewerToolStripMenuItem
        '
        Me.InstalldbViewerToolStripMenuItem.Name = "InstalldbViewerToolStripMenuItem"
        resources.ApplyResources(Me.InstalldbViewerToolStripMenuItem, "InstalldbViewerToolStripMenuItem")
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        resources.ApplyResources(Me.ExitToolStripMenuItem, "ExitToolStripMenuItem")
        '
        'ModeToolStripMenuItem
        '
        Me.ModeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BasicToolStripMenuItem, Me.AdvancedADBToolStripMenuItem})
        Me.ModeToolStripMenuItem.Name = "ModeToolStripMenuItem"
        resources.ApplyResources(Me.ModeToolStripMenuItem, "ModeToolStripMenuItem")
        '
        'BasicToolStripMenuItem
        '
        Me.BasicToolStripMenuItem.Name = "BasicToolStripMenuItem"
        resources.ApplyResources(Me.BasicToolStripMenuItem, "BasicToolStripMenuItem")
        '
        'AdvancedADBToolStripMenuItem
        '
        Me.AdvancedADBToolStripMenuItem.Name = "AdvancedADBToolStripMenuItem"
        resources.ApplyResources(Me.AdvancedADBToolStripMenuItem, "AdvancedADBToolStripMenuItem")
        '
        'DeleteToolStripMenuItem
        '
        Me.DeleteToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeleteAfterPullToolStripMenuItem})
        Me.DeleteToolStripMenuItem.Name = "DeleteToolStripMenuItem"
        resources.ApplyResources(Me.DeleteToolStripMenuItem, "DeleteToolStripMenuItem")
        '
        'DeleteAfterPullToolStripMenuItem
        '
        Me.DeleteAfterPullToolStripMenuItem.CheckOnClick = True
        Me.DeleteAfterPullToolStripMenuItem.Name = "DeleteAfterPullToolStripMenuItem"
        resources.ApplyResources(Me.DeleteAfterPullToolStripMenuItem, "DeleteAfterPullToolStripMenuItem")
        '
        'ViewerToolStripMenuItem
        '
        Me.ViewerToolStripMenuItem.Name = "ViewerToolStripMenuItem"
        resources.ApplyResources(Me.ViewerToolStripMenuItem, "ViewerToolStripMenuItem")
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BasicModeToolStripMenuItem, Me.AdvancedModeToolStripMenuItem, Me.MoreHelpToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        resources.ApplyResources(Me.HelpToolStripMenuItem, "HelpToolStripMenuItem")
        '
        'BasicModeToolStripMenuItem
        '
        Me.BasicModeToolStripMenuItem.Name = "BasicModeToolStripMenuItem"
        resources.ApplyResources(Me.BasicModeToolStripMenuItem, "BasicModeToolStripMenuItem")
        '
        'AdvancedModeToolStripMenuItem
        '
        Me.AdvancedModeToolStripMenuItem.Name = "AdvancedModeToolStripMenuItem"
        resources.ApplyResources(Me.AdvancedModeToolStripMenuItem, "AdvancedModeToolStripMenuItem")
        '
        'MoreHelpToolStripMenuItem
        '
        Me.MoreHelpToolStripMenuItem.Name = "MoreHelpToolStripMenuItem"
        resources.ApplyResources(Me.MoreHelpToolStripMenuItem, "MoreHelpToolStripMenuItem")
        '
        'PullAndConvertButton
        '
        resources.ApplyResources(Me.PullAndConvertButton, "PullAndConvertButton")
        Me.PullAndConvertButton.Name = "PullAndConvertButton"
        Me.PullAndConvertButton.UseVisualStyleBackColor = True
        '
        'OpenOutputButton
        '
        resources.ApplyResources(Me.OpenOutputButton, "OpenOutputButton")
        Me.OpenOutputButton.Name = "OpenOutputButton"
        Me.OpenOutputButton.UseVisualStyleBackColor = True
        '
        'downloadBetaButton
        '
        resources.ApplyResources(Me.downloadBetaButton, "downloadBetaButton")
        Me.downloadBetaButton.Name = "downloadBetaButton"
        Me.downloadBetaButton.UseVisualStyleBackColor = True
        '
        'downloadInstallBetaButton
        '
        resources.ApplyResources(Me.downloadInstallBetaButton, "downloadInstallBetaButton")
        Me.downloadInstallBetaButton.Name = "downloadInstallBetaButton"
        Me.downloadInstallBetaButton.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AllowDrop = True
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.downloadInstallBetaButton)
        Me.Controls.Add(Me.downloadBetaButton)
        Me.Controls.Add(Me.PullAndConvertButton)
        Me.Controls.Add(Me.MTPPullButton)
        Me.Controls.Add(Me.convertButton)
        Me.Controls.Add(Me.ChangeTimezoneButton)
        Me.Controls.Add(Me.ChangeTimeButton)
        Me.Controls.Add(Me.PushSettingsButton)
        Me.Controls.Add(Me.PullSettingsButton)
        Me.Controls.Add(Me.convertLogExcelButton)
        Me.Controls.Add(Me.pullLogButton)
        Me.Controls.Add(Me.downloadUpdateButton)
        Me.Controls.Add(Me.downloadSoftwareButton)
        Me.Controls.Add(Me.pushProfilesButton)
        Me.Controls.Add(Me.pullProfilesButton)
        Me.Controls.Add(Me.UpdateSAButton)
        Me.Controls.Add(Me.PullDataButton)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.OpenOutputButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PullDataButton As System.Windows.Forms.Button
    Friend WithEvents UpdateSAButton As System.Windows.Forms.Button
    Friend WithEvents pullProfilesButton As System.Windows.Forms.Button
    Friend WithEvents pushProfilesButton As System.Windows.Forms.Button
    Friend WithEvents downloadSoftwareButton As System.Windows.Forms.Button
    Friend WithEvents downloadUpdateButton As System.Windows.Forms.Button
    Friend WithEvents convertLogExcelButton As System.Windows.Forms.Button
    Friend WithEvents pullLogButton As System.Windows.Forms.Button
    Friend WithEvents PushSettingsButton As System.Windows.Forms.Button
    Friend WithEvents PullSettingsButton As System.Windows.Forms.Button
    Friend WithEvents ChangeTimezoneButton As System.Windows.Forms.Button
    Friend WithEvents ChangeTimeButton As System.Windows.Forms.Button
    Friend WithEvents convertButton As System.Windows.Forms.Button
    Friend WithEvents MTPPullButton As System.Windows.Forms.Button
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BasicToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AdvancedADBToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PullAndConvertButton As System.Windows.Forms.Button
    Friend WithEvents OpenOutputButton As System.Windows.Forms.Button
    Friend WithEvents DeleteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteAfterPullToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents downloadBetaButton As System.Windows.Forms.Button
    Friend WithEvents downloadInstallBetaButton As System.Windows.Forms.Button
    Friend WithEvents InstallDriverToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BasicModeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FUpdateData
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
        Me.butCancel = New System.Windows.Forms.Button()
        Me.butOK = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkBackupFiles = New System.Windows.Forms.CheckBox()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.txtbackupPath = New System.Windows.Forms.TextBox()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.SuspendLayout()
        '
        'butCancel
        '
        Me.butCancel.BackColor = System.Drawing.SystemColors.Control
        Me.butCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.butCancel.Location = New System.Drawing.Point(376, 96)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.AccessibleName = "butCancel"
        Me.butCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.butCancel.Size = New System.Drawing.Size(75, 25)
        Me.butCancel.TabIndex = 2
        Me.butCancel.Text = "Cancel"
        Me.butCancel.UseVisualStyleBackColor = True
        '
        'butOK
        '
        Me.butOK.BackColor = System.Drawing.SystemColors.Control
        Me.butOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.butOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.butOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.butOK.Location = New System.Drawing.Point(296, 96)
        Me.butOK.Name = "butOK"
        Me.butOK.AccessibleName = "butOK"
        Me.butOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.butOK.Size = New System.Drawing.Size(75, 25)
        Me.butOK.TabIndex = 3
        Me.butOK.Text = "OK"
        Me.butOK.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.AccessibleName = "Label1"
        Me.Label1.Size = New System.Drawing.Size(331, 26)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Your database need to migrate to compatible with the curent version." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " "
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(25, 47)
        Me.Label2.Name = "Label2"
        Me.Label2.AccessibleName = "Label2"
        Me.Label2.Size = New System.Drawing.Size(102, 13)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = "Location for backup"
        '
        'chkBackupFiles
        '
        Me.chkBackupFiles.AutoSize = True
        Me.chkBackupFiles.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkBackupFiles.Checked = True
        Me.chkBackupFiles.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBackupFiles.Location = New System.Drawing.Point(10, 27)
        Me.chkBackupFiles.Name = "chkBackupFiles"
        Me.chkBackupFiles.AccessibleName = "chkBackupFiles"
        Me.chkBackupFiles.Size = New System.Drawing.Size(186, 17)
        Me.chkBackupFiles.TabIndex = 20
        Me.chkBackupFiles.Text = "Create a backup before migrating."
        Me.chkBackupFiles.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkBackupFiles.UseVisualStyleBackColor = True
        '
        'cmdBrowse
        '
        Me.cmdBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBrowse.Location = New System.Drawing.Point(376, 59)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.AccessibleName = "cmdBrowse"
        Me.cmdBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdBrowse.Size = New System.Drawing.Size(75, 25)
        Me.cmdBrowse.TabIndex = 23
        Me.cmdBrowse.Text = "Browse..."
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'txtbackupPath
        '
        Me.txtbackupPath.AcceptsReturn = True
        Me.txtbackupPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtbackupPath.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtbackupPath.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtbackupPath.Location = New System.Drawing.Point(28, 63)
        Me.txtbackupPath.MaxLength = 0
        Me.txtbackupPath.Name = "txtbackupPath"
        Me.txtbackupPath.AccessibleName = "txtbackupPath"
        Me.txtbackupPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtbackupPath.Size = New System.Drawing.Size(342, 20)
        Me.txtbackupPath.TabIndex = 22
        '
        'FUpdateData
        '
        Me.AcceptButton = Me.butOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.butCancel
        Me.ClientSize = New System.Drawing.Size(460, 130)
        Me.Controls.Add(Me.chkBackupFiles)
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.txtbackupPath)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.butOK)
        Me.Controls.Add(Me.Label2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FUpdateData"
        Me.AccessibleName = "FUpdateData"
        Me.Text = "Migrate Data"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents butCancel As System.Windows.Forms.Button
    Public WithEvents butOK As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkBackupFiles As System.Windows.Forms.CheckBox
    Public WithEvents cmdBrowse As System.Windows.Forms.Button
    Public WithEvents txtbackupPath As System.Windows.Forms.TextBox
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
End Class

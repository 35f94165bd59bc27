<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.btnExportAll = New System.Windows.Forms.Button()
        Me.OpenDlg = New System.Windows.Forms.OpenFileDialog()
        Me.FolderDlg = New System.Windows.Forms.FolderBrowserDialog()
        Me.ExportProgressBar = New System.Windows.Forms.ProgressBar()
        Me.labStatus = New System.Windows.Forms.Label()
        Me.cbNoBaseAnim = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btnOpen
        '
        Me.btnOpen.Location = New System.Drawing.Point(12, 12)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(103, 82)
        Me.btnOpen.TabIndex = 0
        Me.btnOpen.Text = "Open"
        Me.btnOpen.UseVisualStyleBackColor = True
        '
        'btnExportAll
        '
        Me.btnExportAll.Location = New System.Drawing.Point(121, 12)
        Me.btnExportAll.Name = "btnExportAll"
        Me.btnExportAll.Size = New System.Drawing.Size(103, 82)
        Me.btnExportAll.TabIndex = 0
        Me.btnExportAll.Text = "Export all"
        Me.btnExportAll.UseVisualStyleBackColor = True
        '
        'OpenDlg
        '
        Me.OpenDlg.Filter = "Unreal Engine packages|*.unr;*.ut2;*.un2;*.usa;*.utx;*.umx;*.uax;*.u;*.usm;*.usx;*" & _
            ".ukx;*.upx|All files|*.*"
        '
        'ExportProgressBar
        '
        Me.ExportProgressBar.Location = New System.Drawing.Point(12, 123)
        Me.ExportProgressBar.Name = "ExportProgressBar"
        Me.ExportProgressBar.Size = New System.Drawing.Size(212, 23)
        Me.ExportProgressBar.TabIndex = 1
        '
        'labStatus
        '
        Me.labStatus.AutoSize = True
        Me.labStatus.Location = New System.Drawing.Point(12, 156)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(0, 13)
        Me.labStatus.TabIndex = 2
        '
        'cbNoBaseAnim
        '
        Me.cbNoBaseAnim.AutoSize = True
        Me.cbNoBaseAnim.Location = New System.Drawing.Point(12, 100)
        Me.cbNoBaseAnim.Name = "cbNoBaseAnim"
        Me.cbNoBaseAnim.Size = New System.Drawing.Size(143, 17)
        Me.cbNoBaseAnim.TabIndex = 3
        Me.cbNoBaseAnim.Text = "Don't save 'All' animation"
        Me.cbNoBaseAnim.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(239, 180)
        Me.Controls.Add(Me.cbNoBaseAnim)
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.ExportProgressBar)
        Me.Controls.Add(Me.btnExportAll)
        Me.Controls.Add(Me.btnOpen)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "U2E3SkeletalExtract"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents btnExportAll As System.Windows.Forms.Button
    Friend WithEvents OpenDlg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents FolderDlg As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ExportProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents labStatus As System.Windows.Forms.Label
    Friend WithEvents cbNoBaseAnim As System.Windows.Forms.CheckBox

End Class

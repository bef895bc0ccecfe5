<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGenerateChangesReport
    Inherits J2.myBaseForm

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
        Me.btnGenerateChangesReport = New J2.myButton()
        Me.pbReportProgress = New J2.myProgressBar()
        Me.SuspendLayout()
        '
        'btnGenerateChangesReport
        '
        Me.btnGenerateChangesReport.AutoSize = True
        Me.btnGenerateChangesReport.Location = New System.Drawing.Point(307, 70)
        Me.btnGenerateChangesReport.Name = "btnGenerateChangesReport"
        Me.btnGenerateChangesReport.Size = New System.Drawing.Size(141, 25)
        Me.btnGenerateChangesReport.TabIndex = 4
        Me.btnGenerateChangesReport.Text = "Generate Changes Report"
        Me.btnGenerateChangesReport.UseVisualStyleBackColor = True
        '
        'pbReportProgress
        '
        Me.pbReportProgress.Location = New System.Drawing.Point(12, 31)
        Me.pbReportProgress.Name = "pbReportProgress"
        Me.pbReportProgress.Size = New System.Drawing.Size(436, 23)
        Me.pbReportProgress.TabIndex = 5
        '
        'frmGenerateChangesReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(460, 107)
        Me.Controls.Add(Me.pbReportProgress)
        Me.Controls.Add(Me.btnGenerateChangesReport)
        Me.Name = "frmGenerateChangesReport"
        Me.SecurityLevel = J2.myBaseForm.enumFormSecurityLevel.None
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Generate Changes Report"
        Me.UserLevel = J2.User.UserLevelFlag.Support
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnGenerateChangesReport As J2.myButton
    Friend WithEvents pbReportProgress As J2.myProgressBar
End Class

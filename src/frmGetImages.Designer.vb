<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGetImages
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGetImages))
        Me.dtpDateFrom = New J2.myDateTimePicker()
        Me.MyLabel1 = New J2.myLabel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.pbImages = New J2.myProgressBar()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnCancel = New J2.myCommonButton()
        Me.btnDone = New J2.myCommonButton()
        Me.btnGetImages = New J2.myButton()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'dtpDateFrom
        '
        Me.dtpDateFrom.DefaultTS = System.TimeSpan.Parse("00:00:00")
        Me.dtpDateFrom.Location = New System.Drawing.Point(235, 3)
        Me.dtpDateFrom.Name = "dtpDateFrom"
        Me.dtpDateFrom.ScrollBars = System.Windows.Forms.ScrollBars.Horizontal
        Me.dtpDateFrom.Size = New System.Drawing.Size(95, 20)
        Me.dtpDateFrom.TabIndex = 0
        Me.dtpDateFrom.TextType.RegExOnLine = resources.GetString("dtpDateFrom.TextType.RegExOnLine")
        Me.dtpDateFrom.TextType.Type = "Custom"
        '
        'MyLabel1
        '
        Me.MyLabel1.AutoSize = True
        Me.MyLabel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MyLabel1.Location = New System.Drawing.Point(3, 6)
        Me.MyLabel1.Margin = New System.Windows.Forms.Padding(3, 6, 3, 0)
        Me.MyLabel1.Name = "MyLabel1"
        Me.MyLabel1.Size = New System.Drawing.Size(226, 25)
        Me.MyLabel1.TabIndex = 1
        Me.MyLabel1.Text = "Get images for stock cards created on or after:"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.MyLabel1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.dtpDateFrom, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.pbImages, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.btnGetImages, 2, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(460, 107)
        Me.TableLayoutPanel1.TabIndex = 2
        '
        'pbImages
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.pbImages, 3)
        Me.pbImages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pbImages.Location = New System.Drawing.Point(3, 34)
        Me.pbImages.Name = "pbImages"
        Me.pbImages.Size = New System.Drawing.Size(454, 5)
        Me.pbImages.TabIndex = 2
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.AutoSize = True
        Me.TableLayoutPanel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel1.SetColumnSpan(Me.TableLayoutPanel2, 3)
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.Controls.Add(Me.btnCancel, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.btnDone, 0, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 42)
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(460, 65)
        Me.TableLayoutPanel2.TabIndex = 3
        '
        'btnCancel
        '
        Me.btnCancel.AutoSize = True
        Me.btnCancel.CommonButtonText = J2.myCommonButton.enumCommonButtons.btnCancelNoShortcutNoKey
        Me.btnCancel.Location = New System.Drawing.Point(382, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnDone
        '
        Me.btnDone.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDone.AutoSize = True
        Me.btnDone.CommonButtonText = J2.myCommonButton.enumCommonButtons.btnDone
        Me.btnDone.Location = New System.Drawing.Point(301, 3)
        Me.btnDone.Name = "btnDone"
        Me.btnDone.Size = New System.Drawing.Size(75, 25)
        Me.btnDone.TabIndex = 0
        Me.btnDone.UseVisualStyleBackColor = True
        '
        'btnGetImages
        '
        Me.btnGetImages.AutoSize = True
        Me.btnGetImages.Location = New System.Drawing.Point(382, 3)
        Me.btnGetImages.Name = "btnGetImages"
        Me.btnGetImages.Size = New System.Drawing.Size(75, 25)
        Me.btnGetImages.TabIndex = 4
        Me.btnGetImages.Text = "Get Images"
        Me.btnGetImages.UseVisualStyleBackColor = True
        '
        'frmGetImages
        '
        Me.AcceptButton = Me.btnDone
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(460, 107)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "frmGetImages"
        Me.SecurityLevel = J2.myBaseForm.enumFormSecurityLevel.NoSecurity
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Get Images"
        Me.UserLevel = CType((((J2.User.UserLevelFlag.boolAdministrator Or J2.User.UserLevelFlag.boolBrowse) _
            Or J2.User.UserLevelFlag.boolEdit) _
            Or J2.User.UserLevelFlag.boolData), J2.User.UserLevelFlag)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dtpDateFrom As J2.myDateTimePicker
    Friend WithEvents MyLabel1 As J2.myLabel
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents pbImages As J2.myProgressBar
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents btnCancel As J2.myCommonButton
    Friend WithEvents btnDone As J2.myCommonButton
    Friend WithEvents btnGetImages As J2.myButton
End Class

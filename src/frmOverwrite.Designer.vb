<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOverwrite
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOverwrite))
		Me.lblMessage = New System.Windows.Forms.Label()
		Me.btnOverwrite = New System.Windows.Forms.Button()
		Me.btnSkip = New System.Windows.Forms.Button()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.chkEver = New System.Windows.Forms.CheckBox()
		Me.btnBackup = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'lblMessage
		'
		Me.lblMessage.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.lblMessage.Location = New System.Drawing.Point(26, 46)
		Me.lblMessage.Margin = New System.Windows.Forms.Padding(7, 0, 7, 0)
		Me.lblMessage.Name = "lblMessage"
		Me.lblMessage.Size = New System.Drawing.Size(1146, 138)
		Me.lblMessage.TabIndex = 0
		'
		'btnOverwrite
		'
		Me.btnOverwrite.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btnOverwrite.Location = New System.Drawing.Point(61, 206)
		Me.btnOverwrite.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
		Me.btnOverwrite.Name = "btnOverwrite"
		Me.btnOverwrite.Size = New System.Drawing.Size(158, 58)
		Me.btnOverwrite.TabIndex = 1
		Me.btnOverwrite.Text = "上書き"
		Me.btnOverwrite.UseVisualStyleBackColor = True
		'
		'btnSkip
		'
		Me.btnSkip.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btnSkip.Location = New System.Drawing.Point(605, 206)
		Me.btnSkip.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
		Me.btnSkip.Name = "btnSkip"
		Me.btnSkip.Size = New System.Drawing.Size(158, 58)
		Me.btnSkip.TabIndex = 3
		Me.btnSkip.Text = "スキップ"
		Me.btnSkip.UseVisualStyleBackColor = True
		'
		'btnCancel
		'
		Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btnCancel.Location = New System.Drawing.Point(813, 206)
		Me.btnCancel.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(321, 58)
		Me.btnCancel.TabIndex = 4
		Me.btnCancel.Text = "インストールのキャンセル"
		Me.btnCancel.UseVisualStyleBackColor = True
		'
		'chkEver
		'
		Me.chkEver.AutoSize = True
		Me.chkEver.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.chkEver.Location = New System.Drawing.Point(405, 296)
		Me.chkEver.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
		Me.chkEver.Name = "chkEver"
		Me.chkEver.Size = New System.Drawing.Size(334, 29)
		Me.chkEver.TabIndex = 5
		Me.chkEver.Text = "以降のファイルに同じ処理を行う"
		Me.chkEver.UseVisualStyleBackColor = True
		'
		'btnBackup
		'
		Me.btnBackup.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btnBackup.Location = New System.Drawing.Point(251, 206)
		Me.btnBackup.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
		Me.btnBackup.Name = "btnBackup"
		Me.btnBackup.Size = New System.Drawing.Size(321, 58)
		Me.btnBackup.TabIndex = 2
		Me.btnBackup.Text = "バックアップを残して上書き"
		Me.btnBackup.UseVisualStyleBackColor = True
		'
		'frmOverwrite
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(13.0!, 24.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(1198, 368)
		Me.Controls.Add(Me.btnBackup)
		Me.Controls.Add(Me.chkEver)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.btnSkip)
		Me.Controls.Add(Me.btnOverwrite)
		Me.Controls.Add(Me.lblMessage)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmOverwrite"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "[上書きの確認]"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents lblMessage As Label
	Friend WithEvents btnOverwrite As Button
	Friend WithEvents btnSkip As Button
	Friend WithEvents btnCancel As Button
	Friend WithEvents chkEver As CheckBox
	Friend WithEvents btnBackup As Button
End Class

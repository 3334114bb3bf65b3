<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.FolderLabel = New System.Windows.Forms.Label
        Me.FolderText = New System.Windows.Forms.TextBox
        Me.BookNameLabel = New System.Windows.Forms.Label
        Me.BookNameText = New System.Windows.Forms.TextBox
        Me.RunButton = New System.Windows.Forms.Button
        Me.csvtext = New System.Windows.Forms.TextBox
        Me.SaveButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'FolderLabel
        '
        Me.FolderLabel.AutoSize = True
        Me.FolderLabel.Location = New System.Drawing.Point(12, 15)
        Me.FolderLabel.Name = "FolderLabel"
        Me.FolderLabel.Text = "作成先フォルダ"
        '
        'FolderText
        '
        Me.FolderText.Location = New System.Drawing.Point(110, 12)
        Me.FolderText.Name = "FolderText"
        Me.FolderText.Size = New System.Drawing.Size(360, 19)
        Me.FolderText.TabIndex = 0
        '
        'BookNameLabel
        '
        Me.BookNameLabel.AutoSize = True
        Me.BookNameLabel.Location = New System.Drawing.Point(12, 43)
        Me.BookNameLabel.Name = "BookNameLabel"
        Me.BookNameLabel.Text = "新規ブック名"
        '
        'BookNameText
        '
        Me.BookNameText.Location = New System.Drawing.Point(110, 40)
        Me.BookNameText.Name = "BookNameText"
        Me.BookNameText.Size = New System.Drawing.Size(240, 19)
        Me.BookNameText.TabIndex = 1
        '
        'RunButton
        '
        Me.RunButton.Location = New System.Drawing.Point(370, 38)
        Me.RunButton.Name = "RunButton"
        Me.RunButton.Size = New System.Drawing.Size(100, 23)
        Me.RunButton.TabIndex = 2
        Me.RunButton.Text = "コピー・再リンク"
        '
        'csvtext
        '
        Me.csvtext.Location = New System.Drawing.Point(12, 70)
        Me.csvtext.Multiline = True
        Me.csvtext.Name = "csvtext"
        Me.csvtext.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.csvtext.Size = New System.Drawing.Size(458, 250)
        Me.csvtext.TabIndex = 3
        '
        'SaveButton
        '
        Me.SaveButton.Location = New System.Drawing.Point(370, 330)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(100, 23)
        Me.SaveButton.TabIndex = 4
        Me.SaveButton.Text = "ログ保存"
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(484, 365)
        Me.Controls.Add(Me.FolderLabel)
        Me.Controls.Add(Me.FolderText)
        Me.Controls.Add(Me.BookNameLabel)
        Me.Controls.Add(Me.BookNameText)
        Me.Controls.Add(Me.RunButton)
        Me.Controls.Add(Me.csvtext)
        Me.Controls.Add(Me.SaveButton)
        Me.Name = "Form1"
        Me.Text = "ブックのコピー・イラスト再リンク"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FolderLabel As System.Windows.Forms.Label
    Friend WithEvents FolderText As System.Windows.Forms.TextBox
    Friend WithEvents BookNameLabel As System.Windows.Forms.Label
    Friend WithEvents BookNameText As System.Windows.Forms.TextBox
    Friend WithEvents RunButton As System.Windows.Forms.Button
    Friend WithEvents csvtext As System.Windows.Forms.TextBox
    Friend WithEvents SaveButton As System.Windows.Forms.Button
End Class

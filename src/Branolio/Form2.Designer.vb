Namespace Branolio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.ColumnNo = New System.Windows.Forms.ColumnHeader()
        Me.ColumnEnzan = New System.Windows.Forms.ColumnHeader()
        Me.ColumnMondai = New System.Windows.Forms.ColumnHeader()
        Me.ColumnKaitou = New System.Windows.Forms.ColumnHeader()
        Me.ColumnSeikai = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHantei = New System.Windows.Forms.ColumnHeader()
        Me.ColumnJikan = New System.Windows.Forms.ColumnHeader()
        Me.ColumnTokuten = New System.Windows.Forms.ColumnHeader()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ListView1
        '
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnNo, Me.ColumnEnzan, Me.ColumnMondai, Me.ColumnKaitou, Me.ColumnSeikai, Me.ColumnHantei, Me.ColumnJikan, Me.ColumnTokuten})
        Me.ListView1.FullRowSelect = True
        Me.ListView1.GridLines = True
        Me.ListView1.Location = New System.Drawing.Point(12, 64)
        Me.ListView1.MultiSelect = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(656, 300)
        Me.ListView1.TabIndex = 0
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'ColumnNo
        '
        Me.ColumnNo.Text = "No"
        Me.ColumnNo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnNo.Width = 44
        '
        'ColumnEnzan
        '
        Me.ColumnEnzan.Text = "演算"
        Me.ColumnEnzan.Width = 100
        '
        'ColumnMondai
        '
        Me.ColumnMondai.Text = "問題"
        Me.ColumnMondai.Width = 190
        '
        'ColumnKaitou
        '
        Me.ColumnKaitou.Text = "解答"
        Me.ColumnKaitou.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnKaitou.Width = 64
        '
        'ColumnSeikai
        '
        Me.ColumnSeikai.Text = "正解"
        Me.ColumnSeikai.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnSeikai.Width = 64
        '
        'ColumnHantei
        '
        Me.ColumnHantei.Text = "判定"
        Me.ColumnHantei.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHantei.Width = 52
        '
        'ColumnJikan
        '
        Me.ColumnJikan.Text = "時間(秒)"
        Me.ColumnJikan.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnJikan.Width = 76
        '
        'ColumnTokuten
        '
        Me.ColumnTokuten.Text = "得点"
        Me.ColumnTokuten.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnTokuten.Width = 56
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("ＭＳ ゴシック", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Red
        Me.Label1.Location = New System.Drawing.Point(12, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 27)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "0 点"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(200, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(160, 16)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = ""
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(318, 376)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(110, 32)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "保存(&S)"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(438, 376)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(110, 32)
        Me.Button2.TabIndex = 4
        Me.Button2.Text = "印刷(&P)"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.Location = New System.Drawing.Point(558, 376)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(110, 32)
        Me.Button3.TabIndex = 5
        Me.Button3.Text = "閉じる(&C)"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Form2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button3
        Me.ClientSize = New System.Drawing.Size(680, 420)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ListView1)
        Me.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form2"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "成績"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents ColumnNo As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnEnzan As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnMondai As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnKaitou As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnSeikai As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHantei As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnJikan As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnTokuten As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
End Class
End Namespace

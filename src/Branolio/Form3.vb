' Edits the seven operand digit counts shared through Module1. Load copies the globals into the
' spin boxes. OK copies them back, rewrites Branolio.ini with them and sets Form1's kana checkbox
' to match. Cancel closes without touching the globals or the file, so only OK changes anything.
Option Explicit On

Namespace Branolio
Public Class Form3

#Region "フォームロード"
    Private Sub Form3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Each Integer global becomes the Decimal Value, and a count outside a box's Minimum to
        ' Maximum range throws here.
        NumericUpDown1.Value = Tasu
        NumericUpDown2.Value = Hikareru
        NumericUpDown3.Value = Hiku
        NumericUpDown4.Value = Kakerareru
        NumericUpDown5.Value = Kakeru
        NumericUpDown6.Value = Warareru
        NumericUpDown7.Value = Waru
    End Sub
#End Region

#Region "OK"
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim f As Integer

        ' At most 4 digits keeps Kakerareru + Kakeru below 10, so n * m cannot overflow.
        Tasu = NumericUpDown1.Value
        Hikareru = NumericUpDown2.Value
        Hiku = NumericUpDown3.Value
        Kakerareru = NumericUpDown4.Value
        Kakeru = NumericUpDown5.Value
        Warareru = NumericUpDown6.Value
        Waru = NumericUpDown7.Value

        ' The same path string and order as Form1_Load, so that the next start reads this file.
        f = FreeFile()
        ' OpenMode.Output replaces any existing file, so the ini holds only these seven values.
        Microsoft.VisualBasic.FileOpen(f, Application.StartupPath & "\Branolio.ini", OpenMode.Output)
        Write(f, Tasu)
        Write(f, Hikareru)
        Write(f, Hiku)
        Write(f, Kakerareru)
        Write(f, Kakeru)
        Write(f, Warareru)
        Write(f, Waru)
        FileClose(f)

        '100以上は「かな」を表示できません（Form1_Load と同じ決まり）
        If (Tasu > 3) Or (Hikareru > 3) Or (Hiku > 3) Or (Kakerareru > 3) Or (Kakeru > 3) Or (Warareru > 3) Or (Waru > 3) Then
            ' The box is unticked before it is disabled, so a greyed-out box is never left
            ' checked.
            Form1.CheckBox1.Checked = False
            Form1.CheckBox1.Enabled = False
        Else
            ' Only Enabled is restored; Checked stays as it was.
            Form1.CheckBox1.Enabled = True
        End If

        Me.Close()
    End Sub
#End Region

#Region "キャンセル"
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
#End Region

End Class
End Namespace

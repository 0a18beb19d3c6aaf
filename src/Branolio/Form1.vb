' Runs a timed mental-arithmetic drill on one form. Button1 makes a random problem from the
' operations chosen in ComboBox1, with operand sizes read from Branolio.ini at load (or written
' there as defaults), and starts Timer1. Button2 stops the timer, checks the typed answer against
' Kotae, draws a red circle or cross straight onto the form, and stores the row at index Cnt in
' the Enzan, Mondai, Seikai, Kaitou, Hantei and Jikan arrays. When the run ends, Form2 is shown as
' a dialog. The same arrays can be refilled from a saved CSV file. MondaiHyouki draws the current
' problem as digits or kana.
Option Explicit On 

Imports System.Drawing
Imports Microsoft.VisualBasic

Namespace Branolio
Public Class Form1

#Region "グローバル変数"
    Private FName As String                  '開くファイル名
    Private Question As String = ""          '問題
    Private Enzanshi As String = ""          'ひらがな演算子（表示用）
    ''' <summary>
    ''' Correct answer for the current problem; Button2 compares the typed value against it.
    ''' </summary>
    Private Kotae As Integer                 '答
    ''' <summary>
    ''' Operands of the current problem; MondaiHyouki reads them as Me.n and Me.m because it has a
    ''' local n of its own.
    ''' </summary>
    Private n, m As Integer                  '出題数値
    Private g As Graphics                    'フォームに直接書くため
    Private BPen As Pen                      '赤ペン
    Private Img1, Img2 As Image
    ''' <summary>
    ''' Counts Timer1 ticks; it is divided by 10 for the seconds shown and stored, so ten ticks
    ''' count as one second.
    ''' </summary>
    Private TimeShock As Integer             '経過した時間
#End Region

#Region "フォームロード"
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The Graphics and pen live for the whole form and are disposed in Form1_FormClosed.
        g = Me.CreateGraphics
        BPen = New Pen(Color.Red, 8)

        Randomize()

        Img1 = My.Resources.P23
        Img2 = My.Resources.P25

        SetHiragana()

        Dim Item As ComboBox.ObjectCollection

        With ComboBox1
            Item = .Items
            Item.Clear()
            Item.Add("たし算")
            Item.Add("＋と－算")
            Item.Add("＋－×算")
            Item.Add("＋－×÷算")
            .MaxDropDownItems = 4
            .SelectedIndex = 3
        End With

        With ComboBox2
            Item = .Items
            Item.Clear()
            Item.Add("１０問")
            Item.Add("２０問")
            Item.Add("３０問")
            Item.Add("４０問")
            Item.Add("まちがえるまで")
            .MaxDropDownItems = 5
            .SelectedIndex = 0
        End With

        Dim f As Integer
        ' The seven digit counts are read in a fixed order, and the defaults below are written in
        ' that same order, so the file stays readable by this loader.
        If System.IO.File.Exists(Application.StartupPath & "\Branolio.ini") Then
            f = FreeFile()
            Microsoft.VisualBasic.FileOpen(f, Application.StartupPath & "\Branolio.ini", OpenMode.Input)
            Input(f, Tasu)
            Input(f, Hikareru)
            Input(f, Hiku)
            Input(f, Kakerareru)
            Input(f, Kakeru)
            Input(f, Warareru)
            Input(f, Waru)
            FileClose(f)
        Else
            Tasu = 2
            Hikareru = 2
            Hiku = 2
            Kakerareru = 2
            Kakeru = 1
            Warareru = 2
            Waru = 1
            f = FreeFile()
            Microsoft.VisualBasic.FileOpen(f, Application.StartupPath & "\Branolio.ini", OpenMode.Output)
            Write(f, Tasu)
            Write(f, Hikareru)
            Write(f, Hiku)
            Write(f, Kakerareru)
            Write(f, Kakeru)
            Write(f, Warareru)
            Write(f, Waru)
            FileClose(f)
        End If

        '100以上は「かな」を表示できません
        If (Tasu > 3) Or (Hikareru > 3) Or (Hiku > 3) Or (Kakerareru > 3) Or (Kakeru > 3) Or (Warareru > 3) Or (Waru > 3) Then
            ' A digit count above 3 can make operands too long for MondaiHyouki's kana cases,
            ' which handle only 1 to 3 characters, so kana display is turned off.
            CheckBox1.Enabled = False
        Else
            CheckBox1.Enabled = True
        End If

    End Sub
#End Region

#Region "問題作成"
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim x, y As Integer

        ' Button1 stays disabled until the answer is judged, so a problem cannot be replaced
        ' before Button2 records it.
        Button1.Enabled = False
        g.Clear(Me.BackColor)

        ' Int(Rnd()*10) gives 0 to 9, and Mod (index+1) picks the operation. With "たし算" (index 0)
        ' the result is always 0. With index 3, the values 0 to 9 mod 4 give addition and
        ' subtraction three times each, and multiplication and division twice each.
        Select Case Int(Rnd() * 10) Mod (ComboBox1.SelectedIndex + 1)
            Case 0
                x = 10 ^ Tasu
                ' Rnd() is in [0,1), so adding 0.5 and truncating gives 0 to x inclusive. With
                ' Tasu = 2 the result is 0 to 100, and the ends 0 and 100 each get half the weight
                ' of the other values.
                n = Int(Rnd() * x + 0.5)
                m = Int(Rnd() * x + 0.5)
                Question = n & " ＋ " & m & " "
                Enzanshi = "たす"
                Kotae = n + m
            Case 1
                x = 10 ^ Hikareru
                n = Int(Rnd() * x + 0.5)
                y = 10 ^ Hiku
                m = Int(Rnd() * y + 0.5)
                ' Swapping with x as a temporary keeps n >= m, so the difference is never
                ' negative.
                If n < m Then
                    x = m
                    m = n
                    n = x
                End If
                Question = n & " － " & m & " "
                Enzanshi = "ひく"
                Kotae = n - m
            Case 2
                x = 10 ^ Kakerareru
                n = Int(Rnd() * x + 0.5)
                y = 10 ^ Kakeru
                m = Int(Rnd() * y + 0.5)
                Question = n & " × " & m & " "
                Enzanshi = "かける"
                Kotae = n * m
            Case 3
                ' Redraws until the divisor is nonzero, which avoids division by zero below.
                Do
                    x = 10 ^ Warareru
                    n = Int(Rnd() * x + 0.5)
                    y = 10 ^ Waru
                    m = Int(Rnd() * y + 0.5)
                    If n < m Then
                        x = m
                        m = n
                        n = x
                    End If
                Loop While m = 0
                ' The dividend is rebuilt as quotient times divisor so the problem divides
                ' exactly. For example, n = 57 and m = 8 give Kotae 7, and the problem becomes 56
                ' ÷ 8.
                Kotae = n \ m
                n = Kotae * m
                Question = n & " ÷ " & m & " "
                Enzanshi = "わる"
        End Select

        MondaiHyouki()

        ' Cnt is raised when a problem is set, not when it is judged, so until Button2 runs the
        ' row at Cnt has no ○ or ×. Menu_Seiseki relies on this.
        Cnt = Cnt + 1
        Label4.Text = "第 " & Cnt & " 問目"
        Label3.Text = ""
        Button2.Enabled = True
        ComboBox1.Enabled = False
        TextBox1.ReadOnly = False
        TextBox1.Text = ""
        PictureBox1.Image = Img2
        TextBox1.Select()
        ' Timing restarts only after the problem is drawn and the text box has focus.
        TimeShock = 0
        Timer1.Enabled = True

    End Sub
#End Region

#Region "判定"
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim i As Integer

        ' Stopping the timer first keeps TimeShock fixed for both the label and Jikan(Cnt).
        Button2.Enabled = False
        TextBox1.ReadOnly = True
        Timer1.Enabled = False

        ' Val reads the leading number and yields 0 for empty or non-numeric text, so a blank
        ' answer counts as 0.
        i = Val(TextBox1.Text)
        If Kotae = i Then
            Label3.Text = "正 解  " & (TimeShock \ 10) & " 秒"
            Hantei(Cnt) = "○"
            g.DrawEllipse(BPen, 140, 100, 200, 200)
        Else
            g.DrawLine(BPen, 140, 120, 340, 320)
            g.DrawLine(BPen, 340, 120, 140, 320)
            Label3.Text = "答えは " & Kotae
            Hantei(Cnt) = "×"
        End If
        Enzan(Cnt) = ComboBox1.Text
        Mondai(Cnt) = Question
        Seikai(Cnt) = Kotae
        Kaitou(Cnt) = Val(TextBox1.Text)
        Jikan(Cnt) = TimeShock \ 10
        ' Clearing Question makes CheckBox1_CheckedChanged skip redrawing once the problem is
        ' judged.
        Question = ""
        Button1.Enabled = True
        PictureBox1.Image = Img1
        Button1.Select()
        ComboBox1.Enabled = True

        i = ComboBox2.SelectedIndex
        ' Indexes 0 to 3 give 10 to 40 problems. Index 4 ("まちがえるまで") gives 50, which is then
        ' changed to 500 after a correct answer, so the run continues, or to 0 after a wrong one,
        ' so Cnt >= 0 ends it at once.
        MondaiSuu = i * 10 + 10
        If MondaiSuu = 50 Then
            If Hantei(Cnt) = "○" Then
                MondaiSuu = 500
            Else
                MondaiSuu = 0
            End If
        End If
        ' Button1 stays disabled after the dialog; ComboBox2_Click enables it again.
        If Cnt >= MondaiSuu Then
            Button1.Enabled = False
            Form2.ShowDialog(Me)
        End If

    End Sub
#End Region

#Region "キー入力"
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            Button2.Select()
        End If
    End Sub
#End Region

#Region "成績を開く"
    Private Sub FileOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileOpen.Click
        Dim f As Integer

        Dim Dialog1 As OpenFileDialog = New OpenFileDialog()

        Dialog1.FileName = ""
        Dialog1.InitialDirectory = Application.StartupPath
        Dialog1.Filter = "算数ファイル(*.csv)|*.csv|すべてのファイル(*.*)|*.*"
        Dialog1.FilterIndex = 1
        Dialog1.Title = "開くファイルを選択してください"
        Dialog1.RestoreDirectory = True

        If Dialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

            ' Only the exact suffixes ".csv" and ".CSV" pass, so a mixed-case suffix such as
            ' ".Csv" is rejected.
            If Strings.Right(Dialog1.FileName, 4) <> ".csv" And _
                Strings.Right(Dialog1.FileName, 4) <> ".CSV" Then
                MsgBox("拡張子がＣＳＶではありません")
                Exit Sub
            End If

            f = FreeFile()
            Microsoft.VisualBasic.FileOpen(f, Dialog1.FileName, OpenMode.Input)
            ' Rows are loaded from index 1 in the same six-field order Button2 stores them, and
            ' Cnt ends as the row count that Form2 is shown with.
            Cnt = 0
            Do Until EOF(f)
                Cnt = Cnt + 1
                Input(f, Enzan(Cnt))
                Input(f, Mondai(Cnt))
                Input(f, Seikai(Cnt))
                Input(f, Kaitou(Cnt))
                Input(f, Hantei(Cnt))
                Input(f, Jikan(Cnt))
            Loop
            FileClose(f)

            Form2.ShowDialog(Me)

        End If

    End Sub
#End Region

#Region "終了"
    Private Sub FileQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileQuit.Click
        Me.Close()
    End Sub
#End Region

#Region "成績を見る"
    Private Sub Menu_Seiseki_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Menu_Seiseki.Click
        ' Records whether Cnt was lowered, so it can be raised again after the dialog closes.
        Dim Machi As Boolean = False

        If Cnt = 0 Then
            MsgBox("まだ一度も暗算をしていません ", MsgBoxStyle.Information, "リクエストに応えられません")
            Exit Sub
        End If

        ' A problem that was set but not yet judged is dropped from the count, so the results show
        ' only judged rows. Cnt is raised again afterwards, so its answer keeps its own row.
        If Hantei(Cnt) <> "○" And Hantei(Cnt) <> "×" Then
            If Cnt > 1 Then
                Cnt = Cnt - 1
                Machi = True
            Else
                MsgBox("データがありません")
                Exit Sub
            End If
        End If
        Form2.ShowDialog(Me)
        If Machi Then Cnt = Cnt + 1

    End Sub
#End Region

#Region "バージョン"
    Private Sub バージョン情報AToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles バージョン情報AToolStripMenuItem.Click
        Dialog1.Show()
    End Sub
#End Region

#Region "アクティブ"
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Runs on every activation, including return from Form2 or Form3, so focus goes back to
        ' the operation choice.
        ComboBox1.Select()
    End Sub
#End Region

    Private Sub Form1_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Releases the pen and Graphics created once in Form1_Load.
        BPen.Dispose()
        g.Dispose()
    End Sub

    Private Sub ComboBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox2.Click
        ' Re-enables the problem button that Button2 disabled when the run ended, so picking a
        ' count starts a new run.
        If Not Button1.Enabled Then
            Button1.Enabled = True
            Button1.Select()
        End If
    End Sub

#Region "計算問題の桁数を設定変更"
    Private Sub KetaSettei_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles KetaSettei.Click
        Form3.Show()
    End Sub
#End Region

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        TimeShock = TimeShock + 1
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged

        ' Without a pending problem there is nothing to redraw.
        If Question = "" Then Exit Sub

        MondaiHyouki()

        TextBox1.Select()

    End Sub

    Private Sub MondaiHyouki()
        Dim n As String
        Dim i As Integer
        Dim s As String
        Dim j, k As Integer

        If CheckBox1.Checked = True Then
            ' Str puts a leading space before a positive number and Trim removes it, so Len gives
            ' the digit count. For example, 305 gives "305" and length 3.
            n = Trim(Str(Me.n))
            i = Len(n)
            s = ""
            Select Case i
                Case 1
                    s = Keta_1(Val(n))
                Case 2
                    s = Keta_10(Val(Microsoft.VisualBasic.Left(n, 1)))
                    If Not (Microsoft.VisualBasic.Right(n, 1) = "0") Then
                        s = s & Keta_1(Val(Microsoft.VisualBasic.Right(n, 1)))
                    End If
                Case 3
                    ' Hundreds and tens are always added, and a units digit of 0 is skipped. For
                    ' example, 305 uses Keta_100(3) and Keta_10(0) and no Keta_1 part.
                    s = Keta_100(Val(Microsoft.VisualBasic.Left(n, 1))) & _
                        Keta_10(Val(Microsoft.VisualBasic.Mid$(n, 2, 1)))
                    If Not (Microsoft.VisualBasic.Right(n, 1) = "0") Then
                        s = s & Keta_1(Val(Microsoft.VisualBasic.Right(n, 1)))
                    End If
            End Select
            s = s & Enzanshi
            n = Trim(Str(Me.m))
            i = Len(n)
            Select Case i
                Case 1
                    s = s & Keta_1(Val(n))
                Case 2
                    s = s & Keta_10(Val(Microsoft.VisualBasic.Left(n, 1)))
                    If Not (Microsoft.VisualBasic.Right(n, 1) = "0") Then
                        s = s & Keta_1(Val(Microsoft.VisualBasic.Right(n, 1)))
                    End If
                Case 3
                    s = s & Keta_100(Val(Microsoft.VisualBasic.Left(n, 1))) & _
                        Keta_10(Val(Microsoft.VisualBasic.Mid$(n, 2, 1)))
                    If Not (Microsoft.VisualBasic.Right(n, 1) = "0") Then
                        s = s & Keta_1(Val(Microsoft.VisualBasic.Right(n, 1)))
                    End If
            End Select
            ' In kana mode Question itself gets a prefix, and Button2 stores that text in
            ' Mondai(Cnt).
            Question = "(かな) " & Question
            Label2.Text = "は"
        Else
            s = Question
            Label2.Text = "＝"
        End If

        ' The font shrinks as the text grows: 31 minus the length, clamped to 12 to 20 points. A
        ' 15-character text gives 16 points, a 5-character text gives 20, and a 25-character text
        ' gives 12.
        j = 31 - Len(s)
        If j > 20 Then j = 20
        If j < 12 Then j = 12
        Label1.Font = New Font("ＭＳ Ｐゴシック", CSng(j), FontStyle.Bold)
        Label1.Text = s

    End Sub

End Class
End Namespace

Option Explicit On

' Each test drives the drill's own forms under Xvfb and reads the Module's globals. All tests sit
' in one class so that xunit runs them one after another (the globals are shared).
Public Class DrillTests
    Implements IDisposable

    Public Sub New()
        Cnt = 0 : MondaiSuu = 0
        Array.Clear(Hantei, 0, Hantei.Length)
    End Sub

    ' Form1_Load writes Branolio.ini beside the test host when it is missing; it is removed after
    ' each test so that every test starts from the default digit counts.
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Application.StartupPath & "\Branolio.ini")
    End Sub

    ' Reads the problem in Form1.Label1 ("42 ÷ 6 ") and returns its operands and answer.
    Private Shared Function Kaiseki(ByVal f As Form1, ByRef n As Integer, ByRef op As String, ByRef m As Integer) As Integer
        Dim s() As String = f.Label1.Text.Trim().Split(" "c)
        n = CInt(s(0)) : op = s(1) : m = CInt(s(2))
        Select Case op
            Case "＋" : Return n + m
            Case "－" : Return n - m
            Case "×" : Return n * m
            Case Else : Return n \ m
        End Select
    End Function

    ' Makes one problem with 問題作成, types the answer (right or off by one) and clicks 判定.
    Private Shared Function Toku(ByVal f As Form1, ByVal Tadashii As Boolean, ByRef op As String) As Integer
        Dim n, m, k As Integer
        f.Button1.PerformClick()
        k = Kaiseki(f, n, op, m)
        If op = "÷" Then Assert.Equal(0, n Mod m)
        If op = "－" Then Assert.True(n >= m)
        f.TextBox1.Text = CStr(If(Tadashii, k, k + 1))
        f.Button2.PerformClick()
        Return k
    End Function

    ' A modal form opened by the program closes itself as soon as it has loaded.
    Private Shared Sub JidouTojiru(ByVal fm As Form, Optional ByVal Mae As Action = Nothing)
        AddHandler fm.Load, Sub(s, e)
                                If Mae IsNot Nothing Then Mae()
                                fm.BeginInvoke(New MethodInvoker(AddressOf fm.Close))
                            End Sub
    End Sub

    Private Shared Function Kidou() As Form1
        Dim f As New Form1()
        f.Show()
        Application.DoEvents()
        Rnd(-1) : Randomize(7)
        Return f
    End Function

    <Fact>
    Public Sub ProblemIsJudgedRightAndWrong()
        Dim f As Form1 = Kidou()
        Dim op As String = ""
        Dim Mita As New HashSet(Of String)
        f.ComboBox2.SelectedIndex = 3
        Do While Cnt < 30 And Not (Mita.Contains("÷") And Mita.Contains("－"))
            Dim k As Integer = Toku(f, True, op)
            Mita.Add(op)
            Assert.Equal("○", Hantei(Cnt))
            Assert.Equal(k, Seikai(Cnt))
        Loop
        Assert.Contains("÷", Mita) : Assert.Contains("－", Mita)
        Dim k2 As Integer = Toku(f, False, op)
        Assert.Equal("×", Hantei(Cnt))
        Assert.Equal(k2 + 1, Kaitou(Cnt))
        Assert.Equal("答えは " & k2, f.Label3.Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub KanaReadsThreeDigits()
        Dim f As Form1 = Kidou()
        f.ComboBox1.SelectedIndex = 0
        f.Button1.PerformClick()
        GetType(Form1).GetField("n", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, 368)
        GetType(Form1).GetField("m", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, 105)
        f.CheckBox1.Checked = True
        Assert.Equal("さんびゃくろくじゅうはちたすひゃくご", f.Label1.Text)
        Assert.Equal("は", f.Label2.Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub RunOfTenEndsAndNextStartsAtOne()
        Dim f As Form1 = Kidou()
        Dim op As String = ""
        Dim Hyouji As Integer = -1
        f.ComboBox2.SelectedIndex = 0
        JidouTojiru(Global.My.MyProject.Forms.Form2, Sub() Hyouji = Cnt)
        For i As Integer = 1 To 10
            If i = 3 Then
                ' 現在の成績 while problem 3 waits for its answer shows the two judged rows.
                f.Button1.PerformClick()
                f.Menu_Seiseki.PerformClick()
                Assert.Equal(2, Hyouji)
            End If
            Toku(f, i <> 4, op)
        Next
        Assert.Equal(10, Hyouji)                 ' the results opened by themselves after 10
        Assert.Equal(0, Cnt)
        Assert.False(f.Button1.Enabled)
        ' Clicking 出題数 enables 問題作成 again.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.ComboBox2, {EventArgs.Empty})
        f.Button1.PerformClick()
        Assert.Equal("第 1 問目", f.Label4.Text)
        f.Close()
    End Sub

    Private Shared Sub Kakikomu(ByVal ParamArray h() As String)
        Cnt = h.Length
        For i As Integer = 1 To Cnt
            Enzan(i) = "＋－×÷算" : Mondai(i) = i & " ＋ 1 " : Seikai(i) = i + 1
            Kaitou(i) = If(h(i - 1) = "○", i + 1, 0) : Hantei(i) = h(i - 1) : Jikan(i) = i
        Next
    End Sub

    <Fact>
    Public Sub ScoreAndRowPoints()
        MondaiSuu = 10
        Kakikomu("○", "×", "○")
        Dim f2 As New Form2()
        f2.Show()
        Assert.Equal(66, Goukei)
        Assert.Equal({33, 0, 33}, {Tokuten(1), Tokuten(2), Tokuten(3)})
        Assert.Equal("66 点", f2.Label1.Text)
        Assert.Equal(3, f2.ListView1.Items.Count)
        f2.Close()
        Assert.Equal(3, Cnt)                     ' a look in the middle of a run keeps the count
    End Sub

    <Fact>
    Public Sub ResultsFileRoundTrip()
        Dim Fn As String = Path.Combine(Path.GetTempPath(), "drill_test.csv")
        MondaiSuu = 0
        Kakikomu("○", "×")
        Mondai(2) = "(かな) 12 － 3 "
        Dim f2 As New Form2()
        f2.Show()
        f2.SaveFile(Fn)
        f2.Close()
        Assert.Equal(0, Cnt)
        Assert.StartsWith("""＋－×÷算"",""1 ＋ 1 "",2,2,""○"",1", File.ReadAllText(Fn))

        ' 過去の成績を開く: the file dialog gets the name typed in, and Form2 shows what was read.
        Dim f As Form1 = Kidou()
        Dim Yonda As String = ""
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each fm As Form In Application.OpenForms
                                   If Not (TypeOf fm Is Form1) Then
                                       t.Stop()
                                       ' Mono's dialog: the empty ComboBox is "File name:".
                                       For Each c As Control In fm.Controls
                                           If c.GetType() Is GetType(ComboBox) AndAlso c.Text = "" Then c.Text = Fn
                                       Next
                                       For Each c As Control In fm.Controls
                                           If TypeOf c Is Button AndAlso c.Text = "Open" Then DirectCast(c, Button).PerformClick()
                                       Next
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        JidouTojiru(Global.My.MyProject.Forms.Form2, Sub() Yonda = Cnt & "|" & Mondai(2) & "|" & Hantei(2) & "|" & Jikan(2) & "|" & Goukei)
        f.FileOpen.PerformClick()
        t.Dispose()
        Assert.Equal("2|(かな) 12 － 3 |×|2|50", Yonda)
        f.Close()
    End Sub

    <Fact>
    Public Sub DigitCountsRoundTripThroughIni()
        Kidou().Close()                          ' no ini yet: the defaults 2,2,2,2,1,2,1
        Dim f3 As New Form3()
        f3.Show()
        f3.NumericUpDown1.Value = 4
        f3.NumericUpDown6.Value = 3
        f3.NumericUpDown7.Value = 2
        f3.Button1.PerformClick()
        ' たす数 4 turns ひらがな表示 off on the drill's own Form1.
        Assert.False(Global.My.MyProject.Forms.Form1.CheckBox1.Enabled)
        Tasu = 0 : Warareru = 0 : Waru = 0
        Dim f As Form1 = Kidou()
        Assert.Equal({4, 2, 2, 2, 1, 3, 2}, {Tasu, Hikareru, Hiku, Kakerareru, Kakeru, Warareru, Waru})
        Assert.False(f.CheckBox1.Enabled)
        f.Close()
        ' かけられる数 or わる数 at 4 gives 4-digit numbers too, so it unticks and greys out the box,
        ' after OK and after a restart; every count at 3 or less enables it again.
        Dim Hon As Form1 = Global.My.MyProject.Forms.Form1
        For Each Kazu As Integer() In {New Integer() {4, 2}, New Integer() {2, 4}, New Integer() {2, 2}}
            Hon.CheckBox1.Enabled = True : Hon.CheckBox1.Checked = True
            f3 = New Form3()
            f3.Show()
            f3.NumericUpDown1.Value = 3
            f3.NumericUpDown4.Value = Kazu(0)
            f3.NumericUpDown7.Value = Kazu(1)
            f3.Button1.PerformClick()
            Dim Kana As Boolean = Kazu.Max() <= 3
            Assert.Equal({Kana, Kana}, {Hon.CheckBox1.Enabled, Hon.CheckBox1.Checked})
            f = Kidou()
            Assert.Equal(Kana, f.CheckBox1.Enabled)
            f.Close()
        Next
    End Sub

    <Fact>
    Public Sub PrintLaysOutTwoPagesFor41Rows()
        Kakikomu(Enumerable.Repeat("○", 41).ToArray())
        Goukei = 100
        Dim p As New Print()
        Dim Pages As Integer = 0
        p.Show()
        p.TextBox1.Text = "テスト"
        AddHandler p.PrintDocument1.PrintPage, Sub(s, e)
                                                   Pages += 1
                                                   If Not e.HasMorePages Then p.PrintPreviewDialog1.BeginInvoke(New MethodInvoker(AddressOf p.PrintPreviewDialog1.Close))
                                               End Sub
        p.Button1.PerformClick()
        Assert.Equal(2, Pages)
        p.Close()

        ' On a machine with no printer (libcups reads CUPS_SERVER anew on each thread) the form
        ' still loads, with an empty printer list.
        Dim Err As Exception = Nothing
        Environment.SetEnvironmentVariable("CUPS_SERVER", Path.Combine(Path.GetTempPath(), "no-cups.sock"))
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Dim q As New Print()
                                              q.Show()
                                              Assert.Equal(0, q.ComboBox1.Items.Count)
                                              Assert.True(q.Visible)
                                              q.Close()
                                          Catch ex As Exception
                                              Err = ex
                                          End Try
                                      End Sub)
        t.Start() : t.Join()
        Environment.SetEnvironmentVariable("CUPS_SERVER", Nothing)
        Assert.Null(Err)
    End Sub

End Class

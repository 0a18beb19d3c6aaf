Option Explicit On

Namespace Branolio
Public Class Form2

#Region "フォームロード"
    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Load runs again on every ShowDialog, so the score and the list are rebuilt each time.
        Dim i, Seikaisuu As Integer
        Dim Item As ListViewItem

        Seikaisuu = Saiten()

        ListView1.Items.Clear()
        For i = 1 To Cnt
            Item = New ListViewItem(CStr(i))
            Item.SubItems.Add(Enzan(i))
            Item.SubItems.Add(Mondai(i))
            Item.SubItems.Add(String.Format("{0:####}", Kaitou(i)))
            ' As on the printout, the right answer is shown only for a wrong row.
            If Hantei(i) = "×" Then
                Item.SubItems.Add(String.Format("{0:####}", Seikai(i)))
            Else
                Item.SubItems.Add("")
            End If
            Item.SubItems.Add(Hantei(i))
            Item.SubItems.Add(CStr(Jikan(i)))
            Item.SubItems.Add(String.Format("{0:####}", Tokuten(i)))
            ListView1.Items.Add(Item)
        Next i

        Label1.Text = Goukei & " 点"
        Label2.Text = Cnt & " 問中 " & Seikaisuu & " 問正解"
        Button1.Enabled = (Cnt > 0)
        Button2.Enabled = (Cnt > 0)
    End Sub
#End Region

#Region "採点"
    ''' <summary>
    ''' Goukei is the share of ○ in percent, 0 to 100, and 100 only when every row is right.
    ''' Tokuten(i) is the rise of that share at row i, so the rows add up to Goukei; for example,
    ''' 3 rows with ○ × ○ give 33, 0, 33 and Goukei 66. A × row gets 0. Returns the number of ○.
    ''' </summary>
    Private Function Saiten() As Integer
        Dim i, k, Mae As Integer

        k = 0
        Mae = 0
        For i = 1 To Cnt
            If Hantei(i) = "○" Then k = k + 1
            Tokuten(i) = (k * 100) \ Cnt - Mae
            Mae = Mae + Tokuten(i)
        Next i
        Goukei = Mae
        Saiten = k
    End Function
#End Region

#Region "保存"
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Dialog1 As SaveFileDialog = New SaveFileDialog()

        Dialog1.FileName = ""
        Dialog1.InitialDirectory = Application.StartupPath
        Dialog1.Filter = "算数ファイル(*.csv)|*.csv|すべてのファイル(*.*)|*.*"
        Dialog1.FilterIndex = 1
        Dialog1.DefaultExt = "csv"
        Dialog1.AddExtension = True
        Dialog1.Title = "保存するファイル名を入力してください"
        Dialog1.RestoreDirectory = True

        If Dialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            SaveFile(Dialog1.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Writes rows 1 to Cnt as six fields in the order that Form1's 過去の成績を開く reads back,
    ''' for example "たし算","12 ＋ 34 ",46,46,"○",3. Tokuten is not saved; Load recomputes it.
    ''' </summary>
    Friend Sub SaveFile(ByVal FName As String)
        Dim f, i As Integer

        f = FreeFile()
        Microsoft.VisualBasic.FileOpen(f, FName, OpenMode.Output)
        For i = 1 To Cnt
            WriteLine(f, Enzan(i), Mondai(i), Seikai(i), Kaitou(i), Hantei(i), Jikan(i))
        Next i
        FileClose(f)
    End Sub
#End Region

#Region "印刷"
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' With no rows the page count would be 0 and the preview would never end.
        If Cnt > 0 Then
            Print.Show()
            AddHandler Print.PrintPreviewDialog1.Load, AddressOf InsatsuBotan
        End If
    End Sub

    ''' <summary>
    ''' Mono's PrintPreviewDialog draws its toolbar with a ToolBar (made anew with each window
    ''' handle) whose print button only writes "do print here" to the console. When the preview
    ''' loads, its first button is hooked so that it prints Print's document. On Windows the
    ''' dialog uses a ToolStrip, no ToolBar is found and nothing changes.
    ''' </summary>
    Private Sub InsatsuBotan(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim c As Control

        For Each c In CType(sender, Form).Controls
            If TypeOf c Is ToolBar Then
                RemoveHandler CType(c, ToolBar).ButtonClick, AddressOf ToolBar_ButtonClick
                AddHandler CType(c, ToolBar).ButtonClick, AddressOf ToolBar_ButtonClick
            End If
        Next
    End Sub

    Private Sub ToolBar_ButtonClick(ByVal sender As Object, ByVal e As ToolBarButtonClickEventArgs)
        If CType(sender, ToolBar).Buttons.IndexOf(e.Button) = 0 Then Insatsu()
    End Sub

    ''' <summary>
    ''' Print's PrintPage disposes e.Graphics after the last page, and Mono's printer output still
    ''' uses it there (a crash in cairo_show_page). So Print's document first draws its pages
    ''' into images, as the preview does, and those images are sent to the chosen printer.
    ''' </summary>
    Private Sub Insatsu()
        Dim Moto As System.Drawing.Printing.PrintDocument = Print.PrintDocument1
        Dim Mae As System.Drawing.Printing.PrintController = Moto.PrintController
        Dim pc As New System.Drawing.Printing.PreviewPrintController()
        Dim pd As New System.Drawing.Printing.PrintDocument()

        Moto.PrintController = pc
        Moto.Print()
        Moto.PrintController = Mae
        Gazou = pc.GetPreviewPageInfo()
        GazouNo = 0

        pd.PrinterSettings.PrinterName = Moto.PrinterSettings.PrinterName
        pd.DefaultPageSettings.PaperSize = Moto.DefaultPageSettings.PaperSize
        pd.DocumentName = "算数・暗算テスト"
        AddHandler pd.PrintPage, AddressOf Gazou_PrintPage
        pd.Print()
        pd.Dispose()
    End Sub

    Private Gazou() As System.Drawing.Printing.PreviewPageInfo
    Private GazouNo As Integer

    Private Sub Gazou_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        e.Graphics.DrawImage(Gazou(GazouNo).Image, e.PageBounds)
        GazouNo = GazouNo + 1
        e.HasMorePages = (GazouNo < Gazou.Length)
    End Sub
#End Region

#Region "閉じる"
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Me.Close()
    End Sub

    Private Sub Form2_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim i As Integer

        ' At the end of a run (or after opening a file when no run is going) the next run starts
        ' again at 第1問. A look in the middle of a run keeps Cnt. Hantei is cleared so that
        ' 現在の成績 can tell a row that is not judged yet.
        If Cnt >= MondaiSuu Then
            Cnt = 0
            MondaiSuu = 0
            For i = 0 To UBound(Hantei)
                Hantei(i) = ""
            Next i
        End If
    End Sub
#End Region

End Class
End Namespace

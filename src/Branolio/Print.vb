' Lets the user pick a printer and preview a multi-page score sheet in a print preview dialog,
' with Form2 disabled while this form is open. Button1_Click sets the page count and resets the
' page counter, then opens the preview. The preview raises PrintPage once per page. PrintPage
' draws up to 40 rows per page from the shared arrays indexed by hh, using the Page, PageSuu and
' Amari fields to know which rows belong on the current page and when to stop.
Imports System.Drawing.Printing
Namespace Branolio
Public Class Print
    ''' <summary>
    ''' PageSuu is the total page count, Amari the row count on a partial last page (0 if none),
    ''' Page the page being drawn, and XSpace the left hard margin in millimetres.
    ''' </summary>
    Private PageSuu, Amari, Page, XSpace As Integer
    Private Sub Print_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Form2.Enabled = True
    End Sub

    Private Sub Print_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim pd As New PrintDocument()
        Dim i, dp As Integer
        Dim prtname, tmp As String
        Form2.Enabled = False
        i = 0
        prtname = pd.PrinterSettings.PrinterName
        ComboBox1.Items.Clear()
        For Each tmp In PrinterSettings.InstalledPrinters
            ComboBox1.Items.Add(tmp)
            ' If the default printer is not among the installed printers, dp stays 0, so the first
            ' entry is selected.
            If tmp = prtname Then dp = i
            i = i + 1
        Next
        If ComboBox1.Items.Count > 0 Then ComboBox1.SelectedIndex = dp
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        PrintDocument1.PrinterSettings.PrinterName = ComboBox1.Text
        ' HardMarginX is in hundredths of an inch, and 1/100 inch is 0.254 mm, so this converts
        ' the margin to millimetres to match the Millimeter page unit set in PrintPage.
        XSpace = CInt(0.254F * PrintDocument1.DefaultPageSettings.HardMarginX)
        ' Rounds up to whole pages of 40 rows: Cnt = 85 gives 2 full pages plus Amari = 5, so
        ' PageSuu = 3. Cnt = 80 gives PageSuu = 2 and Amari = 0.
        PageSuu = Cnt \ 40
        Amari = Cnt Mod 40
        If Amari <> 0 Then PageSuu = PageSuu + 1
        ' Must be reset before each preview because PrintPage advances Page across calls.
        Page = 1
        PrintPreviewDialog1.Document = PrintDocument1
        PrintPreviewDialog1.StartPosition = FormStartPosition.CenterScreen
        PrintPreviewDialog1.Size = New Size(600, 700)
        PrintPreviewDialog1.ShowDialog()
    End Sub

    '====> Document1_PrintPage
    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, _
                        ByVal e As System.Drawing.Printing.PrintPageEventArgs) _
                        Handles PrintDocument1.PrintPage
        Dim g As Graphics = e.Graphics
        Dim LTop As Integer
        Dim Pen44 As New Pen(Color.Black, 0.2)
        Dim Font44 As New Font("ＭＳ ゴシック", 12, FontStyle.Regular)
        Dim Brush44 As Brush = Brushes.Black
        Dim LLeft, LLeft2, h, hh As Integer
        Dim tt As String
        LLeft = Me.XSpace
        ' Keeps the table at least 5 mm from the left edge when the hard margin is small.
        If LLeft < 5 Then LLeft = 5
        LTop = 40
        g.PageUnit = GraphicsUnit.Millimeter
        g.DrawString("    No      演  算            問  題         解  答   正  解    判 定   時間(秒)  得 点", Font44, Brush44, LLeft + 1, LTop + 1)
        ' Only a partial last page gets fewer rows: with Cnt = 85, page 3 draws 5 rows and the
        ' other pages draw 40.
        If Page = PageSuu And Amari > 0 Then
            h = Amari
        Else
            h = 40
        End If
        ' Vertical lines run from the header top to below the last row: a header of 6 mm plus 6 mm
        ' per row, so 40 rows end at 40 + 41 * 6 = 286 mm.
        LLeft2 = (h + 1) * 6 + LTop
        g.DrawLine(Pen44, LLeft + 5, LTop, LLeft + 5, LLeft2)
        g.DrawLine(Pen44, LLeft + 18, LTop, LLeft + 18, LLeft2)
        g.DrawLine(Pen44, LLeft + 48, LTop, LLeft + 48, LLeft2)
        g.DrawLine(Pen44, LLeft + 96, LTop, LLeft + 96, LLeft2)
        g.DrawLine(Pen44, LLeft + 116, LTop, LLeft + 116, LLeft2)
        g.DrawLine(Pen44, LLeft + 136, LTop, LLeft + 136, LLeft2)
        g.DrawLine(Pen44, LLeft + 155, LTop, LLeft + 155, LLeft2)
        g.DrawLine(Pen44, LLeft + 176, LTop, LLeft + 176, LLeft2)
        g.DrawLine(Pen44, LLeft + 194, LTop, LLeft + 194, LLeft2)

        LLeft2 = LTop
        g.DrawLine(Pen44, LLeft + 5, LLeft2, LLeft + 194, LLeft2)
        LLeft2 = LTop + 6
        g.DrawLine(Pen44, LLeft + 5, LLeft2, LLeft + 194, LLeft2)
        Dim i, j As Integer
        For i = 1 To h
            ' Maps the row on this page to the global row number, so row 1 of page 2 reads element
            ' 41.
            hh = (Page - 1) * 40 + i
            g.DrawString(String.Format("{0:###}", hh).PadLeft(2), Font44, Brush44, LLeft + 10, LLeft2 + 1)
            g.DrawString(Enzan(hh), Font44, Brush44, LLeft + 22, LLeft2 + 1)
            g.DrawString(Mondai(hh), Font44, Brush44, LLeft + 51, LLeft2 + 1)
            g.DrawString(String.Format("{0:####}", Kaitou(hh)).PadLeft(3), Font44, Brush44, LLeft + 106, LLeft2 + 1)
            ' The correct-answer column is filled only for rows whose Hantei cell is the cross
            ' mark.
            If Hantei(hh) = "×" Then
                g.DrawString(String.Format("{0:####}", Seikai(hh)).PadLeft(3), Font44, Brush44, LLeft + 125, LLeft2 + 1)
            End If
            g.DrawString(Hantei(hh), Font44, Brush44, LLeft + 143, LLeft2 + 1)
            g.DrawString(String.Format("{0:####}", Jikan(hh)).PadLeft(3), Font44, Brush44, LLeft + 164, LLeft2 + 1)
            g.DrawString(String.Format("{0:####}", Tokuten(hh)).PadLeft(3), Font44, Brush44, LLeft + 183, LLeft2 + 1)
            ' Bottom rule of row i, 6 mm below the previous one, which also becomes the top of the
            ' next row's text.
            LLeft2 = i * 6 + LTop + 6
            g.DrawLine(Pen44, LLeft + 5, LLeft2, LLeft + 194, LLeft2)
        Next i
        g.DrawString("Page = " & Page, Font44, Brush44, LLeft + 175, 5)
        ' The total score and its unit mark are drawn on the first page only.
        If Page = 1 Then
            Dim Font4 As New Font("ＭＳ ゴシック", 70, FontStyle.Bold Or FontStyle.Italic)
            g.DrawString(Str(Goukei), Font4, Brushes.Red, LLeft + 110, 10)
            Font4.Dispose()
            ' A score of exactly 100 is one digit wider, so the unit mark moves 15 mm further
            ' right.
            If Goukei = 100 Then
                j = LLeft + 170
            Else
                j = LLeft + 155
            End If
            Dim Font44B As New Font("ＭＳ ゴシック", 40, FontStyle.Bold Or FontStyle.Italic)
            g.DrawString("点", Font44B, Brushes.Red, j, 18)
            Font44B.Dispose()
        End If
        Dim Font35B As New Font("ＭＳ ゴシック", 30, FontStyle.Bold)
        g.DrawString("算数・暗算テスト", Font35B, Brush44, LLeft + 30, 15)
        Font35B.Dispose()
        tt = Trim(TextBox1.Text)
        ' The title from TextBox1 is printed only when its trimmed text is longer than one
        ' character.
        If Len(tt) > 1 Then
            Dim Font24B As New Font("ＭＳ ゴシック", 16, FontStyle.Bold)
            g.DrawString(tt, Font24B, Brush44, LLeft + 80, 30)
            Font24B.Dispose()
        End If
        ' Page is reset to 1 on the last page, so a later run of the document starts again from
        ' page one.
        If Page <> PageSuu Then
            e.HasMorePages = True
            Page = Page + 1
        Else
            e.HasMorePages = False
            Page = 1
            g.Dispose()
        End If
        Pen44.Dispose()
        Font44.Dispose()

    End Sub
End Class
End Namespace

Option Explicit On

Namespace Branolio
Public Module Module1

#Region "成績（1 問目が添字 1）"
    Public Cnt As Integer                    '問題番号（何問目か）
    Public MondaiSuu As Integer              '出題数（まちがえるまでは 500 か 0）
    Public Goukei As Integer                 '合計点（○の割合 0～100）
    ' Index 0 is never used. 500 is the most the until-wrong entry can reach.
    Public Enzan(500) As String              '演算（ComboBox1 のモード名）
    Public Mondai(500) As String             '問題
    Public Seikai(500) As Integer            '正解
    Public Kaitou(500) As Integer            '解答
    Public Hantei(500) As String             '判定 ○ か ×
    Public Jikan(500) As Integer             '時間（秒）
    Public Tokuten(500) As Integer           '得点（行ごと、足すと Goukei）
#End Region

#Region "問題の桁数（Branolio.ini にこの順で書く）"
    Public Tasu As Integer                   'たす数
    Public Hikareru As Integer               'ひかれる数
    Public Hiku As Integer                   'ひく数
    Public Kakerareru As Integer             'かけられる数
    Public Kakeru As Integer                 'かける数
    Public Warareru As Integer               'わられる数
    Public Waru As Integer                   'わる数
#End Region

#Region "ひらがな表"
    Public Keta_1(9) As String               '一の位
    Public Keta_10(9) As String              '十の位（じゅう 付き）
    Public Keta_100(9) As String             '百の位（ひゃく 付き）

    ''' <summary>
    ''' Fills the kana tables. Each tens and hundreds entry carries its unit, with the sound
    ''' changes of さんびゃく, ろっぴゃく and はっぴゃく. Keta_10(0) and Keta_100(0) are empty so
    ''' that 105 reads ひゃくご; Keta_1(0) is ぜろ because a one-digit operand can be 0.
    ''' </summary>
    Public Sub SetHiragana()
        Dim i As Integer
        Dim Kana() As String = {"ぜろ", "いち", "に", "さん", "よん", "ご", "ろく", "なな", "はち", "きゅう"}

        For i = 0 To 9
            Keta_1(i) = Kana(i)
            Keta_10(i) = Kana(i) & "じゅう"
            Keta_100(i) = Kana(i) & "ひゃく"
        Next i
        Keta_10(0) = ""
        Keta_10(1) = "じゅう"
        Keta_100(0) = ""
        Keta_100(1) = "ひゃく"
        Keta_100(3) = "さんびゃく"
        Keta_100(6) = "ろっぴゃく"
        Keta_100(8) = "はっぴゃく"
    End Sub
#End Region

End Module
End Namespace

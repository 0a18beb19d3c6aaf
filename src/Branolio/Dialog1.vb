Option Explicit On

Namespace Branolio
Public Class Dialog1

    Private Sub Dialog1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Title, version and copyright come from the assembly attributes set in App.vbproj.
        With My.Application.Info
            Label1.Text = .Title
            Label2.Text = "バージョン " & .Version.ToString()
            Label3.Text = .Copyright
        End With
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The box is shown with Show, so setting DialogResult would not close it.
        Me.Close()
    End Sub

End Class
End Namespace

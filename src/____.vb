Public Class 追加入力
    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub


    ''' <summary>
    ''' Click handler of the button captioned "O K".
    ''' </summary>
    Private Sub 詳細_Click(sender As Object, e As EventArgs) Handles 詳細.Click

    End Sub

    ''' <summary>
    ''' Click handler of the button captioned キャンセル.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

    End Sub
End Class

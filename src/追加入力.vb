''' <summary>
''' Modal dialog that stores an integer line color from TextBoxLnClr in the shared
''' Hairetsu.iCngLnClr on OK, while Cancel closes it without changing that value.
''' </summary>
Public Class 追加入力
    Private Sub 追加入力_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub


    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Dim lc As Integer
        '整数が入っていれば壁の線色として渡す。空欄や数字以外なら開いたまま
        If Integer.TryParse(TextBoxLnClr.Text, lc) Then
            Hairetsu.iCngLnClr = lc
            ' Setting DialogResult closes a modal form, so ShowDialog returns OK to the caller.
            DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub
End Class

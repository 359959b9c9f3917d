<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class 追加入力
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        ButtonCancel = New Button()
        ButtonOK = New Button()
        Label5 = New Label()
        TextBoxLnClr = New TextBox()
        Label2 = New Label()
        Label1 = New Label()
        SuspendLayout()
        ' 
        ' ButtonCancel
        ' 
        ButtonCancel.BackColor = SystemColors.ButtonFace
        ButtonCancel.Location = New System.Drawing.Point(32, 118)
        ButtonCancel.Margin = New Padding(4, 3, 4, 3)
        ButtonCancel.Name = "ButtonCancel"
        ButtonCancel.Size = New Size(134, 28)
        ButtonCancel.TabIndex = 89
        ButtonCancel.Text = "キャンセル"
        ButtonCancel.UseVisualStyleBackColor = False
        ' 
        ' ButtonOK
        ' 
        ButtonOK.BackColor = SystemColors.ButtonHighlight
        ButtonOK.Location = New System.Drawing.Point(32, 166)
        ButtonOK.Margin = New Padding(4, 3, 4, 3)
        ButtonOK.Name = "ButtonOK"
        ButtonOK.Size = New Size(134, 28)
        ButtonOK.TabIndex = 88
        ButtonOK.Text = "O　K"
        ButtonOK.UseVisualStyleBackColor = False
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New System.Drawing.Point(32, 82)
        Label5.Margin = New Padding(4, 0, 4, 0)
        Label5.Name = "Label5"
        Label5.Size = New Size(91, 15)
        Label5.TabIndex = 87
        Label5.Text = "線（色）番号："
        ' 
        ' TextBoxLnClr
        ' 
        TextBoxLnClr.Location = New System.Drawing.Point(118, 79)
        TextBoxLnClr.Margin = New Padding(4, 3, 4, 3)
        TextBoxLnClr.Name = "TextBoxLnClr"
        TextBoxLnClr.Size = New Size(42, 22)
        TextBoxLnClr.TabIndex = 86
        TextBoxLnClr.TextAlign = HorizontalAlignment.Right
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(19, 45)
        Label2.Margin = New Padding(4, 0, 4, 0)
        Label2.Name = "Label2"
        Label2.Size = New Size(175, 15)
        Label2.TabIndex = 85
        Label2.Text = "壁の線色を入力して下さい。"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(19, 25)
        Label1.Margin = New Padding(4, 0, 4, 0)
        Label1.Name = "Label1"
        Label1.Size = New Size(174, 15)
        Label1.TabIndex = 84
        Label1.Text = "壁の位置を特定できません。"
        ' 
        ' 追加入力
        ' 
        AutoScaleDimensions = New SizeF(8F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(201, 218)
        Controls.Add(ButtonCancel)
        Controls.Add(ButtonOK)
        Controls.Add(Label5)
        Controls.Add(TextBoxLnClr)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Margin = New Padding(2, 2, 2, 2)
        MaximizeBox = False
        MinimizeBox = False
        Name = "追加入力"
        StartPosition = FormStartPosition.CenterScreen
        Text = "追加設定"
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents ButtonCancel As Button
    Friend WithEvents ButtonOK As Button
    Friend WithEvents Label5 As Label
    Friend WithEvents TextBoxLnClr As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
End Class

''' <summary>
''' Displays a modal notice of remaining days. The ShowDialog overload stores the caller's values in
''' fields, and the base ShowDialog then raises Load, which reads them, so the fields must be set
''' before that call.
''' </summary>
Public Class FrmExpiry
    Private oDays As Integer    'ユーザーより受け取った残日数の内部プロパティ
    Private oEMsw As String
    Private oDate As String

    Public Overloads Function ShowDialog(ByVal Owner As IWin32Window, ByVal wDate As String, ByVal wDays As Integer, ByVal wEMsw As String) As DialogResult
        '公開プロパティに代入
        oDays = wDays
        oEMsw = wEMsw
        oDate = wDate
        '結果を返す
        Return MyBase.ShowDialog(Owner)
    End Function

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click

        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub FrmExpiry_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' フォームの表示位置を画面中央へ移動させる
        Me.Top = CInt(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height / 2 - Me.Height / 2)
        ' Centers on the primary working area; for example, a 1920-wide area and a 400-wide form
        ' give 960 - 200 = 760.
        Me.Left = CInt(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 2 - Me.Width / 2)
        ' フォームのタイトルを設定する
        Me.Text = "お知らせ"
        PictureBox1.Image = SystemIcons.Information.ToBitmap
        LblDays.Text = CStr(oDays) & "日"
        ' Throws if wDate cannot be parsed as a date.
        LblLMdate.Text = Format(DateValue(oDate), "yyyy年MM月dd日")
        LblProduct.Text = My.Application.Info.ProductName
        Select Case oEMsw
            ' Only the exact string "1" checks the box, and any other value unchecks it.
            Case "1"
                ChkView.CheckState = CheckState.Checked
            Case Else
                ChkView.CheckState = CheckState.Unchecked
        End Select

    End Sub

End Class

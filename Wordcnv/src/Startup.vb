''' <summary>
''' Runs one conversion from the command line: from the program's own folder it checks the licence,
''' by network login when NetMode is above zero and locally otherwise, and quits unless SP_MODE
''' equals Protect_Sw. An expiry notice appears until its check box turns EMsw to "1". Settings
''' saved under ThisApp then fill globals, with the margins also copied into Page_RECT, before
''' Excel_mode runs and a network login is closed.
''' </summary>
Module Startup
    ''' <summary>
    ''' Wordcnv OUT_FILE PAGE_ALL PAGE_START PAGE_END: checks the licence, reads the conversion
    ''' settings kept under ThisApp and runs Excel_mode.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Path_Exe = My.Application.Info.DirectoryPath
        ChDir(Path_Exe)

        ' ライセンスチェック
        GetNetMode()
        If NetMode > 0 Then
            SP_MODE = funLogin()
        Else
            Sp_Pro_Env()
        End If
        If SP_MODE <> Protect_Sw Then Exit Sub

        ' 使用期限のお知らせ
        If LMDate <> "" And GetRegValue(ThisApp, "EMsw") <> "1" Then
            Expiry = New FrmExpiry
            Expiry.ShowDialog(Nothing, LMDate, DateDiff(DateInterval.Day, Today, DateValue(LMDate)), GetRegValue(ThisApp, "EMsw"))
            SetRegValue(ThisApp, "EMsw", IIf(Expiry.ChkView.Checked, "1", "0"))
        End If

        ' 変換設定
        intFontSz = GetRegWORD(ThisApp, "intFontSz")
        intTFontSz = GetRegWORD(ThisApp, "intTFontSz")
        MOJI_STYLE = GetRegValue(ThisApp, "MOJI_STYLE")
        MarginLeft = GetRegWORD(ThisApp, "MarginLeft")
        MarginTop = GetRegWORD(ThisApp, "MarginTop")
        MarginRight = GetRegWORD(ThisApp, "MarginRight")
        MarginBottom = GetRegWORD(ThisApp, "MarginBottom")
        nPageSheet = GetRegWORD(ThisApp, "nPageSheet")
        MatRowHeightRate = GetRegWORD(ThisApp, "MatRowHeightRate")
        ColWidthSw = GetRegWORD(ThisApp, "ColWidthSw")
        LineWidthSW = GetRegWORD(ThisApp, "LineWidthSW")
        Page_RECT.left = MarginLeft
        Page_RECT.Top = MarginTop
        Page_RECT.Right = MarginRight
        Page_RECT.Bottom = MarginBottom
        XlsOpenS = Path_Exe & "/Excel_Xlsx/excel_xlsx.xlsx"

        ' args needs four entries with the last three numeric; fewer entries or non-numeric text
        ' throw before any conversion starts.
        Excel_mode(args(0), CInt(args(1)), CInt(args(2)), CInt(args(3)))
        If NetMode > 0 Then funLogout()
    End Sub
End Module

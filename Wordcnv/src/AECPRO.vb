' Checks for an attached Superpro hardware key and sets SP_MODE to Protect_Sw only when every
' check passes. A 12-character serial from AECPRO.KEY is mapped character by character through
' key_tbl, which is built from Cheng_Code, and validated by funChkSrial. Attached units are then
' searched for one whose cells 48–63 match that serial. The matching unit supplies the
' registration date and the optional expiry and usage checks, and receives today's date back.
' Results go into the shared LCDate, LMDate and TDDate, and most failures end at a labelled
' message box followed by Exit Sub.
Imports System
Imports System.Runtime.CompilerServices

Module AECPRO
    Public oSuperPro As Superpro
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Sub Sp_Pro_Env()
        Dim sp_rc As Integer
        Dim bSpro_FindFirstUnit As Boolean
        Dim aObject As Integer
        Dim mypassword, BorlandPassword As Integer
        Dim mypassword1, BorlandPassword1 As Integer
        '''' ソフトウェアーロックＶ１．０
        Dim KeyBuf(12), Str_Code(12) As String
        Dim value, cnt As Integer
        '   使用パスワード　セット
        Dim Tmp_KEY(16) As String
        Dim Xchr As String
        Dim SP_SUCCESS As Integer

        SP_SUCCESS = 0

        ' The instance is kept in the module-wide oSuperPro and is disposed only on the success
        ' path.
        oSuperPro = New Superpro

        '   Keyテーブル 設定

        For cnt = 0 To Cheng_Code.Length - 1
            key_tbl(cnt) = Mid(Cheng_Code, cnt + 1, 1)
        Next

#If ModeNotNet = True Then
        SP_MODE = Protect_Sw
#Else
        SP_MODE = -Protect_Sw
#End If

        BorlandPassword = 4096
        sp_rc = oSuperPro.RNBOsproFormatPacket(1028)

Sp_Pass_Chk:
        '''' Initialize the driver by calling RNBOsproInitialize().
        sp_rc = oSuperPro.RNBOsproInitialize()
        '''' The return value must be SP_SUCCESS to proceed.
        If sp_rc > 0 Then

        Else
            ' Runs only when RNBOsproInitialize returns 0; a positive status takes the empty Then
            ' branch, falls out of the If and lands on Lbl_ERR_End3 with the driver message. If
            ' setting the contact server fails, SP_MODE is forced to -1.
            sp_rc = oSuperPro.RNBOsproSetContactServer("no-net")
            If sp_rc > 0 Then
                Dim errmsg As String
                errmsg = "SetContactServer Error  SP_STATUS=" & sp_rc
                MsgBox(errmsg, MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
                SP_MODE = -1
                Exit Sub
            End If

            '''' Find the newest unit which matches the search criteria for a target protection key.

            mypassword = 28102
            mypassword1 = 62200

            For cnt = 0 To 11
                KeyBuf(cnt) = ""
            Next
            Xchr = ""
            Dim Srial_No As String
            ' A missing AECPRO.KEY ends the check silently, because Dir returns an empty string,
            ' and SP_MODE keeps its starting value.
            Srial_No = Dir("AECPRO.KEY")
            If Len(Srial_No) = 0 Then Exit Sub
            ' Exactly twelve raw characters are read with no line handling, so the file must start
            ' with at least twelve characters before any line break.
            Using sr As System.IO.StreamReader = New System.IO.StreamReader("AECPRO.KEY")
                For cnt = 0 To 11
                    KeyBuf(cnt) = Convert.ToChar(sr.Read)
                Next
                sr.Close()
            End Using

            For cnt = 0 To 11
                ' Digits '0'–'9' (48–57) map to key_tbl(0–9) and capitals 'A'–'Z' (65–90) minus 55
                ' to key_tbl(10–35); e.g. '5' (53) uses slot 5 and 'C' (67) slot 12. Any other
                ' character leaves Str_Code empty, so Xchr comes out shorter than 12 and
                ' funChkSrial rejects it.
                If Asc(KeyBuf(cnt)) >= 48 And Asc(KeyBuf(cnt)) <= 57 Then
                    Str_Code(cnt) = key_tbl(Asc(KeyBuf(cnt)) - 48)    ' 0-9
                End If
                If Asc(KeyBuf(cnt)) >= 65 And Asc(KeyBuf(cnt)) <= 90 Then
                    Str_Code(cnt) = key_tbl(Asc(KeyBuf(cnt)) - 55)    ' A-Z
                End If
                If cnt = 0 Then
                    Xchr = Str_Code(cnt)
                Else
                    Xchr = Xchr & Str_Code(cnt)
                End If
            Next

            ' The mapped string is checked, not the file text; rejection exits without touching
            ' SP_MODE.
            If funChkSrial(Xchr) = False Then Exit Sub

            ' Status 12 gets the driver-initialization message, 59 the old-driver message, and any
            ' other non-zero status the key-not-attached message.
            sp_rc = oSuperPro.RNBOsproFindFirstUnit(mypassword)
            If sp_rc = 12 Then
                GoTo Lbl_ERR_END3
            End If
            If sp_rc = 59 Then
                GoTo Lbl_ERR_End4
            End If

            If sp_rc <> SP_SUCCESS Then                                         '2010-04-20 ADD
                GoTo Lbl_ERR_End5
            End If
            '''' Read some protected data to see if it's the right protection key.

            '''' See if the information stored in the protection key is
            '''' the information that your program is expecting to see.
            Dim regKey As Integer '判定用
            Dim rc As Integer
            Dim RegCheck As Integer
            Dim reg_key As Integer
            RegCheck = 0
            rc = 0
            ' Up to eleven units are tried. For each, cells 48–63 go into Tmp_KEY and the first
            ' twelve are compared with Str_Code; the first mismatch moves to the next unit via
            ' RNBOsproFindNextUnit, and running out of units gives the serial-number error. Twelve
            ' matches set rc to 1 and stop the search.
            For loop1 = 0 To 10
                regKey = 0 '入力カウンター
                For loop2 = 48 To 63
                    sp_rc = oSuperPro.RNBOsproRead(loop2, reg_key)
                    If sp_rc = SP_SUCCESS Then
                        Tmp_KEY(regKey) = Chr(reg_key) 'string配列にセット
                        regKey = regKey + 1 'カウンタアップ
                    Else
                        GoTo Lbl_ERR_End6
                    End If
                Next loop2
                regKey = 0
                'string配列チェック
                For loop2 = 0 To 11
                    If Str_Code(loop2) <> Tmp_KEY(loop2) Then '一致しない場合
                        sp_rc = oSuperPro.RNBOsproFindNextUnit
                        If sp_rc = SP_SUCCESS Then
                            Exit For
                        Else
                            GoTo Lbl_ERR_End7
                        End If
                    Else
                        regKey = regKey + 1
                    End If
                Next loop2
                If regKey = 12 Then
                    rc = 1
                    Exit For
                End If
            Next loop1
            ' rc is 1 only after a full twelve-character match; after eleven mismatched units it
            ' stays 0 and the Else branch reports the serial-number error.
            If rc = 1 Then
                '最大使用日付取り出し
                RegCheck = 0
                Xchr = ""
                ' Cells 8–15 hold the registration date as eight characters, parsed by DateValue
                ' into LCDate as yyyy/MM/dd; a failed read reports that the date is not set.
                For loop3 = 8 To 15
                    sp_rc = oSuperPro.RNBOsproRead(loop3, reg_key)
                    If sp_rc = SP_SUCCESS Then
                        Xchr = Xchr & Chr(reg_key)
                    Else
                        GoTo Lbl_ERR_End8
                    End If
                Next loop3
                LCDate = Format(DateValue(Xchr), "yyyy/MM/dd")   'テンポラリー格納
                'タイムロックフラグ取り出し
                Dim longLCDate As Long
                Dim longLMDate As Long
                Dim longNowDate As Long
                Dim strData As String
                Dim strLmDate As String
                Dim NowDate As String
                Dim yy, mm, dd As Long
                reg_key = 0
                Xchr = ""
                strData = ""
                strLmDate = ""
                ' Cell 25 equal to 1 turns on the expiry check; any other value skips it.
                sp_rc = oSuperPro.RNBOsproRead(25, reg_key)
                If sp_rc <> SP_SUCCESS Then
                    GoTo Lbl_ERR_End6
                End If
                If reg_key = 1 Then
                    '最終使用日付取り出し
                    For loop3 = 16 To 23
                        sp_rc = oSuperPro.RNBOsproRead(loop3, reg_key)
                        If sp_rc = SP_SUCCESS Then
                            Xchr = Xchr & Chr(reg_key)
                        Else
                            GoTo Lbl_ERR_End6
                        End If
                    Next loop3
                    yy = Val(Mid(Xchr, 1, 2))
                    mm = Val(Mid(Xchr, 4, 2))
                    dd = Val(Mid(Xchr, 7, 2))
                    ' Two-digit years below 90 become 20yy, others 19yy, then the date is packed
                    ' as yyyymmdd: "25/03/31" gives 20250000 + 300 + 31 = 20250331.
                    If yy < 90 Then
                        longLCDate = (2000 + yy) * 10000
                    Else
                        longLCDate = (1900 + yy) * 10000
                    End If
                    longLCDate = longLCDate + mm * 100 + dd
                    LMDate = Format(DateSerial(yy, mm, dd), "yyyy/MM/dd")   'テンポラリー格納

                    NowDate = Format(Now(), "yyyy/MM/dd")   'テンポラリー格納
                    ' Dropping the first two characters turns "2024/05/07" into "24/05/07", the
                    ' same layout as the key's dates, so today packs the same way.
                    strData = Mid(NowDate, 3)
                    yy = Val(Mid(strData, 1, 2))
                    mm = Val(Mid(strData, 4, 2))
                    dd = Val(Mid(strData, 7, 2))
                    If yy < 90 Then
                        longNowDate = (2000 + yy) * 10000
                    Else
                        longNowDate = (1900 + yy) * 10000
                    End If
                    longNowDate = longNowDate + mm * 100 + dd
                    ' The expiry day itself still passes; only a later day fails.
                    If longLCDate < longNowDate Then
                        GoTo Lbl_ERR_End9
                    End If
                End If
                'ダブルタイムロックフラグ取り出し
                reg_key = 0
                Xchr = ""
                strData = ""
                strLmDate = ""
                ' Cell 26 equal to 1 turns on the usage counter and the clock check against the
                ' last-used date in cells 32–39.
                sp_rc = oSuperPro.RNBOsproRead(26, reg_key)
                If sp_rc <> SP_SUCCESS Then
                    GoTo Lbl_ERR_End6
                End If
                If reg_key = 1 Then
                    '最終使用日付取り出し
                    For loop3 = 32 To 39
                        sp_rc = oSuperPro.RNBOsproRead(loop3, reg_key)
                        If sp_rc = SP_SUCCESS Then
                            Xchr = Xchr & Chr(reg_key)
                        Else
                            GoTo Lbl_ERR_End6
                        End If
                    Next loop3
                    yy = Val(Mid(Xchr, 1, 2))
                    mm = Val(Mid(Xchr, 4, 2))
                    dd = Val(Mid(Xchr, 7, 2))
                    If yy < 90 Then
                        longLCDate = (2000 + yy) * 10000
                    Else
                        longLCDate = (1900 + yy) * 10000
                    End If
                    longLCDate = longLCDate + mm * 100 + dd
                    NowDate = Format(Now(), "yyyy/MM/dd")   'テンポラリー格納
                    strData = Mid(NowDate, 3)
                    yy = Val(Mid(strData, 1, 2))
                    mm = Val(Mid(strData, 4, 2))
                    dd = Val(Mid(strData, 7, 2))
                    If yy < 90 Then
                        longNowDate = (2000 + yy) * 10000
                    Else
                        longNowDate = (1900 + yy) * 10000
                    End If
                    longNowDate = longNowDate + mm * 100 + dd
                    ' Each run on a day later than the stored last-used date decrements the
                    ' counter in cell 24 once; a failed decrement is reported as the usage count
                    ' being used up, and a run on the same day decrements nothing.
                    If (longNowDate > longLCDate) Then
                        sp_rc = oSuperPro.RNBOsproDecrement(mypassword1, 24)
                        If (sp_rc <> SP_SUCCESS) Then
                            GoTo Lbl_ERR_End10
                        End If
                    End If
                    ' A today earlier than the stored last-used date means the system clock is
                    ' behind it, which is rejected.
                    If (longNowDate < longLCDate) Then
                        GoTo Lbl_ERR_End11
                    End If
                End If
                '書き込み処理
                regKey = 1
                NowDate = Format(Now(), "yyyy/MM/dd")   'テンポラリー格納
                TDDate = NowDate   'テンポラリー格納
                strData = Mid(NowDate, 3)
                For DtCnt = 32 To 39
                    sp_rc = oSuperPro.RNBOsproWrite(mypassword1, DtCnt, Asc(Mid(strData, regKey, 1)), 0)
                    If sp_rc <> SP_SUCCESS Then
                        GoTo Lbl_ERR_End12
                    End If

                    regKey = regKey + 1
                Next DtCnt
                ' Only this path disposes the key object and sets SP_MODE to Protect_Sw, marking
                ' the check as passed.
                oSuperPro.Dispose()
                SP_MODE = Protect_Sw
                Exit Sub
            Else
                If RegCheck = 1 Then
                    GoTo Lbl_ERR_End13
                End If
                GoTo Lbl_ERR_End7
            End If
        End If

' Reached by status 12 from RNBOsproFindFirstUnit and by falling out of the If when
' RNBOsproInitialize fails.
Lbl_ERR_End3:
        '''' The key is never initialized or the driver is corrupt.
        '''' Try resinstalling the Sentinel System Driver.
        Dim initerr As String
        initerr = "Driver Initialization Error  SP_STATUS=" & sp_rc
        initerr = initerr & vbCrLf
        initerr = initerr & "Sentinel System Driver が正しくインストールされているか確認して下さい。"

        MsgBox(initerr, MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub

Lbl_ERR_End4:
        '''' The protection key driver was never installed or is too old.
        '''' Try installing the latest Sentinel System Driver.
        Dim oldErr As String
        oldErr = "SP_FAIL_ON_DRIVER_COMM SP_STATUS=" & sp_rc
        oldErr = oldErr + vbCrLf & vbCrLf
        oldErr = oldErr + "Sentinel System Driver が古い可能性があります。" + vbCrLf
        oldErr = oldErr + "最新のドライバーをインストールして下さい。"
        MsgBox(oldErr, MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")

        Exit Sub
Lbl_ERR_End5:
        '''' The target protection key is not attached.
        '''' Try connecting the key to your computer.
        Dim spengineErr As String
        spengineErr = "SuperProが未接続です。 SP_STATUS=" & sp_rc
        MsgBox(spengineErr, MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub
' Shared by failed reads of cells 48–63, flags 25 and 26, and the dates in cells 16–23 and 32–39.
Lbl_ERR_End6:
        MsgBox("読み込みエラー。 SP_STATUS=" & sp_rc, MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub
' Reached when no unit's cells match the serial or RNBOsproFindNextUnit fails.
Lbl_ERR_End7:
        MsgBox("ｼﾘｱﾙﾅﾝﾊﾞｰｴﾗｰ：SuperProを確認して下さい。", MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub
Lbl_ERR_End13:
        MsgBox("ｼﾘｱﾙﾅﾝﾊﾞｰｴﾗｰ：ご使用のﾌﾟﾛﾃｸﾄｷｰでは、本ｼｽﾃﾑは動作しません.", MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub
Lbl_ERR_End8:
        MsgBox("登録日付が未設定です。", MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub
Lbl_ERR_End9:
        MsgBox("使用期限が過ぎています。", MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub
Lbl_ERR_End10:
        MsgBox("使用回数が過ぎています。", MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub
Lbl_ERR_End11:
        MsgBox("ｼｽﾃﾑ日付が正しくありません。", MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub
Lbl_ERR_End12:
        MsgBox("書き込みエラー。 SP_STATUS=" & sp_rc, MsgBoxStyle.OkOnly, "ﾌﾟﾛﾃｸﾄｴﾗｰ")
        Exit Sub
    End Sub

End Module

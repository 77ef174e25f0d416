' Checks a mapped serial: it must have at least 12 characters, and when NetMode is 0 it must also
' start with "PPPPS" or gPassName. Each failure shows its own message and returns False.
Option Explicit On
Module basSrialChk
    Public Function funChkSrial(ByVal sno As String)
        Dim i As Integer
        Dim ss, target As String

        funChkSrial = True

        If Len(sno) < 12 Then
            MsgBox("ｼﾘｱﾙﾅﾝﾊﾞｰは12桁です", MsgBoxStyle.OkOnly, "ｼﾘｱﾙﾅﾝﾊﾞｰｴﾗｰ")
            funChkSrial = False
        End If


        If NetMode = 0 Then
            If Mid(sno, 1, 5) <> "PPPPS" And Mid(sno, 1, 5) <> gPassName Then
                MsgBox("ｼﾘｱﾙﾅﾝﾊﾞｰｴﾗｰ", MsgBoxStyle.OkOnly, "ｴﾗｰ")
                funChkSrial = False
            End If
        End If

    End Function
End Module

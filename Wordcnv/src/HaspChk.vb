' Reads AECPRO.KEY and drives a second key check through the native HaspLogIn and HaspLogOut in
' AECHSP32.DLL. GetNetMode takes the serial from the file's first line and a mode number from its
' second, rewrites the file with both lines, sets NetMode and maps the serial into
' Protect.Srial_No. funLogin maps the serial the same way, validates it with funChkSrial and only
' then calls HaspLogIn with the module's fixed constants; funLogout passes those constants plus
' SP_MODE. funChkSrial reads NetMode, so GetNetMode should run before funLogin.
Option Explicit On
Module HaspChk
    ' //   定数定義

    ' //   HASP return code

    ' //---------------- HaspStatusCode -----------------
    ' //   Security related status codes

    Public Const ProgramNum = 55
    ''' <summary>
    ''' These fixed values reach both DLL calls unchanged; ProgramNum doubles as the letter offset
    ''' below, so changing it shifts the serial mapping.
    ''' </summary>
    Private Const pass1 = 4497
    Private Const pass2 = 2795                                          'ADD 2006.10.25
    Private Const SeedCode = 16220
    Private Const RetValue1 = 33517
    Private Const RetValue2 = 47607
    Private Const RetValue3 = 51736
    Private Const RetValue4 = 4100
    ''' <summary>
    ''' NetMode is -1 when AECPRO.KEY is missing and otherwise the number on its second line;
    ''' funChkSrial enforces the serial prefix only when it is 0.
    ''' </summary>
    Public NetMode As Integer

    ' //   Return Status Codes
    Declare Function HaspLogIn Lib "AECHSP32.DLL" (ByVal SeedCode As Integer, ByVal ProgramNum As Integer, ByVal pass1 As Integer, ByVal pass2 As Integer, ByVal RetValue1 As Integer, ByVal RetValue2 As Integer, ByVal RetValue3 As Integer, ByVal RetValue4 As Integer) As Integer
    Declare Function HaspLogOut Lib "AECHSP32.DLL" (ByVal SeedCode As Integer, ByVal ProgramNum As Integer, ByVal pass1 As Integer, ByVal pass2 As Integer, ByVal RetValue1 As Integer, ByVal RetValue2 As Integer, ByVal RetValue3 As Integer, ByVal RetValue4 As Integer, ByVal LoginMode As Integer) As Integer

    Sub GetNetMode()
        Dim Srial_No, StrNetMode As String
        Dim Temp, Xchr, tmp_KEY As String
        Dim KeyBuf(12), Str_Code(12) As String
        Dim cnt1, rc As Integer

        NetMode = -1

        Dim FolderStr As String

#If ModeNotNet = True Then
        SP_MODE = Protect_Sw
#Else
        SP_MODE = -Protect_Sw
#End If

Haspchk_Start:

        ' Without the key file NetMode stays -1 and Protect.Srial_No is left unchanged.
        If My.Computer.FileSystem.FileExists("AECPRO.KEY") = False Then Exit Sub
        Dim sr As System.IO.StreamReader
        sr = My.Computer.FileSystem.OpenTextFileReader("AECPRO.KEY", System.Text.Encoding.GetEncoding("shift_jis"))
        Dim s As String
        Dim bFlag As Boolean = False
        s = sr.ReadLine()
        Srial_No = s
        s = sr.ReadLine()
        ' A missing second line counts as 0, and the rewrite below then stores it, so a one-line
        ' file gains a 0 line.
        If s = Nothing Then StrNetMode = 0 Else StrNetMode = Val(s)
        sr.Close()
        Dim sw As System.IO.StreamWriter
        sw = My.Computer.FileSystem.OpenTextFileWriter("AECPRO.KEY", False, System.Text.Encoding.GetEncoding("shift_jis"))
        sw.WriteLine(Srial_No)
        sw.WriteLine(StrNetMode)
        sw.Close()
        NetMode = Str(StrNetMode)

Sp_Pass_Chk:
        ' Keyテーブル 設定

        For cnt1 = 0 To Cheng_Code.Length - 1
            key_tbl(cnt1) = Mid(Cheng_Code, cnt1 + 1, 1)
        Next

        For cnt1 = 0 To 11
            Str_Code(cnt1) = ""
        Next
        Protect.Srial_No = ""


        For cnt1 = 0 To 11
            Str_Code(cnt1) = Mid(Srial_No, cnt1 + 1, 1)
        Next

        If Srial_No <> "" Then
            For cnt1 = 0 To 11
                If Asc(Str_Code(cnt1)) >= 48 And Asc(Str_Code(cnt1)) <= 57 Then
                    KeyBuf(cnt1) = key_tbl(Asc(Str_Code(cnt1)) - 48)    ' 0-9
                End If
                If Asc(Str_Code(cnt1)) >= 65 And Asc(Str_Code(cnt1)) <= 90 Then
                    ' ProgramNum is 55, so 'A' (65) maps to key_tbl(10) just as in Sp_Pro_Env;
                    ' characters outside 0–9 and A–Z add nothing to the serial.
                    KeyBuf(cnt1) = key_tbl(Asc(Str_Code(cnt1)) - ProgramNum)    ' A-Z
                End If
                If cnt1 = 0 Then
                    Protect.Srial_No = KeyBuf(cnt1)
                Else
                    Protect.Srial_No = Protect.Srial_No & KeyBuf(cnt1)
                End If
            Next
        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Maps the first line of AECPRO.KEY into the shared Srial_No, checks it, then logs in; a
    ''' missing file or a rejected serial returns ±Protect_Sw instead of the HaspLogIn result.
    ''' </summary>
    Function funLogin() As Integer
        Dim Xchr As String, rc As Integer, cnt1 As Integer
        Dim Temp, Str_Code(12), tmp_KEY, KeyBuf(12) As String
        Dim Srial_Flg As Boolean

        For cnt1 = 0 To Cheng_Code.Length - 1
            key_tbl(cnt1) = Mid(Cheng_Code, cnt1 + 1, 1)
        Next

#If ModeNotNet = True Then
        rc = Protect_Sw
#Else
        rc = -Protect_Sw
#End If

        Srial_Flg = False
        For cnt1 = 0 To 11
            Str_Code(cnt1) = ""
        Next
        Srial_No = ""

        If My.Computer.FileSystem.FileExists("AECPRO.KEY") = False Then Return rc

        Dim sr As System.IO.StreamReader
        sr = My.Computer.FileSystem.OpenTextFileReader("AECPRO.KEY", System.Text.Encoding.GetEncoding("shift_jis"))
        Dim s As String
        s = sr.ReadLine()
        sr.Close()

        For cnt1 = 0 To 11
            Str_Code(cnt1) = Mid(s, cnt1 + 1, 1)
        Next

        For cnt1 = 0 To 11
            If Asc(Str_Code(cnt1)) >= 48 And Asc(Str_Code(cnt1)) <= 57 Then
                KeyBuf(cnt1) = key_tbl(Asc(Str_Code(cnt1)) - 48)    ' 0-9
            End If
            If Asc(Str_Code(cnt1)) >= 65 And Asc(Str_Code(cnt1)) <= 90 Then
                KeyBuf(cnt1) = key_tbl(Asc(Str_Code(cnt1)) - ProgramNum)    ' A-Z
            End If
            If cnt1 = 0 Then
                Srial_No = KeyBuf(cnt1)
            Else
                Srial_No = Srial_No & KeyBuf(cnt1)
            End If
        Next
        If funChkSrial(Srial_No) = False Then Return rc

        rc = HaspLogIn(SeedCode, ProgramNum, pass1, pass2, RetValue1, RetValue2, RetValue3, RetValue4)

        Return rc
    End Function

    Function funLogout() As Integer
        Dim rc As Integer
#If ModeNotNet = True Then
        rc = Protect_Sw
#Else
        rc = -Protect_Sw
#End If

        ' SP_MODE is passed as the logout mode, so whatever Sp_Pro_Env or GetNetMode left in it
        ' shapes this call.
        rc = HaspLogOut(SeedCode, ProgramNum, pass1, pass2, RetValue1, RetValue2, RetValue3, RetValue4, SP_MODE)
        Return rc
    End Function


End Module

' Holds state shared by the protection code: SP_MODE, the constants used to map and check serial
' characters, the mapped serial, dates read from the key, key_tbl and user globals.
Option Explicit On
Module Protect
    ''FOR STENCIL NET製品
    Public SP_MODE As Integer
    Public Const Protect_Sw As Integer = 1
    ''FOR STENCIL NET製品
    Public Const gPassName = "WCONV"
    Public Const Cheng_Code As String = "27IOYPJ1AGD9BV0LN84KX3WRZSECM5HUTQF6" 'ADD 1993-09-19
    Public Const Sdim_No = 2                                            'ADD 1993-09-19
    Public Const Scode = 4
    Public Srial_No As String
    Public LCDate As String   '登録日付
    Public LMDate As String   '使用期限
    Public TDDate As String   '使用日付
    Public Const ModeNotNet As Boolean = False                          'ADD 1993-12-14

    ''' <summary>
    ''' key_tbl has 37 slots (0–36), but only 0–35 are filled from Cheng_Code.
    ''' </summary>
    Public key_tbl(Cheng_Code.Length) As String 'PRINT_CODE チェックキー

    Public g_UserID As String
    Public g_UserPass As String
    Public g_UserName As String
    Public g_PDC As Integer
    Public g_UserPcno As String
End Module

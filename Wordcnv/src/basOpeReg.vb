' Stores and reads string and DWORD settings under subkeys of HKEY_CURRENT_USER. Each setter opens
' or creates the subkey, writes one named value, closes the key and reports success as True or
' False. Each getter opens the subkey, reads one value and converts it. On any exception a getter
' returns an empty string or 0 instead.
Imports Microsoft.Win32

Module basOpeReg

    '文字列の設定（REG_SZで設定）
    Function SetRegValue(ByVal strSubKey As String, _
                                ByVal strName As String, _
                                ByVal strValue As String)

        ' CreateSubKey creates any missing part of the path, so a write also works when the key
        ' does not exist yet.
        Try
            'HKEY_CURRENT_USER\strSubKey を開く
            Dim regkey As RegistryKey = Registry.CurrentUser.CreateSubKey(strSubKey)

            '文字列を書き込む
            'REG_SZで書き込まれる
            regkey.SetValue(strName, strValue)

            'レジストリキーを閉じる
            regkey.Close()

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    'DWORD値の書き込み（REG_DWORDで設定）
    Function SetRegWORD(ByVal strSubKey As String, _
                                ByVal strName As String, _
                                ByVal srcData As Integer)

        ' Passing RegistryValueKind.DWord fixes the stored type rather than letting SetValue infer
        ' it.
        Try
            'HKEY_CURRENT_USER\strSubKey を開く
            Dim regkey As RegistryKey = Registry.CurrentUser.CreateSubKey(strSubKey)

            'DWORD値を書き込む
            'REG_DWORDで書き込まれる
            regkey.SetValue(strName, srcData, RegistryValueKind.DWord)

            'レジストリキーを閉じる
            regkey.Close()

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    'レジストリ値の取得（REG_SZで設定）
    Function GetRegValue(ByVal strSubKey As String, _
                                ByVal strName As String) As String

        ' OpenSubKey returns Nothing for a missing key, so the next call throws and the Catch
        ' supplies the empty string.
        Try
            'HKEY_CURRENT_USER\strSubKey を開く
            Dim regkey As RegistryKey = Registry.CurrentUser.OpenSubKey(strSubKey)

            'strNameを取得する
            GetRegValue = CStr((regkey.GetValue(strName)))

            'レジストリキーを閉じる
            regkey.Close()

        Catch ex As Exception
            GetRegValue = ""
        End Try
    End Function

    'レジストリ値の取得（REG_DWORDで設定）
    Function GetRegWORD(ByVal strSubKey As String, _
                                ByVal strName As String) As Integer

        ' A missing value makes GetValue return Nothing, which CInt turns into 0. A stored zero
        ' therefore reads the same as an absent value.
        Try
            'HKEY_CURRENT_USER\strSubKey を開く
            Dim regkey As RegistryKey = Registry.CurrentUser.OpenSubKey(strSubKey)

            'strNameを取得する
            GetRegWORD = CInt(regkey.GetValue(strName))

            'レジストリキーを閉じる
            regkey.Close()

        Catch ex As Exception
            GetRegWORD = 0
        End Try
    End Function

End Module

''' <summary>The licence check: with no key the program stops before converting; the key file's serial decoding and its check.</summary>
Public Class LicenceTests
    <Fact>
    Public Sub NoKeyRefusesTheRun()
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Try
            Assert.Empty(Boxes(Sub() Startup.Main({"OUT_FILE", "3", "1", "3"})))
            Assert.False(File.Exists(here & "OUT_FILE.xlsx"))
            SP_MODE = Protect_Sw
            Sp_Pro_Env()
            Assert.Equal(-Protect_Sw, SP_MODE)
            Assert.Equal(-Protect_Sw, funLogin())
        Finally
            ChDir(here)
        End Try
    End Sub

    ''' <summary>Digits and capitals map through Cheng_Code, other characters drop out; the file is rewritten with its mode line.</summary>
    <Theory>
    <InlineData("0A9ZBCDEFGH1", "1", 1, "2DG69BV0LN87")>
    <InlineData("0A9Z-BCDEFGH", Nothing, 0, "2DG69BV0LN8")>
    Public Sub KeyFileSerialIsDecoded(serial As String, mode As String, netModeRead As Integer, decoded As String)
        Dim dir = NewFolder()
        Try
            File.WriteAllText(dir & "/AECPRO.KEY", serial & vbCrLf & If(mode Is Nothing, "", mode & vbCrLf))
            GetNetMode()
            Assert.Equal(netModeRead, NetMode)
            Assert.Equal(decoded, Protect.Srial_No)
            Assert.Equal({serial, CStr(netModeRead)}, File.ReadAllLines(dir & "/AECPRO.KEY"))
        Finally
            DeleteFolder(dir)
        End Try
    End Sub

    <Theory>
    <InlineData("ABC", 0, "ｼﾘｱﾙﾅﾝﾊﾞｰは12桁です|ｼﾘｱﾙﾅﾝﾊﾞｰｴﾗｰ")>
    <InlineData("ABC", 1, "ｼﾘｱﾙﾅﾝﾊﾞｰは12桁です")>
    <InlineData("2DG69BV0LN87", 0, "ｼﾘｱﾙﾅﾝﾊﾞｰｴﾗｰ")>
    Public Sub BadSerialIsRefused(serial As String, mode As Integer, messages As String)
        Dim ok As Boolean = True
        NetMode = mode
        Assert.Equal(messages, String.Join("|", Boxes(Sub() ok = funChkSrial(serial))))
        Assert.False(ok)
    End Sub
End Class

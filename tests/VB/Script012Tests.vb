''' <summary>Crypto.com (CSV; new coins are named from the asset list in its settings).</summary>
Public Class Script012Tests
    Inherits ScriptRows

    <Fact>
    Public Sub ImportsAFileAndNamesTheNewCoins()
        Clear()
        Import(LoadScript("Crypto.com"), DataFile("012", "crypto.csv"))
        Assert.Equal({"FITID20240105001|crypto_purchase|BTC|0.01|45000|450", "FITID20240105002|crypto_exchange|ETH|0.08|2500|200"}, Grid())
        ' The names come from the asset list (JSON in the setting "assets"), read under Mono too.
        Assert.Equal({"BTC|Bitcoin|iCreateOFX0001|45000", "ETH|Ethereum|iCreateOFX0002|2500"}, Securities())
        Assert.Equal("", OnUI(Function() Program.TextBox1.Text))
    End Sub

    <Fact>
    Public Sub AnUnreadableAssetListLeavesTheCoinsNamedByTicker()
        Clear()
        Dim bt = LoadScript("Crypto.com")
        Dim settings = AppDomain.CurrentDomain.GetAssemblies.Last(Function(a) a.GetName.Name = "Crypto.com").GetType("CryptoCom.My.MySettings").GetProperty("Default").GetValue(Nothing)
        CType(settings, Configuration.ApplicationSettingsBase)("assets") = ""
        Import(bt, DataFile("012", "crypto.csv"))
        Assert.Equal(2, Rows.Count)
        Assert.Equal({"BTC|BTC|iCreateOFX0001|45000", "ETH|ETH|iCreateOFX0002|2500"}, Securities())
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsReported()
        EmptyFileIsReported("Crypto.com")
    End Sub
End Class

Public Class SeedFwLoaderTests

    <Fact>
    Public Sub LoadWithoutTheCheckedSeedAnswers5()
        Dim Loader As New SeedUtilsLibv2.SeedFwLoader
        Loader.Init(1)
        Assert.Equal(5, Loader.LoadSFU_TCP("fw.bin", "127.0.0.1"))
        Assert.Equal(5, Loader.LoadSFU_USB("fw.bin", "/tmp/ttySeedHost", 115200))
    End Sub

End Class

Public Class ShellTests
    <Fact>
    Public Sub StartPreparesTheDeviceFolders()
        Ui.Run(Sub() Assert.True(IO.Directory.Exists(Pronto.Strings.Pathes.Localize(-1))))
    End Sub
End Class

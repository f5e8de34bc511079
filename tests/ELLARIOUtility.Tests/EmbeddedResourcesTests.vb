Imports System.IO

Public Class EmbeddedResourcesTests

    <Fact>
    Public Sub ExtractResource_WritesTheEntryAssemblysEmbeddedFile()
        ' The folder does not exist yet; extraction must place sample.txt in it.
        Dim folder = Path.Combine(Path.GetTempPath(), "eu-extract-" & Guid.NewGuid().ToString("N"))
        Dim result = Path.GetTempFileName()
        Dim domain = AppDomain.CreateDomain("host", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' Program.Main runs as the entry assembly in the new domain and gets the result file
            ' and the folder.
            Assert.Equal(0, domain.ExecuteAssembly(GetType(EmbeddedResourcesTests).Assembly.Location, New String() {result, folder}))
        Finally
            ' The domain is unloaded even when the run fails.
            AppDomain.Unload(domain)
        End Try
        Dim extracted = File.ReadAllText(result)
        Assert.Equal(Path.Combine(folder, "sample.txt"), extracted)
        Assert.Equal("embedded sample" & vbLf, File.ReadAllText(extracted))
    End Sub

End Class

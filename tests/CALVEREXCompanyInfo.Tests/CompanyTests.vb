Imports System.IO

''' <summary>
''' The About box's visible controls are expected to include "Version " and "OK", which holds only
''' after ShowAboutControls has run.
''' </summary>
Public Class CompanyTests

    <Fact>
    Public Sub Company_LoadsItsEmbeddedFilesAndFillsInItsTexts()
        Dim result = Path.GetTempFileName()
        ' The child domain copies this domain's setup, and ExecuteAssembly makes this test
        ' assembly its entry assembly. Program.Main writes its findings to the temp file and
        ' returns 0.
        Dim domain = AppDomain.CreateDomain("host", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Assert.Equal(0, domain.ExecuteAssembly(GetType(CompanyTests).Assembly.Location, New String() {result}))
        Finally
            AppDomain.Unload(domain)
        End Try
        ' The lines come in Program.Main's order: icon size, background width, splash width, the
        ' filled-in About text with newlines turned into "|", then title, product and version.
        Dim lines = File.ReadAllLines(result)
        Assert.Equal("icon 16x16", lines(0))
        Assert.Equal("background 8", lines(1))
        Assert.Equal("splash 8", lines(2))
        Assert.Equal(String.Join("|", "CALVEREXCompanyInfo.Tests", "Version 1.0.0.0", "", Company.FullName, Company.WebURL, ""), lines(3))
        Assert.Equal("CALVEREXCompanyInfo.Tests|CALVEREXCompanyInfo.Tests|1.0.0.0", lines(4))
    End Sub

End Class

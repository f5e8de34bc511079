Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Entry point used when a test runs this assembly in its own AppDomain, where it is the entry
''' assembly the way a program's exe is: writes what Company loads to args(0), one item a line.
''' </summary>
Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        Dim lines As New List(Of String)
        Using icon = Company.Icon
            lines.Add("icon " & icon.Width & "x" & icon.Height)
        End Using
        lines.Add("background " & Company.BackgroundImage.Width)
        lines.Add("splash " & Company.SplashBackgroundImage.Width)
        Using rtb As New RichTextBox()
            rtb.Rtf = New StreamReader(Company.AboutRTF).ReadToEnd()
            Company.FillInCompanyInfo(rtb)
            lines.Add(rtb.Text.Replace(vbLf, "|"))
        End Using
        lines.Add(Company.Title & "|" & Company.ProductName & "|" & Company.VersionString)
        File.WriteAllLines(args(0), lines.ToArray())
        Return 0
    End Function
End Module

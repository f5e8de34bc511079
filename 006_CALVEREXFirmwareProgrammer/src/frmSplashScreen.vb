Imports CALVEREX.CompanyInfo

Namespace Global.CALVEREX.About
    ''' <summary>
    ''' The splash screen over the company's splash image; ShowAboutControls turns it into the About
    ''' box: the company's About text filled in with company, product and version, and an OK button.
    ''' </summary>
    Public Class frmSplashScreen
        Inherits Form

        Private ReadOnly _title As New Label With {.Name = "lblTitle", .Dock = DockStyle.Top, .Height = 40, .BackColor = Color.Transparent, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 14, FontStyle.Bold)}
        Private ReadOnly _version As New Label With {.Name = "lblVersion", .Dock = DockStyle.Top, .Height = 24, .BackColor = Color.Transparent}
        Private ReadOnly _aboutText As New RichTextBox With {.Name = "rtbAbout", .Dock = DockStyle.Fill, .ReadOnly = True, .Visible = False}
        Private ReadOnly _ok As New Button With {.Name = "btnOK", .Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK, .Visible = False}

        Public Sub New()
            Name = "frmSplashScreen"
            Text = Company.ProductName
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.CenterScreen
            ShowInTaskbar = False
            ClientSize = New Size(480, 320)
            Try
                BackgroundImage = Company.SplashBackgroundImage
                BackgroundImageLayout = ImageLayout.Stretch
            Catch ex As ArgumentException
                ' No splash image: the plain form serves.
            End Try
            _title.Text = String.Format("{0} {1}", Company.FullName, Company.ProductName)
            _version.Text = "Version " & Company.VersionString
            Controls.Add(_aboutText)
            Controls.Add(_version)
            Controls.Add(_title)
            Controls.Add(_ok)
            AcceptButton = _ok
        End Sub

        ''' <summary>
        ''' Shows the About text and the OK button, with a dialog border.
        ''' </summary>
        Public Sub ShowAboutControls()
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            Text = "About " & Company.ProductName
            Dim rtf As IO.Stream = Company.AboutRTF
            If rtf IsNot Nothing Then
                _aboutText.LoadFile(rtf, RichTextBoxStreamType.RichText)
                Company.FillInCompanyInfo(_aboutText)
            Else
                _aboutText.Text = String.Format("{0}{1}{2}{1}{3}{1}{4}{1}{5}", Company.Copyright, vbNewLine, Company.LegalName, Company.Phone, Company.TechEmail, Company.WebURL)
            End If
            _aboutText.Visible = True
            _ok.Visible = True
        End Sub
    End Class
End Namespace

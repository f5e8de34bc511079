Imports System.Reflection

Namespace Net20
    ''' <summary>
    ''' About page of an application: title, version, description, company and copyright read from
    ''' the entry assembly's attributes, and an OK button. Derived forms add their own controls.
    ''' </summary>
    Public Class BaseApplicationAboutForm
        Inherits Form

        ''' <summary>
        ''' Assigned only in the constructor, so derived forms can move, resize or restyle these
        ''' controls but cannot replace them.
        ''' </summary>
        Protected ReadOnly InfoLabel As Label
        Protected ReadOnly OkButton As Button

        Public Sub New()
            ' Every text on the form (caption, version and attribute lines) is read from the
            ' assembly returned here.
            Dim asm As Assembly = Utility.ApplicationUtility.ApplicationInfo.GetAssembly()
            Dim title As String = AttributeText(Of AssemblyTitleAttribute)(asm, Function(a) a.Title)
            ' With no AssemblyTitle, or an empty one, the assembly's simple name is used in the
            ' caption and on the first line.
            If title = "" Then title = asm.GetName().Name

            Text = "About " & title
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(360, 200)

            InfoLabel = New Label With {.Location = New Point(12, 12), .Size = New Size(336, 140), .Name = "InfoLabel"}
            InfoLabel.Text = String.Join(Environment.NewLine, New String() { _
                title, _
                "Version " & asm.GetName().Version.ToString(), _
                AttributeText(Of AssemblyDescriptionAttribute)(asm, Function(a) a.Description), _
                AttributeText(Of AssemblyCompanyAttribute)(asm, Function(a) a.Company), _
                AttributeText(Of AssemblyCopyrightAttribute)(asm, Function(a) a.Copyright)})

            OkButton = New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Name = "OkButton", _
                                        .Location = New Point(273, 165), .Size = New Size(75, 23)}
            Controls.Add(InfoLabel)
            Controls.Add(OkButton)
            ' One button as both accept and cancel button lets Enter and Esc close the dialog,
            ' both with DialogResult.OK.
            AcceptButton = OkButton
            CancelButton = OkButton
        End Sub

        ''' <summary>
        ''' Returns "" when the assembly has no attribute of type T, otherwise whatever read picks
        ''' from that attribute.
        ''' </summary>
        Private Shared Function AttributeText(Of T As Attribute)(ByVal asm As Assembly, ByVal read As Func(Of T, String)) As String
            Dim attr As T = CType(Attribute.GetCustomAttribute(asm, GetType(T)), T)
            If attr Is Nothing Then Return ""
            Return read(attr)
        End Function

    End Class
End Namespace

' Shows the application's About form through its base form, and when the change-log link is
' clicked it passes that link's Tag to OpenUrl.
Imports System.Deployment.Application
Public Class About
    Inherits ELLARIO.Utility.WinForms.Net20.BaseApplicationAboutForm


    #Region "Constructors"

    Public Sub New()
        MyBase.new()
    End Sub

    #End Region


    Private Sub ChangeLogLinkLabel_linkClicked( _
            ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) _
            Handles ChangeLogLinkLabel.LinkClicked
        Dim lnkLbl As System.Windows.Forms.LinkLabel = CType(sender, System.Windows.Forms.LinkLabel)
        ' The target comes from the Tag, not the visible link text; the Object value is converted
        ' to String implicitly.
        Dim tgt As String = lnkLbl.Tag()
        OpenUrl(tgt)
    End Sub
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class About
    Inherits ELLARIO.Utility.WinForms.Net20.BaseApplicationAboutForm

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ChangeLogLinkLabel As LinkLabel
End Class

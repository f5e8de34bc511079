' Builds a designer category attribute whose text is looked up by resource name in the project's
' string resources.
Imports System.ComponentModel

Namespace Attributes
    Friend NotInheritable Class LocalizedCategoryAttribute
        Inherits CategoryAttribute

        Public Sub New(ByVal resourceName As String)
            MyBase.New(My.Resources.Resources.ResourceManager.GetString(resourceName))
        End Sub
    End Class
End Namespace

' Window class whose Hide shadows the base Hide and simply forwards to it.
Namespace Views
	Public Class ToolWindow

		Public Sub New()
			InitializeComponent()
		End Sub

		Public Shadows Sub Hide()
			MyBase.Hide()
		End Sub
	End Class
End Namespace

Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Namespace FormsUtility
Public Class DateTimePickerEditor
    Inherits UITypeEditor

    ''' <summary>
    ''' Creates and displays the DateTimePickerControl UserControl
    ''' </summary>
    ''' <param name="context">ITypeDescriptorContext</param>
    ''' <param name="provider">IServiceProvider</param>
    ''' <param name="value">The Value to edit</param>
    ''' <returns>The passed or modified Value</returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, ByVal value As Object) As Object


        ' The base editor returns value unchanged, so no drop-down is shown without a grid
        ' context.
        If context Is Nothing OrElse context.Instance Is Nothing OrElse provider Is Nothing Then

            Return MyBase.EditValue(context, provider, value)

        Else

            Dim svc As IWindowsFormsEditorService = TryCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            ' A Nothing value converts to DateTime.MinValue, which the control replaces with the
            ' current time.
            Dim picker As New DateTimePickerControl(svc, CType(value, DateTime))

            ' Blocks until the control calls CloseDropDown or loses focus, so Accepted is read
            ' only after editing ends.
            svc.DropDownControl(picker)


            If picker.Accepted Then
                value = picker.Value
            End If

            picker.Dispose()

        End If

        Return value


    End Function

    ''' <summary>
    ''' Indicates to the PropertyGrid item that this Editor requires a drop-down control.
    ''' </summary>
    ''' <param name="context">ITypeDescriptorContext</param>
    ''' <returns>UITypeEditorEditStyle.DropDown</returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function GetEditStyle(context As ITypeDescriptorContext) _
        As UITypeEditorEditStyle

        ' Keep these conditions in step with EditValue, or the grid shows a drop-down arrow that
        ' opens nothing.
        If context IsNot Nothing AndAlso context.Instance IsNot Nothing Then
            Return UITypeEditorEditStyle.DropDown
        End If

        Return MyBase.GetEditStyle(context)
    End Function

End Class
End Namespace

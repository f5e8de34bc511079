' Binds an enum's entries to a WinForms list control, showing each Key and storing its Value; the
' selection overloads fill the control first, then set SelectedValue.
Imports System.Windows.Forms
Imports ELLARIO.Utility.EnumUtility

Public Class EnumLib
    Public Overloads Shared Sub FillListControl(ByVal enumType As Type, ByVal ctl As ListControl)
        With ctl
            .DataSource = New BindingSource(EnumUtility.EnumLib.GetEnumAsDictionary(enumType), Nothing)
            .ValueMember = "Value"
            .DisplayMember = "Key"
        End With
    End Sub

    Public Overloads Shared Sub FillListControl(ByVal enumType As Type, ByVal ctl As ListControl, ByVal selection As [Enum])
        FillListControl(enumType, ctl)
        ctl.SelectedValue = selection
    End Sub

    Public Overloads Shared Sub FillListControl(ByVal enumType As Type, ByVal ctl As ListControl, ByVal selection As String)
        FillListControl(enumType, ctl)
        ' Enum.Parse throws if the text names no member of enumType.
        ctl.SelectedValue = [Enum].Parse(enumType, selection)
    End Sub

End Class

Imports System.ComponentModel
Imports System.Reflection

Namespace EnumUtility
Public Class EnumDescriptionConverter

    ''' <summary>
    ''' Returns the text of the value's Description attribute, or its name when it has none.
    ''' </summary>
    Public Shared Function GetEnumDescription(ByVal value As [Enum]) As String
        Dim field As FieldInfo = value.GetType().GetField(value.ToString())
        If field Is Nothing Then Return value.ToString()
        Dim attributes() As Object = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
        If attributes.Length > 0 Then Return CType(attributes(0), DescriptionAttribute).Description
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Returns the value of enumType whose description is the given text, or Nothing when none
    ''' has it.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal enumType As Type, ByVal description As String) As Object
        For Each value As [Enum] In [Enum].GetValues(enumType)
            If GetEnumDescription(value) = description Then Return value
        Next
        Return Nothing
    End Function

End Class
End Namespace

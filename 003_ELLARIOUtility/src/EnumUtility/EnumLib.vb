Namespace EnumUtility
Public Class EnumLib

    ''' <summary>
    ''' Returns the values of enumType keyed by their descriptions, in declaration order.
    ''' </summary>
    Public Shared Function GetEnumAsDictionary(ByVal enumType As Type) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        For Each value As [Enum] In [Enum].GetValues(enumType)
            result.Add(EnumDescriptionConverter.GetEnumDescription(value), value)
        Next
        Return result
    End Function

End Class
End Namespace

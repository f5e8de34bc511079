Imports System.Runtime.CompilerServices

Namespace Extensions
Public Module StringExtensions

    ''' <summary>
    ''' Turns the escapes "\n" and "\t" written in a literal into a new line and a tab.
    ''' </summary>
    <Extension()> _
    Public Function T(ByVal text As String) As String
        Return text.Replace("\n", Environment.NewLine).Replace("\t", vbTab)
    End Function

End Module

Public Module DoubleExtensions

    ''' <summary>
    ''' Returns the value held within min and max.
    ''' </summary>
    <Extension()> _
    Public Function LimitTo(ByVal value As Double, ByVal min As Double, ByVal max As Double) As Double
        Return Math.Min(Math.Max(value, min), max)
    End Function

End Module
End Namespace

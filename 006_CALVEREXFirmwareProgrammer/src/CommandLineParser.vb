' Parses program arguments against a shared set of options registered in advance. A leading "/",
' "-" or "--" is stripped from each argument first. The argument is then tried as a bare
' registered name (value "1"), then as name:value or name=value, and otherwise it is collected as
' a value of the anonymous option. Options must be added to CommandLineParser.Options before
' ParseCommandLine runs, because unregistered names are never created, and results are read back
' by name through GetOption.
Imports System.Text.RegularExpressions

Public Class CommandLineOption
    Public Name As String
    Public Value As String
    Public IsAnonymous As Boolean
    Public MultiValue As String()

    Public Sub New()
    End Sub

    Public Sub New(ByVal optionName As String)
        Name = optionName
    End Sub

    Public Sub New(ByVal optionName As String, ByVal anonymous As Boolean)
        Name = optionName
        IsAnonymous = anonymous
    End Sub
End Class

Public Class CommandLineOptionCollection
    Inherits Dictionary(Of String, CommandLineOption)

    ''' <summary>
    ''' Matches on the Name field, not on the dictionary key.
    ''' </summary>
    Public Function Contains(ByVal optionName As String) As Boolean
        For Each opt As CommandLineOption In Values
            If opt.Name = optionName Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' When several options share a Name, the last one enumerated is returned, and Nothing is
    ''' returned when none matches.
    ''' </summary>
    Public Function GetOption(ByVal optionName As String) As CommandLineOption
        Dim found As CommandLineOption = Nothing
        For Each opt As CommandLineOption In Values
            If opt.Name = optionName Then found = opt
        Next
        Return found
    End Function

    Public Function GetAnonymousOption() As CommandLineOption
        Dim found As CommandLineOption = Nothing
        For Each opt As CommandLineOption In Values
            If opt.IsAnonymous Then found = opt
        Next
        Return found
    End Function

    Public Overloads Sub Add(ByVal optionName As String)
        Add(optionName, New CommandLineOption(optionName))
    End Sub

    Public Overloads Sub Add(ByVal optionName As String, ByVal isAnonymous As Boolean)
        Add(optionName, New CommandLineOption(optionName, isAnonymous))
    End Sub
End Class

Public Class CommandLineParser
    ''' <summary>
    ''' Names start with a letter or digit and continue with letters, digits, "_" or "-". The
    ''' optional tail after ":" or "=" is the value, which may be empty.
    ''' </summary>
    Private Shared _argNameValueRegex As New Regex("^([a-z0-9][a-z0-9_-]*)(?:[:=](.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared _argNameRegex As New Regex("^([a-z0-9][a-z0-9_-]*)$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Public Shared Options As New CommandLineOptionCollection

    Public Shared Sub ParseCommandLine(ByVal args As String())
        For Each arg As String In args
            ' Example: "--verbose" becomes "verbose" and sets Value to "1". "/port:COM3" fails the
            ' bare-name test and gives "port" the Value "COM3". "-unknown" matches no registered
            ' name and is stored, dash included, as an anonymous value.
            If TryParseName(RemovePrefix(arg)) Then Continue For
            If TryParseNameValue(RemovePrefix(arg)) Then Continue For
            TryParseValue(arg)
        Next
    End Sub

    Private Shared Function TryParseNameValue(ByVal arg As String) As Boolean
        Dim m As Match = _argNameValueRegex.Match(arg)
        If m Is Nothing Then Return False
        If m.Groups.Count <> 3 Then Return False

        Dim name As String = m.Groups(1).Value.Trim()
        Dim opt As CommandLineOption = Options.GetOption(name)
        If opt Is Nothing Then Return False

        opt.Value = m.Groups(2).Value.Trim()
        Return True
    End Function

    Private Shared Function TryParseName(ByVal arg As String) As Boolean
        Dim m As Match = _argNameRegex.Match(arg)
        If m Is Nothing Then Return False
        If m.Groups.Count <> 2 Then Return False

        Dim name As String = m.Groups(1).Value.Trim()
        Dim opt As CommandLineOption = Options.GetOption(name)
        If opt Is Nothing Then Return False

        opt.Value = "1"
        Return True
    End Function

    Private Shared Function TryParseValue(ByVal arg As String) As Boolean
        Dim opt As CommandLineOption = Options.GetAnonymousOption()
        If opt Is Nothing Then Return False

        ' Value keeps only the first anonymous argument, while MultiValue receives every one in
        ' order, growing by one slot per argument.
        If opt.Value = "" Then opt.Value = arg

        Dim index As Integer
        If opt.MultiValue Is Nothing Then
            opt.MultiValue = New String() {arg}
        Else
            ReDim Preserve opt.MultiValue(opt.MultiValue.Length)
            index = opt.MultiValue.Length - 1
            opt.MultiValue(index) = arg
        End If
        Return True
    End Function

    Private Shared Function RemovePrefix(ByVal arg As String) As String
        ' A leading "//" is left intact, so a path such as "//host/share" passes through unchanged
        ' and ends up as an anonymous value.
        If arg.StartsWith("/") And Not arg.StartsWith("//") Then
            Return arg.Substring(1)
        ElseIf arg.StartsWith("--") Then
            Return arg.Substring(2)
        ElseIf arg.StartsWith("-") Then
            Return arg.Substring(1)
        Else
            Return arg
        End If
    End Function
End Class

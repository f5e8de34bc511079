' Holds one shared, replaceable style object for each kind of message the program displays. Each
' style is built once from a color and either a font style or a font family plus a flag. Callers
' read the styles through the shared properties and may swap any of them out. SetFont then pushes
' one font to the styles gathered by GetMessageTypesArray, which reads the fields at call time, so
' styles swapped in later also receive it.
Imports System.Drawing

Public Class MessageTypes

    ''' <summary>
    ''' These defaults build _defaultFont; the styles below take their colors directly, and only
    ''' _normal uses _defaultColor.
    ''' </summary>
    Private Shared _defaultSize As Single = 8.5F
    Private Shared _defaultStyle As FontStyle = FontStyle.Regular
    Private Shared _defaultColor As Color = SystemColors.WindowText
    Private Shared _defaultFamily As FontFamily = FontFamily.GenericSansSerif
    Private Shared _defaultFont As Font = New Font(_defaultFamily, _defaultSize, _defaultStyle)

    Private Shared _normal As New NormalMessage(_defaultColor, FontStyle.Regular)
    Private Shared _success As New SuccessMessage(Color.Green, FontStyle.Bold)
    Private Shared _help As New HelpMessage(Color.CornflowerBlue)
    Private Shared _warning As New WarningMessage(Color.Orange, FontStyle.Bold)
    Private Shared _error As New ErrorMessage(Color.Red, FontStyle.Bold)

    ''' <summary>
    ''' Monospaced styles: the last constructor argument is False for the two port-traffic styles
    ''' and True for the three programming-result styles.
    ''' </summary>
    Private Shared _incoming As New IncomingMessage(Color.Blue, FontFamily.GenericMonospace, False)
    Private Shared _outgoing As New OutgoingMessage(Color.BlueViolet, FontFamily.GenericMonospace, False)
    Private Shared _programmedOkMessage As New ProgrammedOkMessage(Color.Green, FontFamily.GenericMonospace, True)
    Private Shared _programErrorMessage As New ProgramErrorMessage(Color.Red, FontFamily.GenericMonospace, True)
    Private Shared _programWarningMessage As New ProgramWarningMessage(Color.Orange, FontFamily.GenericMonospace, True)

    Public Shared Property Normal As NormalMessage
        Get
            Return _normal
        End Get
        Set(value As NormalMessage)
            _normal = value
        End Set
    End Property

    Public Shared Property Success As SuccessMessage
        Get
            Return _success
        End Get
        Set(value As SuccessMessage)
            _success = value
        End Set
    End Property

    Public Shared Property Help As HelpMessage
        Get
            Return _help
        End Get
        Set(value As HelpMessage)
            _help = value
        End Set
    End Property

    Public Shared Property Warning As WarningMessage
        Get
            Return _warning
        End Get
        Set(value As WarningMessage)
            _warning = value
        End Set
    End Property

    Public Shared Property [Error] As ErrorMessage
        Get
            Return _error
        End Get
        Set(value As ErrorMessage)
            _error = value
        End Set
    End Property

    Public Shared Property Incoming As IncomingMessage
        Get
            Return _incoming
        End Get
        Set(value As IncomingMessage)
            _incoming = value
        End Set
    End Property

    Public Shared Property Outgoing As OutgoingMessage
        Get
            Return _outgoing
        End Get
        Set(value As OutgoingMessage)
            _outgoing = value
        End Set
    End Property

    Public Shared Property ProgrammedOk As ProgrammedOkMessage
        Get
            Return _programmedOkMessage
        End Get
        Set(value As ProgrammedOkMessage)
            _programmedOkMessage = value
        End Set
    End Property

    Public Shared Property ProgramErrorMessage As ProgramErrorMessage
        Get
            Return _programErrorMessage
        End Get
        Set(value As ProgramErrorMessage)
            _programErrorMessage = value
        End Set
    End Property

    Public Shared Property ProgramWarningMessage As ProgramWarningMessage
        Get
            Return _programWarningMessage
        End Get
        Set(value As ProgramWarningMessage)
            _programWarningMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Passes font and forceAttributes unchanged to each style's own SetFont, so each style decides
    ''' how the font combines with its color and style.
    ''' </summary>
    Public Shared Sub SetFont(font As Font, Optional forceAttributes As Boolean = False)
        For Each msg As IMessageType In GetMessageTypesArray()
            msg.SetFont(font, forceAttributes)
        Next
    End Sub

    Private Shared Function GetMessageTypesArray() As Array

        ' Only the first seven styles are listed, so SetFont leaves ProgrammedOk,
        ' ProgramErrorMessage and ProgramWarningMessage with their own fonts; a style replaced
        ' through its setter is picked up because the fields are read on each call.
        Return New IMessageType() {_normal, _success, _help, _warning, _error, _incoming, _outgoing}

    End Function


End Class

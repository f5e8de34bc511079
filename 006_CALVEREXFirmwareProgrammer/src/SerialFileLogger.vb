' Writes serial port capture text to a file through a dedicated NLog logger and file target
' registered under one fixed name. The constructor installs the target and rule in NLog's live
' configuration. Log, InsertHeader and InsertMessage write through that logger, Filename redirects
' the same target, and Email sends the file as an attachment.
Imports System.IO
Imports NLog

Public Class SerialFileLogger

    Private Const LOGGER_NAME As String = "SerialFileLogger"

    Private _CaptureMode As FileCaptureModes

    Private _filename As String

    Private _logger As Logger

    Public Enum FileCaptureModes
        PlainText
        Html
    End Enum

    Public Property CaptureMode As FileCaptureModes
        Get
            Return _CaptureMode
        End Get
        Set(value As FileCaptureModes)
            _CaptureMode = value
        End Set
    End Property

    Public Property Filename As String
        Get
            Return _filename
        End Get
        Set(value As String)

            ' Looks up the target that the constructor registered, so this setter depends on an
            ' instance having been constructed first.
            Dim target As NLog.Targets.FileTarget = NLog.LogManager.Configuration.FindTargetByName(LOGGER_NAME)
            target.FileName = value

            _filename = value

        End Set
    End Property

    Public Sub New(filename As String, mode As FileCaptureModes)

        CaptureMode = mode
        _filename = filename

        Dim config As NLog.Config.LoggingConfiguration = NLog.LogManager.Configuration

        ' The message-only layout with no line ending writes text exactly as passed, so callers
        ' must supply their own line breaks.
        Dim fileTarget As NLog.Targets.FileTarget = New NLog.Targets.FileTarget() With { _
            .FileName = filename, _
            .Layout = "${message}", _
            .LineEnding = NLog.Targets.LineEndingMode.None _
        }

        ' The rule and target are added to the live configuration. Reassigning Configuration
        ' below makes NLog apply them. Each new instance adds its own rule and target under
        ' the same name, replacing any rule left by an earlier instance.
        For i As Integer = config.LoggingRules.Count - 1 To 0 Step -1
            If config.LoggingRules(i).LoggerNamePattern = LOGGER_NAME Then
                config.LoggingRules.RemoveAt(i)
            End If
        Next

        ' The minimum level of Debug lets the Info calls below through.
        Dim rule As NLog.Config.LoggingRule = New NLog.Config.LoggingRule(LOGGER_NAME, _
                                                          NLog.LogLevel.Debug, _
                                                          fileTarget)

        config.LoggingRules.Add(rule)

        config.AddTarget(LOGGER_NAME, fileTarget)

        NLog.LogManager.Configuration = config

        _logger = LogManager.GetLogger(LOGGER_NAME)

    End Sub

    Public Sub Log(message As String)
        _logger.Info(message)
    End Sub

    Public Sub Log(message As String, ParamArray args As Object())
        _logger.Info(message, args)
    End Sub

    Public Sub InsertHeader()

        Dim fi As New FileInfo(_filename)

        Dim br As String = ""

        ' A line break is added only when the file already has content, so the first header in a
        ' new file starts without blank lines.
        If fi.Exists AndAlso fi.Length > 0 Then
            br = vbCrLf
        End If

        ' Eighty dashes.
        Dim separatorLine As String = Strings.Space(80).Replace(" ", "-")

        ' Writes two optional breaks, the separator, then the time padded to 22 characters before
        ' "Starting serial port capture", then "Filename" padded to 22 before the path, then the
        ' separator again and a blank line.
        _logger.Info("{1}{1}{2}{0}{3,-22}: {4}{0}{5,-22}: {6}{0}{2}{0}{0}",
                        vbCrLf,
                        br,
                        separatorLine,
                        DateTime.Now,
                        "Starting serial port capture",
                        "Filename",
                        _filename)

    End Sub

    Public Sub InsertMessage(message As String)

        Dim fi As New FileInfo(_filename)

        Dim br As String = ""

        If fi.Exists AndAlso fi.Length > 0 Then
            br = vbCrLf
        End If

        Dim separatorLine As String = Strings.Space(80).Replace(" ", "-")

        ' Uses the same frame as the header, with the time followed by the given message on a
        ' single line.
        _logger.Info("{1}{1}{2}{0}{3,-22}: {4}{0}{2}{0}{0}",
                        vbCrLf,
                        br,
                        separatorLine,
                        DateTime.Now,
                        message)

    End Sub

    Public Sub Email()

        Dim e As New EmailHandler

        e.Body = "The serial port capture file is attached."
        e.Subject = String.Format("Serial port capture from {0}", DateTime.Now)

        e.Attachments.Add(_filename)

        e.Send()

    End Sub

End Class

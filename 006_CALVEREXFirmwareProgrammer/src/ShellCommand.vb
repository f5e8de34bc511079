''' <summary>
''' Describes one run of an external program: the executable path and arguments, the messages to
''' show, the exit code that counts as success, a timeout and a retry budget. Setting Retries also
''' resets RetriesRemaining. Each OnCompleted call spends one retry, without going below zero, and
''' then raises Completed to listeners.
''' </summary>
Public Class ShellCommand
    Inherits Command

    #Region "Members"

    Public Path As String
    Public Arguments As String
    Public SuccessMessage As String
    Public Message As String
    Public FailureMessage As String
    Public SuccessExitCode As Integer = 0
    ''' <summary>
    ''' Exit code of the SiLabs flash utility when called with no command (its version call).
    ''' </summary>
    Public Const UnknownCommandExitCode As Integer = 1
    Private _retries As Integer
    Private _retriesRemaining As Integer
    ''' <summary>
    ''' Zero means no timer. ShellExecutor copies this value into its own Timeout on every Start.
    ''' </summary>
    Public Timeout As Integer = 0
    Public ExitCodeResults As Dictionary(Of Integer, String)

    #End Region


    #Region "Properties"

    Public Property Retries() As Integer
        Get
            Return _retries
        End Get
        Set(value As Integer)
            _retries = value
            _retriesRemaining = value
        End Set
    End Property

    Public Property RetriesRemaining() As Integer
        Get
            Return _retriesRemaining
        End Get
        Set(value As Integer)
            _retriesRemaining = value
        End Set
    End Property

    #End Region


    #Region "Events"

    Public Event Completed As EventHandler

    #End Region


    #Region "Constructors"

    Public Sub New()
        MyBase.new("", ".*", ".*", 5000)
    End Sub

    Public Sub New(path As String)
        Me.New(path, "")
    End Sub

    Public Sub New(path As String, arguments As String)
        Me.New(path, arguments, "")
    End Sub

    Public Sub New(path As String, arguments As String, message As String)
        ' Chains to the parameterless constructor, so the base Command setup runs before the
        ' fields are assigned.
        Me.New()
        Me.Path = path
        Me.Arguments = arguments
        Me.Message = message
    End Sub

    #End Region


    #Region "Methods"

    Public Sub OnCompleted(sender As Object, e As EventArgs)
        ' Example: with Retries set to 2, three calls leave 1, 0, 0. Completed is raised on every
        ' call, including once the count has reached zero.
        If Not RetriesRemaining <= 0 Then
            _retriesRemaining -= 1
        End If
        RaiseEvent Completed(sender, e)
    End Sub

    #End Region

End Class

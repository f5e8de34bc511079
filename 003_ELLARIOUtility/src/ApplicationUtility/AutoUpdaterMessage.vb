' Pairs a message text with an AutoUpdaterDownloadStatus value as a mutable object; the
' constructor assigns both through the public properties, which store them without any checks.
Namespace ApplicationUtility

    Public Class AutoUpdaterMessage
        Private _Text As String
        Private _Status As AutoUpdaterDownloadStatus

        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property

        Public Property Status() As AutoUpdaterDownloadStatus
            Get
                Return _Status
            End Get
            Set(ByVal value As AutoUpdaterDownloadStatus)
                _Status = value
            End Set
        End Property

        Public Sub New(ByVal text As String, ByVal status As AutoUpdaterDownloadStatus)
            Me.Text = text
            Me.Status = status
        End Sub

    End Class

End Namespace

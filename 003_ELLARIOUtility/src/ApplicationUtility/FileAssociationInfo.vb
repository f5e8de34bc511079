' Holds the settings for one file-type association (extension, file-type key, icon path and icon
' index) as plain mutable properties with no validation.
Namespace ApplicationUtility

    Public Class FileAssociationInfo
        Private _Extension As String
        Private _FileTypeKey As String
        Private _IconPath As String
        ''' <summary>
        ''' Starts at -1 rather than the Integer default of 0, so an instance whose index was never
        ''' assigned reports -1 instead of 0.
        ''' </summary>
        Private _IconIndex As Integer = -1

        Public Property Extension() As String
            Get
                Return _Extension
            End Get
            Set(ByVal value As String)
                _Extension = value
            End Set
        End Property

        Public Property FileTypeKey() As String
            Get
                Return _FileTypeKey
            End Get
            Set(ByVal value As String)
                _FileTypeKey = value
            End Set
        End Property

        Public Property IconPath() As String
            Get
                Return _IconPath
            End Get
            Set(ByVal value As String)
                _IconPath = value
            End Set
        End Property

        Public Property IconIndex() As Integer
            Get
                Return _IconIndex
            End Get
            Set(ByVal value As Integer)
                _IconIndex = value
            End Set
        End Property
    End Class

End Namespace

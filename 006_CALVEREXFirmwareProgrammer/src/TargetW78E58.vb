''' <summary>
''' Describes the W78E58 target, whose memory is one bank from &amp;H0 to &amp;H7FFF. Banks keeps a
''' local array: with no Chip it builds that bank once and also hands it to the base class, and with
''' a Chip each read copies Chip.Banks. With a Chip present, the setter writes through to Chip and
''' re-reads it. The checksum and CRC totals pass Me.Banks to the shared TargetBase helpers, so they
''' cover the chip's banks whenever a Chip exists. The blank-check string is 8000.
''' </summary>
Public Class TargetW78E58
    Inherits TargetNonProgrammableBase

    Const _identifier As String = "W78E58"
    Private _banks As MemoryBank()

    Public Overrides ReadOnly Property TargetChip As TargetChips
        Get
            Return TargetChips.W78E58
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return System.Enum.GetName(GetType(TargetChips), TargetChip)
        End Get
    End Property

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return _identifier
        End Get
    End Property

    Public Overrides ReadOnly Property CheckType As CheckTypes
        Get
            Return CheckTypes.Checksum
        End Get
    End Property

    Public Overrides ReadOnly Property BlankCheckValue As String
        Get
            Return "8000"
        End Get
    End Property

    Public Overrides Property Banks As MemoryBank()
        Get
            If Me.Chip Is Nothing Then
                If _banks Is Nothing Then
                    _banks = New MemoryBank(0) {}
                    _banks(0) = New MemoryBank(&H0, &H7FFF)
                    MyBase.Banks = _banks
                End If
            Else
                _banks = Me.Chip.Banks
            End If
            Return _banks
        End Get
        Set(value As MemoryBank())
            If Me.Chip Is Nothing Then
                _banks = value
            Else
                Me.Chip.Banks = value
                _banks = Me.Chip.Banks
            End If
        End Set
    End Property

    Public Overrides Function GetChecksumTotal() As Long
        Return TargetBase.GetChecksumTotal(Me.Banks)
    End Function

    Public Overrides Function GetCrcTotal() As Long
        Return TargetBase.GetCRCTotal(Me.Banks)
    End Function

End Class

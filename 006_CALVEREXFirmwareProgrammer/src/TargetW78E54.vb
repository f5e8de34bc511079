''' <summary>
''' Describes the W78E54 target, whose memory is one bank from &amp;H0 to &amp;H3FFF. Banks keeps a
''' local array: with no Chip it builds that bank once and also hands it to the base class, and with
''' a Chip each read copies Chip.Banks. With a Chip present, the setter writes through to Chip and
''' re-reads it, so the local array matches what Chip returns. Checksum is the check type and C000
''' the blank-check string.
''' </summary>
Public Class TargetW78E54
    Inherits TargetNonProgrammableBase

    Const _identifier As String = "W78E54"
    Private _banks As MemoryBank()

    Public Overrides ReadOnly Property TargetChip As TargetChips
        Get
            Return TargetChips.W78E54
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

    Public Overrides Property Banks As MemoryBank()
        Get
            If Me.Chip Is Nothing Then
                If _banks Is Nothing Then
                    _banks = New MemoryBank(0) {}
                    _banks(0) = New MemoryBank(&H0, &H3FFF)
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

    Public Overrides ReadOnly Property BlankCheckValue As String
        Get
            Return "C000"
        End Get
    End Property

End Class

' Target for TargetChips.Header that adds no commands of its own. It narrows the base class to a
' single bank from &H0 to &HFF, uses CRC16 checking, accepts only Intel hex record types 00 (data)
' and 01 (end of file), and treats device replies "E" and "B" as Ok. Each of these values is built
' lazily on first read and then reused.
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords

Public Class TargetHeader
    Inherits TargetBase

#Region " Private Fields "

    Private _banksInitialized As Boolean
    Private _supportedHexRecordTypes As List(Of String)
    Private _hexrecordResponses As HexRecordStatusCollection

#End Region

#Region " Public Constructors "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Public Overridden Properties "

    Public Overrides ReadOnly Property TargetChip() As TargetChips
        Get
            Return TargetChips.Header
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return [Enum].GetName(GetType(TargetChips), TargetChip)
        End Get
    End Property

    Public Overrides Property Banks() As MemoryBank()
        Get
            ' The bank is created on the first read only; because the setter also sets the flag,
            ' banks assigned before that read are kept and not replaced.
            If Not _banksInitialized Then
                Dim localBanks(0) As MemoryBank
                localBanks(0) = New MemoryBank(&H0, &HFF)
                MyBase.Banks = localBanks
                _banksInitialized = True
            End If
            Return MyBase.Banks
        End Get
        Set(ByVal value As MemoryBank())
            MyBase.Banks = value
            _banksInitialized = True
        End Set
    End Property

    Public Overrides ReadOnly Property CheckType() As CheckTypes
        Get
            Return CheckTypes.CRC16
        End Get
    End Property

    Public Overrides ReadOnly Property SupportedHexRecordTypes() As List(Of String)
        Get
            ' The list is created once, so later reads return the same instance, and callers that
            ' change it change it for this target.
            If _supportedHexRecordTypes Is Nothing Then
                _supportedHexRecordTypes = New List(Of String)
                _supportedHexRecordTypes.Add("00")
                _supportedHexRecordTypes.Add("01")
            End If

            Return _supportedHexRecordTypes
        End Get
    End Property

    Public Overrides ReadOnly Property HexRecordResponses() As HexRecordStatusCollection
        Get
            ' Each reply code maps to a HexRecordStatus and a text; any other reply is handled by
            ' DefaultHexRecordStatusCollection.
            If _hexrecordResponses Is Nothing Then
                _hexrecordResponses = New DefaultHexRecordStatusCollection
                _hexrecordResponses.Add("E", HexRecordStatus.Ok, "End of file ok")
                _hexrecordResponses.Add("B", HexRecordStatus.Ok, "Bank select ok")
            End If

            Return _hexrecordResponses
        End Get
    End Property

#End Region

End Class

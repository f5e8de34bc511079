' Specializes the PIC target for the PIC16F716 with its own chip value, identifier and memory
' layout. Commands, hex replies and the checksum come unchanged from TargetPic.
Imports CALVEREX.FirmwareProgrammer.Logging

Public Class TargetPic16F716
    Inherits TargetPic

    Const _identifier As String = "PIC16F716"
    ''' <summary>
    ''' This flag is separate from TargetPic's private one and decides only whether this class
    ''' rebuilds its own layout.
    ''' </summary>
    Private _banksInitialized As Boolean
    Const NUM_BANKS As Integer = 1

    Public Overrides ReadOnly Property TargetChip As TargetChips
        Get
            Return TargetChips.PIC16F716
        End Get
    End Property

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return _identifier
        End Get
    End Property

    ''' <summary>
    ''' Builds one bank from &amp;H0 to &amp;H7FF with three regions: &amp;H2000-&amp;H2003,
    ''' &amp;H2006 and &amp;H2007. Only &amp;H2007 is checkable, and it is the same word the
    ''' inherited checksum reads as location 8199.
    ''' </summary>
    Public Overrides Property Banks As MemoryBank()
        Get
            If _banksInitialized = True Then Return MyBase.Banks
            Dim b(NUM_BANKS - 1) As MemoryBank

            Dim permissions As MemoryRegionPermissions
            permissions = permissions Or MemoryRegionPermissions.Readable
            permissions = permissions Or MemoryRegionPermissions.Writable
            permissions = permissions Or MemoryRegionPermissions.Erasable

            Dim fixedFlash As New MemoryRegion(&H2000, &H2003, BitArchitecture.Bits14, permissions)
            Dim constants As New MemoryRegion(&H2006, &H2006, BitArchitecture.Bits14, permissions)
            Dim userId As New MemoryRegion(&H2007, &H2007, BitArchitecture.Bits14, MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)

            b(0) = New MemoryBank(&H0, &H7FF, BitArchitecture.Bits14)
            b(0).Regions.Add(fixedFlash)
            b(0).Regions.Add(constants)
            b(0).Regions.Add(userId)
            b(0).BlankLocationValue = &H3FFF
            ' Leave as blank location value. Also set to blank location value for program erase
            Dim watch As Stopwatch = New Stopwatch()
            watch.Start()
            b(0).Erase()
            watch.Stop()
            Log.Debug("Erased {0} in {1} msecs.", Me.Identifier, watch.ElapsedMilliseconds)
            ' Assigning through MyBase runs TargetPic's setter, which sets that class's flag. The
            ' MyBase read below then returns this layout instead of TargetPic building its default
            ' &H0 to &H3FFF bank.
            MyBase.Banks = b
            _banksInitialized = True
            Return MyBase.Banks
        End Get
        Set(value As MemoryBank())
            MyBase.Banks = value
        End Set
    End Property

End Class

''' <summary>
''' Specializes the PIC target for the PIC16F883. It uses the same three regions as the PIC16F716
''' (&amp;H2000-&amp;H2003, &amp;H2006 and a checkable &amp;H2007), but its bank ends at &amp;HFFF
''' and it erases without timing. The getter assigns through MyBase before reading back, so
''' TargetPic's setter marks that class initialized and its default &amp;H3FFF bank is never built.
''' The inherited GetChecksumTotal still passes &amp;H0, &amp;H0, &amp;H7FF to bank 0.
''' </summary>
Public Class TargetPic16F883
    Inherits TargetPic

    Const _identifier As String = "PIC16F883"
    Private _banksInitialized As Boolean
    Const NUM_BANKS As Integer = 1

    Public Overrides ReadOnly Property TargetChip As TargetChips
        Get
            Return TargetChips.PIC16F883
        End Get
    End Property

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return _identifier
        End Get
    End Property

    Public Overrides Property Banks As MemoryBank()
        Get
            If _banksInitialized = True Then Return MyBase.Banks
            Dim b(NUM_BANKS - 1) As MemoryBank

            Dim permissions As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable
            Dim fixedFlash As New MemoryRegion(&H2000, &H2003, BitArchitecture.Bits14, permissions)
            Dim constants As New MemoryRegion(&H2006, &H2006, BitArchitecture.Bits14, permissions)
            Dim userId As New MemoryRegion(&H2007, &H2007, BitArchitecture.Bits14, MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)

            b(0) = New MemoryBank(&H0, &HFFF, BitArchitecture.Bits14)
            b(0).Regions.Add(fixedFlash)
            b(0).Regions.Add(constants)
            b(0).Regions.Add(userId)
            b(0).BlankLocationValue = &H3FFF
            ' Leave as blank location value. Also set to blank location value for program erase
            b(0).Erase()
            MyBase.Banks = b
            _banksInitialized = True
            Return MyBase.Banks
        End Get
        Set(value As MemoryBank())
            MyBase.Banks = value
        End Set
    End Property

End Class

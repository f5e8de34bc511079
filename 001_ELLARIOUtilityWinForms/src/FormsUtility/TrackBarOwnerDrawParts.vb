' Bit flags, each a separate power of two, so parts combine with Or.
Namespace FormsUtility
<Flags()> Public Enum TrackBarOwnerDrawParts
    None = 0
    Ticks = 1
    Thumb = 2
    Channel = 4
End Enum
End Namespace

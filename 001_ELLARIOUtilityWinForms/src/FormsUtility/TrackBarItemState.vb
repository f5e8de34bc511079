' Drawing states with fixed numeric values; no member has value 4.
Namespace FormsUtility
Public Enum TrackBarItemState
    Normal = 1
    Hot = 2
    Active = 3
    Disabled = 5
End Enum
End Namespace

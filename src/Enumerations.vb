
''' <summary>
''' Declares enums for file kinds, save and load state, and item change state; each enum's first
''' member is its zero default.
''' </summary>
Public Enum eFileType
    none
    navio
    garmin
    miomap
    route66
    navman
End Enum

Public Enum saveStatus
    none
    Saving
    Finished
    SaveError
End Enum

Public Enum loadStatus
    none
    Loading
    Finished
    LoadError
End Enum

Public Enum PoiItemStatus
    unchanged
    inserted
    updated
End Enum

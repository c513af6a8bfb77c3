''' <summary>What a layout cell shows, as Layout.GetItemTypeFromDefinition reads it from the layout definition.</summary>
Public Enum LayoutItemType
    Unknown = 0
    Blank = 1
    Camera = 2
    CameraTour = 3
    StaticImage = 4
    URL = 5
End Enum


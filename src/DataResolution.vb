''' <summary>
''' Three resolution values numbered 1 to 3, so a default of 0 matches none of them.
''' </summary>
Public Enum DataResolution
    Timer = 1
    Dage = 2
    Uger = 3
End Enum

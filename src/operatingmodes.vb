''' <summary>
''' The values of MainWindow.bytOperatingMode.
''' </summary>
Public Enum OperatingModes As Byte
    Channels = 1
    Series = 2
    Movies = 3
End Enum

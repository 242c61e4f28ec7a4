''' <summary>
''' Index values for the gdi32 GetDeviceCaps call.
''' </summary>
Public Enum DeviceCap
    ''' <summary>
    ''' Vertical height of the entire desktop in pixels, unscaled by the DPI setting.
    ''' </summary>
    DESKTOPVERTRES = 117
End Enum

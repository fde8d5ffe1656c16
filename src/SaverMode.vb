''' <summary>
''' Names the three ways the program can run: Screensaver, Preview and Demo.
''' </summary>
Public Enum SaverMode
    Screensaver
    Preview
    Demo
End Enum

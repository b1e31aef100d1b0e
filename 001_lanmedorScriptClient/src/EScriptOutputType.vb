''' <summary>
''' Names two script output modes, WriteLine and Application.
''' </summary>
Public Enum EScriptOutputType
    WriteLine
    Application
End Enum

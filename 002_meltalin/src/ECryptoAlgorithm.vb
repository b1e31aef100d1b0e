''' <summary>
''' Names four symmetric cipher choices: Rijndael, DES, RC2 and TripleDES.
''' </summary>
Public Enum ECryptoAlgorithm
    Rijndael
    DES
    RC2
    TripleDES
End Enum

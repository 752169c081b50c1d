''' <summary>
''' Five validation outcomes: Ok is zero, the four failure cases one to four.
''' </summary>
Public Enum ResultadoValidacao
    Ok = 0
    CodigoIncorreto = 1
    Expirado = 2
    SemCodigoPendente = 3
    TentativasEsgotadas = 4
End Enum

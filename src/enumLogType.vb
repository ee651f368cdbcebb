''' <summary>
''' Three log severity levels, in the order INFO, WARN, then ERRO.
''' </summary>
Public Enum enumLogType
    INFO
    WARN
    ERRO
End Enum

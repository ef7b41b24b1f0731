''' <summary>
''' Implementers expose a read-only integer id that callers can read back.
''' </summary>
Public Interface IFormAltaRapida
    ReadOnly Property IdGuardado As Integer
End Interface

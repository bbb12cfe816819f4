''' <summary>
''' Contract for types exposing a readable and writable System.Version.
''' </summary>
Public Interface IAFUVersion
    Property Version() As System.Version
End Interface

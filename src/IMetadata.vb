''' <summary>
''' Contract for types that expose a single read-only Name string.
''' </summary>
Public Interface IMetadata
    ReadOnly Property Name As String
End Interface

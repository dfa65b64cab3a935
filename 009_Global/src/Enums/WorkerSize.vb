' Groups worker size names as string constants for use wherever strings are expected.
Namespace Enums
    Public Structure WorkerSize
        Public Const D2_V2 As String = "D2_V2"
        Public Const D3_V2 As String = "D3_V2"
        Public Const D11_V2 As String = "D11_V2"
    End Structure

End Namespace

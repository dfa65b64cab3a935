Namespace DataLoaderServiceCore
    ''' <summary>
    ''' The data loader's start: runs the agent until the process ends.
    ''' </summary>
    Public Module Program
        Public Sub Main()
            Core.RunService()
        End Sub
    End Module
End Namespace

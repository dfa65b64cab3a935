''' <summary>
''' Pairs an exit code with a single log builder that loading helpers write progress messages to.
''' </summary>
Public Class DataLoaderResult

    Public ExitCode As Integer

    Private _OutputLogBuilder As New LogBuilder


    Public ReadOnly Property OutputLog As LogBuilder
        Get
            Return _OutputLogBuilder
        End Get
    End Property

End Class

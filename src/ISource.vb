''' <summary>
''' Exposes a source's inlet pipe sections by count and index, and GetAttachedInternal.
''' </summary>
Public Interface ISource

    Function InletPipesCount() As Integer
    Function GetInletPipe(ByVal i As Integer) As clsInletPipe

    Function GetAttachedInternal() As Double

End Interface

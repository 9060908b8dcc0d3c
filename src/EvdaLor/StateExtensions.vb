''' <summary>
''' Estende il comportamento di System.Collections.Generic.IDictionary(Of String, Object)
''' </summary>
Public Module StateExtensions

    ''' <summary>
    ''' A key whose stored value is Nothing counts as absent, so defaultValue comes back in both
    ''' cases.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function TryGetValue(Of T)(state As IDictionary(Of String, T), name As String, defaultValue As T) As T
        If state.ContainsKey(name) AndAlso state.Item(name) IsNot Nothing Then
            Return state.Item(name)
        Else
            Return defaultValue
        End If
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function TryGetValue(Of T)(state As IDictionary(Of String, Object), name As String, defaultValue As T) As T
        If state.ContainsKey(name) AndAlso state.Item(name) IsNot Nothing Then
            ' Converts the stored object to T; a value that can't be converted to T makes the call
            ' throw.
            Return CType(state.Item(name), T)
        Else
            Return defaultValue
        End If
    End Function

End Module

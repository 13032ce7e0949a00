Public Interface IProcesoExterno
    ''' <summary>
    ''' Realiza la comprobacion especificada.
    ''' </summary>
    ''' <returns>texto error. Cadena vacia si OK</returns>
    ''' <remarks></remarks>
    Function Comprobar() As String
End Interface

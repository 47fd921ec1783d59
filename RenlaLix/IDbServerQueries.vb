''' <summary>
''' Requires implementers to supply GetFields, a parameterless function that returns a string.
''' </summary>
Friend Interface IDbServerQueries
  Function GetFields() As String
End Interface

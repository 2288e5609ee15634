''' <summary>
''' Declares one member, GetRequestValue, that returns a request value as text.
''' </summary>
Interface IRequest
    Function GetRequestValue() As String
End Interface

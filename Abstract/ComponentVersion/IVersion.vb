' Exposes an executable's name, location and its four version parts, each as a string rather than
' a number.
Namespace ComponentVersion
    Public Interface IVersion
        ReadOnly Property EXEName() As String
        ReadOnly Property Major() As String
        ReadOnly Property Minor() As String
        ReadOnly Property Revision() As String
        ReadOnly Property Build() As String
        ReadOnly Property Path() As String
        ReadOnly Property Filename() As String
    End Interface
End Namespace

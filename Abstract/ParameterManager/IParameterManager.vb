' Gets and sets two UDL paths, for errors and for data; each call also hands back an Integer
' through ret.
Namespace ParameterManager
Public Interface IParameterManager
    Function getDbErrUDL(ByRef ret As Integer) As String
    Sub setDbErrUDL(ByVal path As String, _
            ByRef ret As Integer)
    Function getDbDataUDL(ByRef ret As Integer) As String
    Sub setDbDataUDL(ByVal path As String, _
            ByRef ret As Integer)

End Interface
End Namespace

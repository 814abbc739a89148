' Contract for writing trace messages at a level, optionally tagged with a source, under a
' write-only program name; kept out of COM.
Namespace LogManager
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface ILogTrace
    Sub trace(ByVal level As TraceLevels, ByVal message As String)
    Sub trace(ByVal level As TraceLevels, ByVal message As String, ByVal source As String)
    WriteOnly Property programName() As String

    Enum TraceLevels
        undefined = 0
        info = 1
        warning = 2
        critical = 3
        success = 4
    End Enum
End Interface
End Namespace

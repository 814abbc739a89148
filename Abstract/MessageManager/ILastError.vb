' Read-write contract for an error record, implemented by CLastError and copied field by field in
' OError.
Namespace MessageManager
Public Interface ILastError
    Property Code() As Long
    Property Message() As String
    Property Category() As Integer
    Property CodeButtons() As Long
    Property Level() As Long
    Property IdHelp() As Long
    Property AlterMessage() As String
    Property Source() As String
End Interface
End Namespace

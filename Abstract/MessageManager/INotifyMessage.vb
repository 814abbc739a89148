' Listener that receives an error record; Notificator.fire ignores the returned Long.
Namespace MessageManager
Public Interface INotifyMessage
    Function errNotify(ByVal msg As ILastError) As Long
End Interface
End Namespace

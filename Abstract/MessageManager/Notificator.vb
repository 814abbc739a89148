' Broadcasts one error record to every listener in its public notifications list. Set the message
' through the constructor or property before calling fire, which throws MessageUnknownException
' when none is set and ignores listener return values.
Namespace MessageManager
Public Class Notificator
    Private m_message As ILastError
    Public notifications As New Notifications

    Public Sub New()
        ' do nothing
    End Sub

    Public Sub New(ByVal message As ILastError)
        Me.m_message = message
    End Sub

    Public Property message() As ILastError
        Get
            Return m_message
        End Get
        Set(ByVal Value As ILastError)
            m_message = Value
        End Set
    End Property

    Public Sub fire()
        If m_message Is Nothing Then
            Throw New MessageUnknownException
        End If
        For Each il As INotifyMessage In notifications
            il.errNotify(m_message)
        Next
    End Sub
End Class
End Namespace

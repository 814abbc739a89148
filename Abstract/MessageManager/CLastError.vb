' Plain mutable holder for one error's details, from numeric code and message to help id and an
' alternative text. Each property reads or writes its backing field with no checks, so unset
' strings stay Nothing and numbers zero until assigned. OError keeps one instance as its persisted
' error and returns fresh copies of it, and Notificator hands ILastError values like this to each
' listener.
Namespace MessageManager
Public Class CLastError
    Implements ILastError

    Private _Code As Long
    Private _Message As String
    ''' <summary>
    ''' Category is the only Integer among the numeric fields; the other four are Long, matching
    ''' ILastError.
    ''' </summary>
    Private _Category As Integer
    Private _CodeButtons As Long
    Private _Level As Long
    Private _IdHelp As Long
    ''' <summary>
    ''' Alternative text stored beside Message; OError copies and resets it along with every other
    ''' field.
    ''' </summary>
    Private _AlterMessage As String
    Private _Source As String

    Public Property AlterMessage() As String Implements ILastError.AlterMessage
        Get
            Return _AlterMessage
        End Get
        Set(ByVal Value As String)
            _AlterMessage = Value
        End Set
    End Property

    Public Property Category() As Integer Implements ILastError.Category
        Get
            Return _Category
        End Get
        Set(ByVal Value As Integer)
            _Category = Value
        End Set
    End Property

    Public Property Code() As Long Implements ILastError.Code
        Get
            Return _Code
        End Get
        Set(ByVal Value As Long)
            _Code = Value
        End Set
    End Property

    Public Property CodeButtons() As Long Implements ILastError.CodeButtons
        Get
            Return _CodeButtons
        End Get
        Set(ByVal Value As Long)
            _CodeButtons = Value
        End Set
    End Property

    Public Property IdHelp() As Long Implements ILastError.IdHelp
        Get
            Return _IdHelp
        End Get
        Set(ByVal Value As Long)
            _IdHelp = Value
        End Set
    End Property

    Public Property Level() As Long Implements ILastError.Level
        Get
            Return _Level
        End Get
        Set(ByVal Value As Long)
            _Level = Value
        End Set
    End Property

    Public Property Message() As String Implements ILastError.Message
        Get
            Return _Message
        End Get
        Set(ByVal Value As String)
            _Message = Value
        End Set
    End Property

    Public Property Source() As String Implements ILastError.Source
        Get
            Return _Source
        End Get
        Set(ByVal Value As String)
            _Source = Value
        End Set
    End Property

End Class
End Namespace

Namespace LogManager.LogTrace
''' <summary>
''' Where a trace plug-in writes, and the size in kilobytes at which its container is moved aside.
''' </summary>
Public Interface IAccessory
    Property logContainer() As String
    Property logContainerSize() As Integer
End Interface

Public Interface ILogTrace
    Inherits IAccessory

    Sub trace(ByVal level As TraceLevels, ByVal message As String)
    Sub trace(ByVal level As TraceLevels, ByVal message As String, ByVal source As String)
    WriteOnly Property programName() As String
    Property logContainerStorePath() As String

    ''' <summary>
    ''' The first four keep the values of Abstract.LogManager.ILogTrace.TraceLevels, which callers
    ''' pass in.
    ''' </summary>
    Enum TraceLevels
        UNDF = 0
        INFO = 1
        WARN = 2
        CRIT = 3
        DEBG = 4
        NONE = 5
    End Enum
End Interface
End Namespace

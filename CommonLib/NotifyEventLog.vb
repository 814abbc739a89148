''' <summary>
''' Implementation of INotifyMessage, to get Windows System Log.
''' </summary>
''' <remarks></remarks>
Public Class NotifyEventLog
    Implements Abstract.MessageManager.INotifyMessage
    ''' <summary>
    ''' errNotify compares msg.Level with these values to pick the event log entry type, and only
    ''' these three levels are mapped.
    ''' </summary>
    Enum SystemEventErrorLevel
        information = 64
        warning = 48
        failure = 16
    End Enum

    Private _logRegisterName As String
    Private _appSource As String

    ''' <summary>
    ''' When SourceExists finds no source named _logRegisterName, source _appSource is created in
    ''' the log _logRegisterName. An ArgumentException from either call is ignored, so construction
    ''' still succeeds.
    ''' </summary>
    Public Sub New(ByVal logRegisterName As String, appSource As String)
        _logRegisterName = logRegisterName
        _appSource = appSource
        Try
            If Not System.Diagnostics.EventLog.SourceExists(_logRegisterName) Then
                System.Diagnostics.EventLog.CreateEventSource(_appSource, _logRegisterName)
            End If
        Catch ex As ArgumentException
        End Try
    End Sub
    ''' <summary>
    ''' notifyer implementation
    ''' </summary>
    ''' <param name="msg">ILastError notify info</param>
    ''' <returns>0 if not saved, nz otherwise</returns>
    Public Function errNotify(msg As Abstract.MessageManager.ILastError) As Long Implements Abstract.MessageManager.INotifyMessage.errNotify
        Try
            Dim etype As System.Diagnostics.EventLogEntryType
            Dim x As Boolean = System.Diagnostics.EventLog.SourceExists(_logRegisterName)
            ' A level outside the three values leaves etype at its default zero value.
            Select Case msg.Level
                Case SystemEventErrorLevel.failure
                    etype = EventLogEntryType.Error
                Case SystemEventErrorLevel.information
                    etype = EventLogEntryType.Information
                Case SystemEventErrorLevel.warning
                    etype = EventLogEntryType.Warning
            End Select
            ' Integer.Parse throws on a non-numeric Code, and that error or any write failure
            ' lands in the Catch, which returns 0.
            System.Diagnostics.EventLog.WriteEntry(_logRegisterName, msg.Message, etype, Integer.Parse(msg.Code), msg.Category)
            Return True
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Class

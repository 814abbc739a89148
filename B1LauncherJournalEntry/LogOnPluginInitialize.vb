' Sets up and drives message tracing for the importer. initLogManager builds a Manager from a
' configuration file, reads the plug-in list and loads the first plug-in by reflection from the
' Plug-Ins folder, keeping the instance in traceType and its settings in plugInsCfg. writeTrace
' and writeTraceActivity then pass messages to that instance, and writeTraceActivity first filters
' them by level and the _config switches. Failures while loading or tracing go to the Windows
' event log through writeSystemEventLog and NotifyEventLog. initLogManager must succeed before
' either trace method runs, because both read traceType and plugInsCfg.
Imports B1LauncherJournalEntry.Application
Imports CommonLib
Imports GARNOLIOLogService
Imports GARNOLIOLogService.LogManager

Module MAppPlugIns
    Public plugIns As Dictionary(Of String, PlugIn)
    Public plugInsCfg As Dictionary(Of String, ConfigParam)

    Public logManager As Manager

    ''' <summary>
    ''' Declared As Object, so setting logContainerStorePath on it is late-bound and is resolved
    ''' only at run time.
    ''' </summary>
    Public traceType As Object

    Public Function initTracePlugIn(pluginName As String) As Boolean
        Dim ret As Boolean = False
        Dim pc As PlugIn

        ' The Dictionary indexer throws when pluginName is absent, and this line sits outside the
        ' Try, so that exception reaches the caller.
        pc = plugIns(pluginName)

        ' Replaces the module-wide plugInsCfg, which later supplies the keys path, filename,
        ' showPgmName, showPgmVer, storePath and maxLogSize.
        plugInsCfg = logManager.getPlugInConfig(pluginName, ret)
        If Not ret Then
            Return False
        End If

        Dim FilePath As String = plugInsCfg.Item("path").Value
        ' Adds one separator only when needed, so a path of "C:\logs" with filename "app.log"
        ' becomes "C:\logs\app.log", and "C:\logs\" stays as it is.
        If Not FilePath.EndsWith(IO.Path.DirectorySeparatorChar) Then
            FilePath &= IO.Path.DirectorySeparatorChar
        End If
        FilePath &= plugInsCfg.Item("filename").Value

        Try
            Dim pluginAssembly As System.Reflection.Assembly

            ' The relative path is resolved against the current working directory, not against the
            ' executable's folder.
            pluginAssembly = System.Reflection.Assembly.LoadFrom("Plug-Ins\" & pc.assemblyName)
            ' Constructor arguments in order: full log file path, assembly simple name, show-name
            ' flag, show-version flag. Each flag is True only for "yes" in any casing, so "YES"
            ' gives True and "no" or an empty value gives False.
            Dim o As Object() = New Object() {FilePath, MELNOFEN_CShared.getAssemblySimpleName(),
                                              IIf(plugInsCfg.Item("showPgmName").Value.ToLower = "yes", True, False),
                                              IIf(plugInsCfg.Item("showPgmVer").Value.ToLower = "yes", True, False)
                                                 }
            ' The class name is matched ignoring case, and the plug-in class needs a constructor
            ' that accepts these four arguments.
            traceType = pluginAssembly.CreateInstance(pc.className, True, Reflection.BindingFlags.CreateInstance, Nothing, o, Nothing, Nothing)

            ' CreateInstance returns Nothing when the class name is not found in the assembly, so
            ' this branch reports failure without logging.
            If Not traceType Is Nothing Then
                ret = True

                writeSystemEventLog(CommonLib.NotifyEventLog.SystemEventErrorLevel.information, MSG_FEEDBACK_CONTAINER_TRACE,
                                    String.Format(MSG_FEEDBACK_CONTAINER_TRACE_MSG, FilePath))
            Else
                Dim s = pluginAssembly.ExportedTypes

                ret = False
            End If
        Catch ex As Exception
            writeSystemEventLog(CommonLib.NotifyEventLog.SystemEventErrorLevel.failure,
                                9999,
                                String.Format(ERR_CONFIGURATION_TRACE_PLUGINS_NOT_LOADED_MSG, "Plug-Ins\" & pc.assemblyName, pluginName, ex.Message))

            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Traces at every level with no filtering. The store path and maximum size are reapplied from
    ''' plugInsCfg on each call, and Integer.Parse sits outside the Try, so a non-numeric maxLogSize
    ''' throws to the caller.
    ''' </summary>
    Public Sub writeTrace(level As Abstract.LogManager.ILogTrace.TraceLevels, message As String)
        Dim ia As LogManager.LogTrace.IAccessory =
            CType(traceType, LogManager.LogTrace.IAccessory)
        Dim it As LogManager.LogTrace.ILogTrace =
            CType(traceType, LogManager.LogTrace.ILogTrace)

        traceType.logContainerStorePath = plugInsCfg.Item("storePath").Value
        ia.logContainerSize = Integer.Parse(plugInsCfg.Item("maxLogSize").Value)

        Try
            it.trace(level, message)
        Catch ex As Exception
            writeSystemEventLog(CommonLib.NotifyEventLog.SystemEventErrorLevel.failure,
                                ERR_TRACING_SUPPORT_FAILURE,
                                String.Format(ERR_TRACING_SUPPORT_FAILURE_MSG, ia.logContainer, message))
        End Try
    End Sub

    ''' <summary>
    ''' Passes info always, success only when traceSuccess is set, and warning or critical only when
    ''' traceFail is set. Any other level is silently dropped.
    ''' </summary>
    Public Sub writeTraceActivity(level As Abstract.LogManager.ILogTrace.TraceLevels, message As String)
        Dim proceed As Boolean = False

        If (level = Abstract.LogManager.ILogTrace.TraceLevels.info) Then
            proceed = True
        ElseIf (level = Abstract.LogManager.ILogTrace.TraceLevels.success And
                _config.traceSuccess) Then
            proceed = True
        ElseIf ((level = Abstract.LogManager.ILogTrace.TraceLevels.warning _
                Or level = Abstract.LogManager.ILogTrace.TraceLevels.critical) And
                _config.traceFail) Then
            proceed = True
        End If

        If proceed Then
            Dim ia As LogManager.LogTrace.IAccessory =
                CType(traceType, LogManager.LogTrace.IAccessory)
            Dim it As LogManager.LogTrace.ILogTrace =
                CType(traceType, LogManager.LogTrace.ILogTrace)

            traceType.logContainerStorePath = plugInsCfg.Item("storePath").Value
            ia.logContainerSize = Integer.Parse(plugInsCfg.Item("maxLogSize").Value)

            Try
                it.trace(level, message)
            Catch ex As Exception
                writeSystemEventLog(CommonLib.NotifyEventLog.SystemEventErrorLevel.failure,
                                    ERR_TRACING_SUPPORT_FAILURE,
                                    String.Format(ERR_TRACING_SUPPORT_FAILURE_MSG, ia.logContainer, message))
            End Try
        End If
    End Sub

    Public Function initLogManager(cfgFile As String) As Boolean
        logManager = New Manager(cfgFile)

        plugIns = loadPluginList()
        If plugIns Is Nothing Then Return False

        ' Only the first key of the plug-in list is initialised, and any other listed plug-ins are
        ' ignored.
        If Not initTracePlugIn(plugIns.Keys(0)) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing in three cases, each logged differently: the manager reports failure, it
    ''' succeeds but returns no list (its own last error is logged), or it throws.
    ''' </summary>
    Public Function loadPluginList() As Dictionary(Of String, PlugIn)
        Dim r As Dictionary(Of String, PlugIn)
        Dim ret As Boolean

        Try
            r = logManager.getPlugInsList(ret)

            If Not ret Then
                writeSystemEventLog(CommonLib.NotifyEventLog.SystemEventErrorLevel.failure,
                                    ERR_CONFIGURATION_TRACE_PLUGINS_LIST,
                                    String.Format(ERR_CONFIGURATION_TRACE_PLUGINS_LIST_MSG, MELNOFEN_CShared.getAssemblyName & ".config"))

                Return Nothing
            Else
                If r Is Nothing Then
                    writeSystemEventLog(CommonLib.NotifyEventLog.SystemEventErrorLevel.failure, logManager.lastErrCode, logManager.lastError)

                    Return Nothing
                End If
            End If

        Catch ex As Exception
            writeSystemEventLog(CommonLib.NotifyEventLog.SystemEventErrorLevel.failure,
                                ERR_CONFIGURATION_TRACE_PLUGINS_LIST_DETAIL,
                                String.Format(ERR_CONFIGURATION_TRACE_PLUGINS_LIST_DETAIL_MSG, MELNOFEN_CShared.getAssemblyName & ".config", ex.Message))

            r = Nothing
        End Try

        Return r
    End Function

    ''' <summary>
    ''' A SecurityException is rethrown with only its message. Other construction errors leave
    ''' no event log to write to, so the event is dropped.
    ''' </summary>
    Public Sub writeSystemEventLog(level As CommonLib.NotifyEventLog.SystemEventErrorLevel, errCode As Long, errMsg As String)
        Dim log As Abstract.MessageManager.INotifyMessage = Nothing

        Try
            log = New NotifyEventLog(MELNOFEN_CShared.getAssemblySimpleName(), MELNOFEN_CShared.getAssemblyName())
        Catch secEx As Security.SecurityException
            Throw New Security.SecurityException(secEx.Message)
        Catch ex As Exception
            Return
        End Try
        Dim serr As Abstract.MessageManager.ILastError =
            MELNOFEN_MError.manualErrorAttrib(errCode, errMsg, MELNOFEN_CShared.getAssemblyName, level, 0)
        log.errNotify(serr)

        Return
    End Sub

End Module

''' <summary>
''' Writes ILastError messages to the Windows event log, using the register name as the event
''' source.
''' </summary>
Public Class NotifyEventLog
    Implements Abstract.MessageManager.INotifyMessage

    ' Indica l'errLevel nella chiamata alla notify()
    Public Enum SystemEventErrorLevel
        information = 64
        warning = 48
        failure = 16
    End Enum

    Private _logRegisterName As String
    Private _appSource As String

    Public Sub New(logRegisterName As String, appSource As String)
        _logRegisterName = logRegisterName
        _appSource = appSource

        Try
            ' Checks for a source named after the register, but registers _appSource inside a log
            ' of that name. The ArgumentException that CreateEventSource throws for an
            ' already-registered source is ignored.
            If Not EventLog.SourceExists(_logRegisterName) Then
                EventLog.CreateEventSource(_appSource, _logRegisterName)
            End If
        Catch ex As ArgumentException
        End Try
    End Sub

    Public Function errNotify(msg As Abstract.MessageManager.ILastError) As Long _
                      Implements Abstract.MessageManager.INotifyMessage.errNotify
        Dim _msgType As EventLogEntryType
        Dim ret As Boolean

        Try
            ret = EventLog.SourceExists(_logRegisterName)

            ' A level outside the three enum members leaves _msgType at its default value.
            Select Case msg.Level
                Case SystemEventErrorLevel.failure
                    _msgType = EventLogEntryType.Error
                Case SystemEventErrorLevel.information
                    _msgType = EventLogEntryType.Information
                Case SystemEventErrorLevel.warning
                    _msgType = EventLogEntryType.Warning
            End Select

            ' A Code that Integer.Parse rejects raises an exception, so nothing is written.
            EventLog.WriteEntry(_logRegisterName, msg.Message, _msgType, Integer.Parse(msg.Code), msg.Category)

            ' Returns -1 on success. On any exception the function ends without a Return, so the
            ' caller gets 0.
            Return -1
        Catch ex As Exception
            ret = False
        End Try
    End Function

End Class

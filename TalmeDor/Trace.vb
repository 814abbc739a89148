' Writes timestamped trace lines to a log file and rotates the file when it reaches a size limit.
' A constructor sets the file path and, optionally, a program signature. Each trace call formats
' one line, appends it through Str2AsciiFileNewLine, and then checks the file size against
' logContainerSize. When the limit is reached, the file is moved to the store path under a unique
' name, and the next write creates a fresh file. If no store path was set, the first rotation
' fills it from getAssemblyPath.
Option Strict On
Option Explicit On

Imports TalmeDor.CShared

Public Class Trace
    Implements GARNOLIOLogService.LogManager.LogTrace.IAccessory
    Implements GARNOLIOLogService.LogManager.LogTrace.ILogTrace

    ''' <summary>
    ''' Path of the active log file, used both for appending and as the source of each rotation.
    ''' </summary>
    Private _container As String = ""
    Private _pgmName As String = ""
    Private _trace As Abstract.LogManager.ILogTrace
    ''' <summary>
    ''' Limit in bytes; 0 leaves rotation off.
    ''' </summary>
    Private _logSize As Integer
    Private _logStorePath As String

    ''' <summary>
    ''' Stays Nothing unless the four-argument constructor runs with showPrgName; only then do lines
    ''' carry the "(sign)" part.
    ''' </summary>
    Private sign As String

    Private Const SIGN_PGM As String = "{0}"
    Private Const SIGN_PGM_VER As String = "{0} v.{1}"

    Public Sub New(container As String)
        If String.IsNullOrWhiteSpace(container) Then
            Throw New GARNOLIOLogService.ContainerNameUndefException
        Else
            _container = container
            _pgmName = ""
        End If
    End Sub

    ''' <summary>
    ''' The program name is checked first, so when both are blank ProgramNameUndefException is
    ''' thrown. When an entry assembly exists, sign uses its name rather than programName, for
    ''' example "Tool v.1.2.0.0"; programName goes into sign only when GetEntryAssembly is Nothing.
    ''' </summary>
    Public Sub New(container As String, programName As String, showPrgName As Boolean, showPrgVersion As Boolean)
        If String.IsNullOrWhiteSpace(programName) Then
            Throw New GARNOLIOLogService.ProgramNameUndefException
        ElseIf String.IsNullOrWhiteSpace(container) Then
            Throw New GARNOLIOLogService.ContainerNameUndefException
        Else
            _container = container
            _pgmName = programName
            If showPrgName Then
                If showPrgVersion Then
                    If Reflection.Assembly.GetEntryAssembly Is Nothing Then
                        sign = _pgmName
                    Else
                        sign = String.Format(SIGN_PGM_VER, Reflection.Assembly.GetEntryAssembly.GetName.Name,
                        Reflection.Assembly.GetEntryAssembly.GetName().Version.ToString())
                    End If
                Else
                    If Reflection.Assembly.GetEntryAssembly Is Nothing Then
                        sign = _pgmName
                    Else
                        sign = String.Format(SIGN_PGM, Reflection.Assembly.GetEntryAssembly.GetName.Name)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only updates _pgmName; sign was fixed in the constructor and does not change.
    ''' </summary>
    Public WriteOnly Property programName As String Implements GARNOLIOLogService.LogManager.LogTrace.ILogTrace.programName
        Set(value As String)
            _pgmName = value
        End Set
    End Property

    ''' <summary>
    ''' Produces, for example, "[ts] - (Tool) - &lt;INFO&gt; - /started/". A failed write is not
    ''' raised here; Str2AsciiFileNewLine returns False and its result is ignored. The size check
    ''' comes after the write, so a file can pass the limit by its last line.
    ''' </summary>
    Public Overridable Sub trace(level As GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels, message As String) _
                  Implements GARNOLIOLogService.LogManager.LogTrace.ILogTrace.trace
        Dim traceLine As String = ""
        If Not String.IsNullOrWhiteSpace(sign) Then
            traceLine = String.Format("[{0}] - ({1}) - <{2}> - /{3}/", getTimestamp(), sign, traceLevelToString(level), message)
        Else
            traceLine = String.Format("[{0}] - <{1}> - /{2}/", getTimestamp(), traceLevelToString(level), message)
        End If
        Str2AsciiFileNewLine(_container, traceLine, IO.FileMode.Append)
        If _logSize > 0 Then
            If getFileSize(_container) >= _logSize Then
                If String.IsNullOrEmpty(_logStorePath) Then
                    _logStorePath = getAssemblyPath()
                End If
                renameLogFile(_logStorePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as the two-argument trace, with the source added at the end between backslashes.
    ''' </summary>
    Public Overridable Sub trace(level As GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels, message As String, source As String) _
                  Implements GARNOLIOLogService.LogManager.LogTrace.ILogTrace.trace
        Dim traceLine As String = ""
        If Not String.IsNullOrWhiteSpace(sign) Then
            traceLine = String.Format("[{0}] - ({1}) - <{2}> - /{3}/ - \{4}\", getTimestamp(), sign, traceLevelToString(level), message, source)
        Else
            traceLine = String.Format("[{0}] - <{1}> - /{2}/ - \{3}\", getTimestamp(), traceLevelToString(level), message, source)
        End If
        Str2AsciiFileNewLine(_container, traceLine, IO.FileMode.Append)
        If _logSize > 0 Then
            If getFileSize(_container) >= _logSize Then
                If String.IsNullOrEmpty(_logStorePath) Then
                    _logStorePath = getAssemblyPath()
                End If
                renameLogFile(_logStorePath)
            End If
        End If
    End Sub

    Public Property logContainerStorePath As String Implements GARNOLIOLogService.LogManager.LogTrace.ILogTrace.logContainerStorePath
        Get
            Return _logStorePath
        End Get
        Set(value As String)
            _logStorePath = value
        End Set
    End Property

    Public Property logContainer As String Implements GARNOLIOLogService.LogManager.LogTrace.ILogTrace.logContainer
        Get
            Return _container
        End Get
        Set(value As String)
            _container = value
        End Set
    End Property

    Public Overridable Property logContainerSize As Integer Implements GARNOLIOLogService.LogManager.LogTrace.ILogTrace.logContainerSize
        Get
            Return _logSize
        End Get
        Set(value As Integer)
            ' The value is taken in kilobytes and stored in bytes, so setting 10 reads back as
            ' 10240.
            _logSize = value * 1024
        End Set
    End Property


    ''' <summary>
    ''' Lists files in storePath matching nameNoExt*.ext, passes their names to getNextUniqueName,
    ''' and moves the active file there under the name it returns.
    ''' </summary>
    Private Sub renameLogFile(storePath As String)
        Dim fileName As String = _container
        If Not storePath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
            storePath = storePath & System.IO.Path.DirectorySeparatorChar
        End If
        Dim dir As New IO.DirectoryInfo(storePath)

        Dim fileNameNoExt As String = ""
        Dim fileExt As String = ""
        splitFileName(_container, "", "", fileNameNoExt, fileExt)
        Dim lstFiles() As IO.FileInfo = dir.GetFiles(fileNameNoExt + "*." + fileExt) ' returns an array of files contained in path that match the search string
        ' With no matches the upper bound is -1, so files is an empty array.
        Dim files(lstFiles.GetUpperBound(0)) As String
        Dim i As Integer = 0
        For Each fi As IO.FileInfo In lstFiles
            files(i) = fi.Name
            i = i + 1
        Next
        Dim nextUniqueFilename As String = getNextUniqueName(files, fileNameNoExt, fileExt, "")
        Dim f As New IO.FileInfo(fileName)
        f.MoveTo(storePath & nextUniqueFilename)
    End Sub


    ''' <summary>
    ''' Any value not listed maps to "UNDF", like UNDF itself.
    ''' </summary>
    Private Function traceLevelToString(level As GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels) As String
        Dim levelTrace As String = ""
        Select Case level
            Case GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels.UNDF
                levelTrace = "UNDF"
            Case GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels.INFO
                levelTrace = "INFO"
            Case GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels.WARN
                levelTrace = "WARN"
            Case GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels.CRIT
                levelTrace = "CRIT"
            Case GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels.DEBG
                levelTrace = "DEBG"
            Case GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels.NONE
                levelTrace = "NONE"
            Case Else
                levelTrace = "UNDF"
        End Select
        Return levelTrace
    End Function

End Class

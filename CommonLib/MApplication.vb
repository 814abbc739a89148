Imports Abstract
''' <summary>
''' Error codes and message templates for the interface programs. String.Format fills the {n}
''' placeholders.
''' </summary>
Module MApplication

    '---------------------------
    ' Costanee diverse
    '---------------------------
    Public Const ERR_CONFIG_FILE_MISSING As Long = 6000

    Public Const ERR_CONFIG_FILE_MISSING_MSG As String = _
   "File di configurazione '{0}' mancante."

    '---------------------------
    ' Costanee diverse
    '---------------------------
    Public Const ERR_CONFIGURATION_MISSING_PARAM As Long = 6001

    Public Const ERR_CONFIGURATION_MISSING_PARAM_MSG As String = _
   "Parametro {0} mancante nel file {1}."

    '---------------------------
    ' Configurazione del trace 
    '---------------------------
    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_LIST As Long = 6002

    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_LIST_MSG As String = _
   "Errore rilevazione elenco plug-ins dal file di configurazione {0}."

    '---------------------------
    ' Configurazione del trace 
    ' rilevamento fallito con dettaglio della causa
    '---------------------------
    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_LIST_DETAIL As Long = 6003

    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_LIST_DETAIL_MSG As String = _
   "Errore rilevazione elenco plug-ins dal file di configurazione {0}" & vbCrLf & _
   "{1}"

    ''' <summary>
    ''' This template has no numeric code; ConfigFileOpeningException builds its text from it.
    ''' </summary>
    Public Const ERR_CONFIG_FILE_OPENING As String = _
   "Errore nell'apertura del file di configurazione {0}." & vbCrLf & _
   "{1}"

    '---------------------------
    ' Configurazione del trace 
    ' caricamento del plugin fallito
    '---------------------------
    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_NOT_LOADED As Long = 6004

    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_NOT_LOADED_MSG As String = _
   "Errore nel caricamento del plugin {0}."

    '---------------------------
    ' Gestione versione file config presa in carico
    '---------------------------
    Public Const ERR_CONFIGURATION_VERSION_SUPPORTED As Long = 6005

    ''' <summary>
    ''' {2} is the supported version, i.e. the value of CONFIG_VER_SUPP.
    ''' </summary>
    Public Const ERR_CONFIGURATION_VERSION_SUPPORTED_MSG As String = _
   "Configuration file {0} version {1} unsupported. Supported version is {2}."

    '---------------------------
    ' Lettura del file per l'import delle anagrafiche clienti
    '---------------------------
    Public Const ERR_IMPORT_CLIENTI_FILE_READING As Long = 6100

    Public Const ERR_IMPORT_CLIENTI_FILE_READING_MSG As String = _
    "La lettura del file {0} per l'import delle anagrafiche clienti è fallito con il seguente errore:" & vbCrLf & _
    "{1}"


    '---------------------------
    ' Messaggio libero
    '---------------------------
    Public Const ERR_FREE As Long = 5004

    ''' <summary>
    ''' The "{0}" template passes any message through unchanged under code 5004.
    ''' </summary>
    Public Const ERR_FREE_MSG As String = _
    "{0}"


    ''' <summary>
    ''' The values equal VB's vbInformation, vbExclamation and vbCritical. They reach
    ''' manualErrorAttrib as integers.
    ''' </summary>
    Enum SystemEventErrorLevel
        information = 64
        warning = 48
        failure = 16
    End Enum


    ''' <summary>
    ''' Writes the message to the system event log under this assembly's name. When the event log
    ''' can't be opened, for a reason other than security, the message is dropped.
    ''' </summary>
    Public Sub writeSystemEventLog(ByVal level As SystemEventErrorLevel, ByVal errCode As Long, ByVal errMsg As String)

        Dim messageAgent As MessageManager.INotifyMessage = Nothing
        Dim lastError As MessageManager.ILastError

        ' ------------------------------------------------------------------------------------
        ' In primo luogo costruiamo l'agente di gestione dei messaggi
        ' ------------------------------------------------------------------------------------
        Try
            messageAgent = New NotifyEventLog(MELNOFEN_CShared.getAssemblySimpleName, _
                                                       MELNOFEN_CShared.getAssemblyName)
        Catch exSec As Security.SecurityException
            ' A SecurityException is rethrown with only its message and is not logged as a free
            ' message.
            Throw New Security.SecurityException(exSec.Message)
        Catch ex As Exception
            Return
        End Try

        ' The level is passed as its integer value.
        lastError = MELNOFEN_MError.manualErrorAttrib(errCode, _
                                                 errMsg, _
                                                 MELNOFEN_CShared.getAssemblyName, _
                                                 CType(level, Integer), 0)
        messageAgent.errNotify(lastError)

    End Sub
End Module

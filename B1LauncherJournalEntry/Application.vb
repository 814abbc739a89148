Imports CommonLib
Imports SAPbobsCOM

''' <summary>
''' Shared configuration plus every error and progress code with its text. Each {n} is filled by
''' String.Format in index order. Passing fewer arguments than the highest index plus one throws
''' FormatException, so the caller's argument list must change with any placeholder change.
''' </summary>
Module Application
    Public _config As AppConfiguration
    Public _commonApp As CommonLib.Application

#Region "Environment code definition"
    ''' <summary>
    ''' Codes are passed to the Windows event log as event IDs, so each must stay within 0 to 65535.
    ''' Errors use 5004 and 6xxx and progress messages use 9xxx. They are not declared in numeric
    ''' order, so search the whole list before adding a new code, to avoid reuse.
    ''' </summary>
    Public Const ERR_FREE As Long = 5004
    ''' <summary>
    ''' Passes any text through unchanged. writeSystemEventLog uses it for unexpected exception
    ''' messages.
    ''' </summary>
    Public Const ERR_FREE_MSG As String = "{0}"
    Public Const ERR_CONFIGURATION_MISSING_PARAM As Long = 6001
    ''' <summary>
    ''' {0} is the missing parameter name and {1} is the configuration file name.
    ''' </summary>
    Public Const ERR_CONFIGURATION_MISSING_PARAM_MSG As String = "Parameter '{0}' missing in file '{1}'."
    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_LIST As Long = 6002
    ''' <summary>
    ''' loadPluginList fills {0} with the assembly name followed by ".config".
    ''' </summary>
    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_LIST_MSG As String = "Trace plug-ins list detection error from configuration file '{0}'."
    '*******************<summary>
    '******************* {0} repo configuration file name
    '******************* {1} error details
    '*******************</summary>
    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_LIST_DETAIL As Long = 6003
    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_LIST_DETAIL_MSG As String = "Trace plug-ins list detection error from configuration file '{0}': '{1}'"
    '*******************<summary>
    '******************* {0} plug-in library file path
    '******************* {1} required configuration key for plug-in configuration
    '******************* {2} error details
    '*******************</summary>
    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_NOT_LOADED As Long = 6004
    ''' <summary>
    ''' initTracePlugIn fills {0} with "Plug-Ins\" plus the assembly name, {1} with the plug-in key
    ''' and {2} with the exception message.
    ''' </summary>
    Public Const ERR_CONFIGURATION_TRACE_PLUGINS_NOT_LOADED_MSG As String = "Error loading trace plugin '{0}' with configuration key '{1}': '{2}'"
    '*******************<summary>
    '******************* {0} log destination container
    '******************* {1} message to log (only in case of success)
    '*******************</summary>
    Public Const ERR_TRACING_SUPPORT_FAILURE As Long = 6050
    ''' <summary>
    ''' writeTrace and writeTraceActivity fill {0} with the plug-in's logContainer and {1} with the
    ''' message that could not be written. vbCrLf splits the event text into two lines.
    ''' </summary>
    Public Const ERR_TRACING_SUPPORT_FAILURE_MSG As String = "Error during report a message in log support '{0}'." & vbCrLf & "Original message is: '{1}'"
    '*******************<summary>
    '******************* {0} Journal Entry file reading for import list
    '******************* {1} error details
    '*******************</summary>
    Public Const ERR_IMPORT_PNOTA_FILE_READING As Long = 6100
    Public Const ERR_IMPORT_PNOTA_FILE_READING_MSG As String = "The reading for the file '{0}' to import the Journal Entry is failed for following reason: '{1}'"
    '*******************<summary>
    '******************* {0} row
    '*******************</summary>
    Public Const ERR_IMPORT_EMPTY_RECORD As Long = 6103
    Public Const ERR_IMPORT_EMPTY_RECORD_MSG As String = "[Row {0}] Empty record not admitted in the middle of the file."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} document type
    '******************* {2} SAP B1 protocol
    '******************* {3} error code
    '******************* {4} error message
    '*******************</summary>
    Public Const ERR_B1_PNOTA_ADD_ERROR As Long = 6107
    Public Const ERR_B1_PNOTA_ADD_ERROR_MSG As String = "[Row {0}] The following error happened during the entering of the new '{1}' '{2}': [{3}] '{4}'"
    '*******************<summary>
    '******************* {0} row
    '******************* {1} sap protocol
    '******************* {2} error message
    '*******************</summary>
    Public Const ERR_IMPORT_DOCUMENT_INSERTING_REF_SIV As Long = 6108
    ''' <summary>
    ''' The text uses four placeholders, {0} to {3}, so four arguments are required.
    ''' </summary>
    Public Const ERR_IMPORT_DOCUMENT_INSERTING_REF_SIV_MSG As String = "[Row {0}] Error during insert of the new '{1}' '{2}': '{3}'"
    '*******************<summary>
    '******************* {0} row
    '******************* {1} nominativo
    '******************* {2} codice nominativo
    '*******************</summary>
    Public Const ERR_IMPORT_ITEM_DOUBLE_KEY As Long = 6112
    Public Const ERR_IMPORT_ITEM_DOUBLE_KEY_MSG As String = "[Row {0}] A '{1}' with code '{2}' is already present in importing file."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} riga dati letta
    '*******************</summary>
    Public Const ERR_IMPORT_RECORD_NOT_COMPLIANT As Long = 6113
    Public Const ERR_IMPORT_RECORD_NOT_COMPLIANT_MSG As String = "[Row {0}] Data record '{1}' not compliant with structure."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} codice registrazione
    '******************* {2} valuta nella quale non quadra la registrazione
    '*******************</summary>
    Public Const ERR_JE_REGISTRATION_UNBALANCE_ERR As Long = 6114
    ''' <summary>
    ''' For example: "[Row 40] Registration 'R12' does not balance for 'EUR'."
    ''' </summary>
    Public Const ERR_JE_REGISTRATION_UNBALANCE_ERR_MSG As String = "[Row {0}] Registration '{1}' does not balance for '{2}'."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} code
    '******************* {2} registration code
    '*******************</summary>
    Public Const ERR_IMPORT_COGE_CODE_DOUBLE_KEY As Long = 6115
    Public Const ERR_IMPORT_COGE_CODE_DOUBLE_KEY_MSG As String = "[Row {0}] A double CoGe account '{1}' is indicated for registration '{2}'."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} descrizione tipo documento
    '******************* {2} protocollo SIV (che corrisponde al numero documento in B1)
    '******************* {3} errore riscontrato
    '*******************</summary>
    Public Const ERR_IMPORT_DOCUMENT_REF_SIV As Long = 6122
    Public Const ERR_IMPORT_DOCUMENT_REF_SIV_MSG As String = "[Row {0}] An error occurred importing the '{1}' '{2}': '{3}'"
    '*******************<summary>
    '******************* {0} row
    '******************* {1} protocol
    '*******************</summary>
    Public Const ERR_PROTOCOLLO_TOO_SHORT As Long = 6124
    Public Const ERR_PROTOCOLLO_TOO_SHORT_MSG As String = "[Row {0}] Protocol '{1}' (PROTOCOLLO field) too short. It does not contain document number."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} protocol
    '*******************</summary>
    Public Const ERR_PROTOCOLLO_NOT_NUMERIC As Long = 6125
    Public Const ERR_PROTOCOLLO_NOT_NUMERIC_MSG As String = "[Row {0}] Protocol value '{1}' (PROTOCOLLO field) is not in numeric format."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} type document
    '******************* {2} protocol number
    '******************* {3} protocol number to import
    '*******************</summary>
    Public Const ERR_DOCUMENT_OUT_OF_SEQ As Long = 6126
    ''' <summary>
    ''' For example: "[Row 12] The 'Invoice' number to import, '105', is out of sequence in front to
    ''' the next one that should be '104'."
    ''' </summary>
    Public Const ERR_DOCUMENT_OUT_OF_SEQ_MSG As String = "[Row {0}] The '{1}' number to import, '{2}', is out of sequence in front to the next one that should be '{3}'."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} wrong value
    '******************* {2} wrong field
    '*******************</summary>
    Public Const ERR_INVALID_DA_VALUE As Long = 6127
    Public Const ERR_INVALID_DA_VALUE_MSG As String = "[Row {0}] The value '{1}' is not admitted for field '{2}'."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} invoice code
    '******************* {2} B1 series
    '******************* {3} SIV series
    '******************* {4} error message
    '*******************</summary>
    Public Const ERR_SERIES_NOT_FOUND As Long = 6128
    ''' <summary>
    ''' {4} carries the error text, and the text points the reader to the &lt;CoGe&gt; section of
    ''' the configuration repository.
    ''' </summary>
    Public Const ERR_SERIES_NOT_FOUND_MSG As String = "[Row {0}] For the registration '{1}' following error occurs for the B1 series '{2}' corresponding to the SIV series '{3}': '{4}'. Please, verify configuration repository for section <CoGe>."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} CardCode
    '*******************</summary>
    Public Const ERR_BP_NOT_FOUND As Long = 6129
    Public Const ERR_BP_NOT_FOUND_MSG As String = "[Row {0}] Business Partner '{1}' not found."
    '*******************<summary>
    '******************* {0} Application name
    '*******************</summary>
    Public Const ERR_APP_SINGLE_INSTANCE As Long = 6130
    ''' <summary>
    ''' {0} is the application name. The text states that the new instance closes.
    ''' </summary>
    Public Const ERR_APP_SINGLE_INSTANCE_MSG As String = "'{0}' already running. This instance will be closed."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} document type
    '******************* {2} error message
    '*******************</summary>
    Public Const ERR_IMPORT_DOCUMENT_INSERTING As Long = 6131
    Public Const ERR_IMPORT_DOCUMENT_INSERTING_MSG As String = "[Row {0}] Error during insert of the new '{1}': '{2}'"
    '*******************<summary>
    '******************* {0} row
    '******************* {1} document type
    '******************* {2} error message
    '*******************</summary>
    Public Const ERR_IMPORT_DOCUMENT As Long = 6132
    Public Const ERR_IMPORT_DOCUMENT_MSG As String = "[Row {0}] An error occurred importing the '{1}': '{2}'"
    Public Const ERR_IMPORT_B1_CODE_MISSING As Long = 6133
    ''' <summary>
    ''' Uses three placeholders, {0} to {2}, where {0} is the row.
    ''' </summary>
    Public Const ERR_IMPORT_B1_CODE_MISSING_MSG As String = "[Row {0}] For the SIV {1} {2} the corresponding B1 code is missing on importing record."
#End Region

#Region "Message code definition"
    '*******************<summary>
    '******************* {0} Tipo file
    '*******************</summary>
    Public Const MSG_IMPORT_PNOTA_NO_FILES As Long = 9000
    Public Const MSG_IMPORT_PNOTA_NO_FILES_MSG As String = "No file Journal Entry ({0}) is present into work directory."
    Public Const MSG_FEEDBACK_START_PROCESS_APPLICATION As Long = 9001
    ''' <summary>
    ''' Same text as MSG_IMPORT_APPLICATION_START_MSG. Only the code tells the two events apart.
    ''' </summary>
    Public Const MSG_FEEDBACK_START_PROCESS_APPLICATION_MSG As String = "*** Start Journal Entries import process ***"
    '*******************<summary>
    '******************* {0} Nome file configurazione
    '*******************</summary>
    Public Const MSG_FEEDBACK_REPOSITORY_OK As Long = 9002
    Public Const MSG_FEEDBACK_REPOSITORY_OK_MSG As String = "Configuration repository: '{0}'"
    '*******************<summary>
    '******************* {0} Trace container fullpath container name
    '*******************</summary>
    Public Const MSG_FEEDBACK_CONTAINER_TRACE As Long = 9003
    ''' <summary>
    ''' initTracePlugIn fills {0} with the full log file path and writes it as information once the
    ''' plug-in instance exists.
    ''' </summary>
    Public Const MSG_FEEDBACK_CONTAINER_TRACE_MSG As String = "From now, follow journal entry import activity on '{0}'."
    '*******************<summary>
    '******************* {0} USERNAME the identificator for
    '******************* {1} complete name of environment
    '*******************</summary>
    Public Const MSG_FEEDBACK_ENV_IN_CONFIG As Long = 9004
    Public Const MSG_FEEDBACK_ENV_IN_CONFIG_MSG As String = "Required connection to company '{0}' for '{1}' environment."
    Public Const MSG_IMPORT_APPLICATION_START As Long = 9005
    Public Const MSG_IMPORT_APPLICATION_START_MSG As String = "*** Start Journal Entries import process ***"
    '*******************<summary>
    '******************* {0} current file
    '*******************</summary>
    Public Const MSG_IMPORT_APPLICATION_CURRENT_FILE As Long = 9008
    Public Const MSG_IMPORT_APPLICATION_CURRENT_FILE_MSG As String = "Importing file '{0}'."
    ''' <summary>
    ''' Declared as Integer while most codes are Long. It widens to the Long errCode parameter
    ''' without loss.
    ''' </summary>
    Public Const MSG_IMPORT_TRANSACTION_STARTED As Integer = 9009
    Public Const MSG_IMPORT_TRANSACTION_STARTED_MSG As String = "Started transaction."
    '*******************<summary>
    '******************* {0} cardinalità file da leggere
    '******************* {1} nome directory dalla quale è stata fatta la lista file da importare
    '*******************</summary>
    Public Const MSG_IMPORT_PNOTA_FOUND_FILES As Long = 9007
    ''' <summary>
    ''' {0} is the number of files found and {1} is the directory that was listed.
    ''' </summary>
    Public Const MSG_IMPORT_PNOTA_FOUND_FILES_MSG As String = "'{0}' Journal Entry files are present in '{1}'"
    '*******************
    '*******************
    '===================
    '=> COMMITTED
    Public Const MSG_IMPORT_TRANSACTION_COMMITTED As Integer = 9010
    Public Const MSG_IMPORT_TRANSACTION_COMMITTED_MSG As String = ">>> Committed transaction"
    '*******************
    '*******************
    '===================
    '=> ROLLBACKED
    Public Const MSG_IMPORT_TRANSACTION_ROLLBACKED As Integer = 9011
    Public Const MSG_IMPORT_TRANSACTION_ROLLBACKED_MSG As String = ">>> Rollbacked transaction"
    '*******************<summary>
    '******************* {0} Archive directory
    '*******************</summary>
    Public Const MSG_IMPORT_ARCHIVED_FILE As Long = 9013
    Public Const MSG_IMPORT_ARCHIVED_FILE_MSG As String = "File archived in '{0}'."
    '*******************<summary>
    '******************* {0} Archive directory
    '*******************</summary>
    Public Const MSG_IMPORT_ARCHIVE_FAILED_FILE As Long = 9014
    Public Const MSG_IMPORT_ARCHIVE_FAILED_FILE_MSG As String = "File failed archived in '{0}'."
    '*******************<summary>
    '******************* {0} cardinality of all documents present in import file
    '*******************</summary>
    Public Const MSG_IMPORT_ITEM_SUCCESSFULLY_COUNTER As Long = 9015
    Public Const MSG_IMPORT_ITEM_SUCCESSFULLY_COUNTER_MSG As String = "Inserted '{0}' documents."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} series
    '******************* {2} descrizione tipo documento
    '******************* {3} protocollo SIV (che corrisponde al numero documento in B1)
    '*******************</summary>
    Public Const MSG_IMPORT_ITEM_CHECK_SEZIONALE_B1_SIV_REF As Long = 9016
    Public Const MSG_IMPORT_ITEM_CHECK_SEZIONALE_B1_SIV_REF_MSG As String = "[Row {0}] Checking for Series '{1}' existance for the document type '{2}' SIV protocol '{3}'"
    Public Const MSG_IMPORT_ARCHIVE_FAILED_FILE_DEACTIVE As Long = 9017
    ''' <summary>
    ''' Takes no placeholder, so it is used as is.
    ''' </summary>
    Public Const MSG_IMPORT_ARCHIVE_FAILED_FILE_DEACTIVE_MSG As String = "File failed not archived because deactivated."
    '*******************<summary>
    '******************* {0} row
    '******************* {1} document type
    '******************* {2} sap protocol
    '******************* {3} sap protocol
    '*******************</summary>
    Public Const MSG_IMPORT_PNOTA_SUCCESSFULLY_INSERTED_SIV_REF As Long = 9018
    ''' <summary>
    ''' {2} is the B1 protocol and {3} is the SIV protocol.
    ''' </summary>
    Public Const MSG_IMPORT_PNOTA_SUCCESSFULLY_INSERTED_SIV_REF_MSG As String = "[Row {0}] '{1}' with B1 protocol '{2}' by SIV protocol '{3}' successfully inserted."
    Public Const MSG_IMPORT_STARTING_NEW_IMPORT As Long = 9019
    Public Const MSG_IMPORT_STARTING_NEW_IMPORT_MSG As String = "### Starting new import..."
    '*******************<summary>
    '******************* {0} name env
    '******************* {1} type env
    '*******************</summary>
    Public Const MSG_IMPORT_RUN_ON_ENV_TYPE As Long = 9020
    Public Const MSG_IMPORT_RUN_ON_ENV_TYPE_MSG As String = "Import running db '{0}' on '{1}' environment."
    '*******************<summary>
    '******************* {0} doc type
    '******************* {1} B1 protocol
    '*******************</summary>
    Public Const MSG_IMPORT_PNOTA_SUCCESSFULLY_INSERTED As Long = 9021
    Public Const MSG_IMPORT_PNOTA_SUCCESSFULLY_INSERTED_MSG As String = "'{0}' with B1 protocol '{1}' successfully inserted."
    '*******************<summary>
    '******************* {0} registration code
    '*******************</summary>
    Public Const MSG_IMPORT_NO_REGISTRATION_FOUND As Long = 9022
    Public Const MSG_IMPORT_NO_REGISTRATION_FOUND_MSG As String = "'{0}': No entry found for registration."
    '*******************<summary>
    '******************* {0} document type
    '******************* {1} B1 protocol
    '******************* {2} entries registration number
    '******************* {3} balanced in euro
    '******************* {4} balance currency
    '*******************</summary>
    Public Const MSG_IMPORT_SUMMARY_BALANCE_REGISTRATION As Long = 9023
    ''' <summary>
    ''' Five placeholders, {0} to {4}. {3} is the balanced total in euro and {4} is the balance
    ''' currency.
    ''' </summary>
    Public Const MSG_IMPORT_SUMMARY_BALANCE_REGISTRATION_MSG As String = "Successfully registered '{0}' type balance operations with B1 protocol '{1}' for '{2}' entries for a total value balanced of '{3}' euro in '{4}'."
    '*******************<summary>
    '******************* {0} series
    '******************* {1} descrizione tipo documento
    '*******************</summary>
    Public Const MSG_IMPORT_ITEM_CHECK_SEZIONALE_B1 As Long = 9024
    Public Const MSG_IMPORT_ITEM_CHECK_SEZIONALE_B1_MSG As String = "Checking for Series '{0}' existance for the document type '{1}'"
    '*******************<summary>
    '******************* {0} number of entries
    '******************* {1} dare
    '******************* {2} avere
    '*******************</summary>
    Public Const MSG_IMPORT_FINAL_BALANCE_REGISTRATION As Long = 9025
    Public Const MSG_IMPORT_FINAL_BALANCE_REGISTRATION_MSG As String = "Summary for registered document: '{0}' entries. Dare='{1}' euro / Avere='{2}' euro"
#End Region

End Module

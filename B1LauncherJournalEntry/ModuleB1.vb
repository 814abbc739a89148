' Console entry point that imports accounting files through a SAPbobsCOM company connection. Main
' logs the start and claims a named mutex so that only one instance runs. It then parses the
' document kind from the first argument, reads the "config" setting, starts logging, and builds
' the CommonLib application, its configuration and the connection. After an environment check,
' importPrimaNota runs LauncherPrimaNota.run on each file matching the mask and archives each file
' that succeeds. The first failure ends the run, and the file then in progress is moved to the
' failed folder.
Imports System.Reflection
Imports SAPbobsCOM
Imports CommonLib

Imports Abstract

Imports CommonLib.Application
Imports CommonLib.NotifyEventLog
Imports CommonLib.B1Utils

Module ModuleB1
	''' <summary>
	''' Stays "" until the first file starts, so a failure before that moves nothing to the failed
	''' folder.
	''' </summary>
	Private _fileInProcess As String = ""

	''' <summary>
	''' Held in a module field so the named mutex stays referenced for the whole run.
	''' </summary>
	Dim mutex As System.Threading.Mutex = Nothing

	Sub Main(ByVal args As String())
		Dim m_B1Connection As SAPbobsCOM.Company = Nothing
		' The first argument, when given, names the kind of document to import (Balance, JournalEntry).
		Dim source As CommonLib.com.garnolio.b1.IImport.DocToImport = CommonLib.com.garnolio.b1.IImport.DocToImport.JournalEntry

		Application._config = Nothing
		Try
			Call writeSystemEventLog( _
				CommonLib.NotifyEventLog.SystemEventErrorLevel.information, MSG_FEEDBACK_START_PROCESS_APPLICATION, _
				String.Format(MSG_FEEDBACK_START_PROCESS_APPLICATION_MSG))

			Dim createdNew As Boolean
			' The mutex is owned on creation. createdNew False means another process already holds
			' the name, so this one logs and exits.
			mutex = New System.Threading.Mutex(True, MELNOFEN_CShared.getAssemblySimpleName, createdNew)
			If createdNew = False Then
				Call writeSystemEventLog( _
					CommonLib.NotifyEventLog.SystemEventErrorLevel.information, ERR_APP_SINGLE_INSTANCE, _
					String.Format(ERR_APP_SINGLE_INSTANCE_MSG, MELNOFEN_CShared.getAssemblySimpleName))

				Return
			End If

			If args.Length > 0 Then
				' The parse ignores case; an unknown value throws and is logged by the general
				' handler below.
				source = [Enum].Parse(GetType(CommonLib.com.garnolio.b1.IImport.DocToImport), args(0), True)
			End If

			Dim cfgKey As String = System.Configuration.ConfigurationManager.AppSettings("config")
			' A missing setting is Nothing, which equals "" in Visual Basic, so a missing setting
			' and an empty one both stop here.
			If cfgKey = "" Then
				Call writeSystemEventLog( _
					CommonLib.NotifyEventLog.SystemEventErrorLevel.failure, ERR_CONFIGURATION_MISSING_PARAM, _
					String.Format(ERR_CONFIGURATION_MISSING_PARAM_MSG, "config", MELNOFEN_CShared.getAssemblyName & ".config"))

				Return
			End If
			Call writeSystemEventLog( _
				CommonLib.NotifyEventLog.SystemEventErrorLevel.information, MSG_FEEDBACK_REPOSITORY_OK, _
				String.Format(MSG_FEEDBACK_REPOSITORY_OK_MSG, cfgKey))


			If initLogManager(cfgKey) = Nothing Then
				Return
			End If

			Application._commonApp = _
			  New CommonLib.Application(CommonLib.Application.InterfaceType.Contabilita, cfgKey)

			'** Read configuration
			'
			Application._config = _
				TryCast(Application._commonApp.factoryInstance(Instance.AppConfiguration), AppConfiguration)

			' If TryCast above got a different type, _config is Nothing and this line throws into
			' the general handler.
			Call writeSystemEventLog( _
				CommonLib.NotifyEventLog.SystemEventErrorLevel.information, MSG_FEEDBACK_ENV_IN_CONFIG, _
				String.Format(MSG_FEEDBACK_ENV_IN_CONFIG_MSG, Application._config.companyDB, Application._config.cmpEnvironment))

			m_B1Connection = _
				TryCast(Application._commonApp.factoryInstance(Instance.B1Connection), Company)


		Catch ex1 As CommonLib.TracePluginInitException
			Call writeSystemEventLog( _
				CommonLib.NotifyEventLog.SystemEventErrorLevel.failure, ERR_CONFIGURATION_TRACE_PLUGINS_NOT_LOADED, _
				String.Format(ERR_CONFIGURATION_TRACE_PLUGINS_NOT_LOADED_MSG, _
				MAppPlugIns.plugIns.Keys.ElementAtOrDefault(0), _
				System.Configuration.ConfigurationManager.AppSettings("config"), _
				ex1.Message))

			Return
		Catch ex As Exception
			Call writeSystemEventLog( _
				CommonLib.NotifyEventLog.SystemEventErrorLevel.failure, _
				ERR_FREE, _
				String.Format(ERR_FREE_MSG, ex.Message))

			Return

		End Try


		Try
			Call writeTrace( _
				Abstract.LogManager.ILogTrace.TraceLevels.info, _
				String.Format(MSG_IMPORT_STARTING_NEW_IMPORT_MSG))

			Dim tipoEnvironment As CommonLib.B1Admin.TipiEnvironment
			tipoEnvironment = New CommonLib.B1Admin(m_B1Connection).checkEnvironment(Application._config.cmpEnvironment)

			Call writeTrace( _
				Abstract.LogManager.ILogTrace.TraceLevels.info, _
					String.Format(MSG_IMPORT_RUN_ON_ENV_TYPE_MSG, _
								Application._config.companyDB, tipoEnvironment))

		Catch ex As Exception
			Call writeTrace( _
				Abstract.LogManager.ILogTrace.TraceLevels.warning, _
				ex.Message.Replace(vbLf, ""))

			Return
		End Try

		'** Ciclo di import del singolo database
		Try
			Call writeTrace(Abstract.LogManager.ILogTrace.TraceLevels.info, _
				String.Format(MSG_IMPORT_APPLICATION_START_MSG))

			Dim localPrimaNota As LauncherPrimaNota = New LauncherPrimaNota(Application._config, m_B1Connection)

			importPrimaNota(localPrimaNota, Application._config, source)


		Catch ex As Exception
			' Any exception leaves the rest of the files unprocessed.
			Call writeTraceActivity( _
				Abstract.LogManager.ILogTrace.TraceLevels.critical, _
				ex.Message)

			Dim fileNameInProcess As String = ""
			' Used only to check that a file was in process; an empty name means the failure came
			' before the loop.
			Call MELNOFEN_CShared.splitFileName(_fileInProcess, filename:=fileNameInProcess)

			If fileNameInProcess.Equals("") Then
				Return
			End If

			Dim failedFile As String = Application._commonApp.moveFileInFailed(_fileInProcess)

			If Not failedFile.Equals("") Then
				Call writeTrace(Abstract.LogManager.ILogTrace.TraceLevels.warning, _
				String.Format(MSG_IMPORT_ARCHIVE_FAILED_FILE_MSG, failedFile))
			Else
				Call writeTraceActivity(Abstract.LogManager.ILogTrace.TraceLevels.warning, _
						  String.Format(MSG_IMPORT_ARCHIVE_FAILED_FILE_DEACTIVE_MSG))
			End If
		End Try

	End Sub

	Private Sub importPrimaNota(lnc As LauncherPrimaNota, config As AppConfiguration, source As CommonLib.com.garnolio.b1.IImport.DocToImport)
		' The parts are joined without a separator, so pathImport must already end with one.
		Dim pathImport As String = config.importAbsolutePath & config.importWorkPath
		Dim filesToImport As ArrayList = getFilesToImport(pathImport, config.maskFileCoGe)

		If filesToImport.Count = 0 Then
			Call writeTraceActivity( _
				Abstract.LogManager.ILogTrace.TraceLevels.info, _
				String.Format(MSG_IMPORT_PNOTA_NO_FILES_MSG, config.maskFileCoGe))

			Return
		End If

		Call writeTraceActivity( _
			Abstract.LogManager.ILogTrace.TraceLevels.info, _
			String.Format(MSG_IMPORT_PNOTA_FOUND_FILES_MSG, filesToImport.Count, pathImport))

		For Each fileToImport As String In filesToImport
			_fileInProcess = pathImport + fileToImport

			Call writeTrace( _
				Abstract.LogManager.ILogTrace.TraceLevels.info, _
				String.Format(MSG_IMPORT_APPLICATION_CURRENT_FILE_MSG, pathImport & fileToImport))

			' A file whose run returns False stays in the work folder and is neither archived nor
			' failed.
			If lnc.run(pathImport & fileToImport, source) Then
				Dim fileArchived As String = Application._commonApp.moveFileInArchive(pathImport & fileToImport)

				Call writeTraceActivity( _
					Abstract.LogManager.ILogTrace.TraceLevels.info, _
					String.Format(MSG_IMPORT_ARCHIVED_FILE_MSG, fileArchived))
			End If
		Next
	End Sub

	Private Function getFilesToImport(ByVal path As String, mask As String) As ArrayList
		Dim fp As String

		' Folders that match the mask are returned as well.
		Dim filesFullPath() As String = System.IO.Directory.GetFileSystemEntries(path, mask)

		Dim filesToImport As ArrayList = New ArrayList

		For Each fp In filesFullPath
			Dim baseName As String = ""
			Dim ext As String = ""
			Dim filename As String
			Dim drv As String = ""
			Dim folder As String = ""
			Call MELNOFEN_CShared.splitFileName(fp, drive:=drv, path:=folder, filename:=baseName, extention:=ext)
			' "C:\in\je01.csv" becomes "je01.csv"; a match with no extension ends in ".".
			filename = baseName & "." & ext

			filesToImport.Add(filename)
		Next

		Return filesToImport
	End Function

End Module

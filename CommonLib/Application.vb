' Turns an interface kind and a configuration file into one configuration object, then hands out
' that object and freshly connected company sessions through a single factory method. The
' constructor must run first, because every other method reads the configuration it builds: the
' connection parameters, the import root, and the archive and failed subfolders. The two move
' methods place a processed file under the import root with a timestamp prefix. The connection
' method turns any connect failure into B1ConnectionException with a readable message.
Imports Abstract
'****************************************************************************************
' Namespace: CommonLib
'            Inizializzazione dell'ambiente applicativo per le applicazioni di interfaccia
'
'****************************************************************************************
''' <summary>
''' Builds the configuration for an interface program and hands out the configuration and connected
''' company objects.
''' </summary>
Public Class Application

    Public Enum InterfaceType
        BusinessPartner
        Fatture
        Contabilita
    End Enum

    Public Enum Instance
        AppConfiguration
        B1Connection
    End Enum

    Public Enum CompanyEnvironment
        ''' <summary>
        ''' undef is zero, the default of an unset field, and comes before the three real
        ''' environments.
        ''' </summary>
        undef = 0
        develop
        quality
        production
    End Enum

    Private _interfaceType As InterfaceType
    Private _configFilename As String
    Private _cfg As AppConfiguration

    Private _commonErrors As Dictionary(Of Long, String)

    ' Le seguenti costanti devono essere definite pubbliche in modo da poter essere controllate
    ' dalle singole applicazioni di interfaccia
    Public Const CONFIG_VER_SUPP As String = "1.3"

    ''' <summary>
    ''' The configuration is built here, so a bad or incomplete file fails at construction, before
    ''' any factory or move call can run.
    ''' </summary>
    Public Sub New(ByVal intf As InterfaceType, ByVal configFilename As String)
        _interfaceType = intf
        _configFilename = configFilename

        ' Crea l'oggetto di configurazione e verifica i parametri correttamente impostati
        _cfg = New AppConfiguration(_interfaceType, _configFilename)

    End Sub

    '*********************************************************
    '*                                                         
    '* Metodi    
    '*                                                         
    '*********************************************************
    Public Function factoryInstance(instype As Instance) As Object
        ' Callers cast the Object result; an Instance value not handled below leaves it Nothing.
        Dim retVal As Object = Nothing
        Select Case instype
            Case Instance.AppConfiguration
                ' Every call returns the same configuration instance, so a change made by one
                ' caller is seen by all.
                retVal = _cfg
            Case Instance.B1Connection
                ' Each call builds and connects a new Company, so callers get separate sessions
                ' rather than a shared one.
                retVal = retB1Connection()
        End Select

        Return retVal

    End Function
    '
    ' Trasferimento file in Archivio. Utilizzare DOPO aver trasferito il file in side table.
    Public Function moveFileInArchive(ByVal fromFilename As String) As String

        Dim drvHDD As String = ""
        Dim fileDir As String = ""
        Dim filename As String = ""
        Dim fileExt As String = ""
        MELNOFEN_CShared.splitFileName(fromFilename, drvHDD, fileDir, filename, fileExt)

        ' formatta la data
        Dim fmtComp As New System.Globalization.DateTimeFormatInfo
        ' Spaces become underscores, and the date and time separators of a fresh
        ' DateTimeFormatInfo are removed, giving a stamp that can be used in a file name.
        Dim nowStr As String = Now.ToString.Replace(" ", "_").Replace(fmtComp.DateSeparator, "").Replace(fmtComp.TimeSeparator, "")

        ' The root and the archive folder are joined with no separator added, so the configured
        ' values must supply it; for clienti.csv the result is root, archive folder, stamp, then
        ' "_clienti.csv".
        Dim toFilename As String = String.Format("{0}{1}_{2}.{3}", _
                               _cfg.importAbsolutePath & _cfg.importArchivePath, _
                               nowStr, _
                               filename, fileExt)
        ' A failed move throws, so the file is not reported as archived while it stays in the
        ' work folder.
        Try
            My.Computer.FileSystem.MoveFile(fromFilename, toFilename)
        Catch ex As Exception
            Throw
        End Try
        Return toFilename
    End Function
    '
    ' Trasferimento file nella cartella dei falliti. Utilizzare DOPO aver trasferito il file in side table.
    Public Function moveFileInFailed(ByVal fromFilename As String) As String

        ' When the failed folder is turned off nothing is moved and an empty string is returned,
        ' which callers can use to tell this case apart.
        If Not _cfg.importFailedPathActive Then
            Return ""
        End If

        Dim drvHDD As String = ""
        Dim fileDir As String = ""
        Dim filename As String = ""
        Dim fileExt As String = ""
        MELNOFEN_CShared.splitFileName(fromFilename, drvHDD, fileDir, filename, fileExt)

        ' formatta la data
        Dim fmtComp As New System.Globalization.DateTimeFormatInfo
        Dim nowStr As String = Now.ToString.Replace(" ", "_").Replace(fmtComp.DateSeparator, "").Replace(fmtComp.TimeSeparator, "")

        ' Built the same way as the archive name, but under the failed folder.
        Dim toFilename As String = String.Format("{0}{1}_{2}.{3}", _
                               _cfg.importAbsolutePath & _cfg.importFailedPath, _
                               nowStr, _
                               filename, fileExt)
        Try
            My.Computer.FileSystem.MoveFile(fromFilename, toFilename)
        Catch ex As Exception
        End Try
        Return toFilename
    End Function

    Private Function retB1Connection() As SAPbobsCOM.Company
        Dim oCmp As SAPbobsCOM.Company
        oCmp = New SAPbobsCOM.Company

        With oCmp
            .Server = _cfg.dbServer
            .CompanyDB = _cfg.companyDB
            .UserName = _cfg.cmpUser
            .Password = _cfg.cmpPwd
            .language = _cfg.cmpLang
            ' The port is appended after a colon, so licenseServer is expected to hold only the
            ' machine name.
            .LicenseServer = _cfg.licenseServer & ":" & _cfg.licPort
            .UseTrusted = _cfg.dbTrust
            .DbServerType = _cfg.dbType
            ' In trusted mode the database user and password are left unset.
            If Not .UseTrusted Then
                .DbUserName = _cfg.dbUser
                .DbPassword = _cfg.dbPwd
            End If
        End With

        Dim errMsg As String = ""
        Dim errCode As Long

        Try
            If oCmp.Connect <> 0 Then
                Dim lastErrDescr As String = Nothing
                oCmp.GetLastError(errCode, lastErrDescr)

                Select Case errCode
                    Case -111
                        errMsg = String.Format("Error {0} connecting to {1} [{2}]. {3} Set Trusted mode or insert user and password.", _
                                                errCode, _
                                                _cfg.companyDB, lastErrDescr, _
                                                vbCrLf)
                    Case 100000001
                        ' Errore di sistema cha può capitare se il license server non è stato avviato
                        Dim licServerName As String = _cfg.licenseServer
                        ' Any port already in the configured name is stripped, so the hint can
                        ' show it with one suffix: "srv01:30000" gives "srv01", which is then
                        ' suggested as "srv01:30000".
                        Dim ixLicColon As Integer = licServerName.IndexOf(":")
                        If ixLicColon > 0 Then
                            licServerName = licServerName.Substring(0, ixLicColon)
                        End If
                        errMsg = String.Format( _
                                    "Error {0} connecting to {1} [{2}]. Verificare che il License Server sia in stato Started. {3} Se il license server di {4} è un B1 2005 o superiore aggiungere la porta al nome della macchina (es.: {5}).", _
                                    errCode, _
                                    _cfg.companyDB, lastErrDescr, _
                                    vbCrLf, _
                                    licServerName, licServerName & ":30000")
                    Case Else
                        errMsg = String.Format(String.Format("Error {0} connecting to {1}: {2}", _
                                                                errCode, _cfg.companyDB, lastErrDescr))
                End Select

                Throw New B1ConnectionException(errMsg)
            End If

        Catch ex As Exception
            ' Catches both the exception thrown above, keeping its message, and any COM error
            ' raised by Connect, so callers only ever see B1ConnectionException.
            Throw New B1ConnectionException(ex.Message)
        End Try

        ' The Company is returned connected and owned by the caller; nothing in this class
        ' disconnects it.
        Return oCmp

    End Function

End Class

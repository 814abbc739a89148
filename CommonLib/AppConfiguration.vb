Imports System.Xml

''' <summary>
''' Settings of an interface program, read from the configuration repository: the root element
''' carries the version, the &lt;application&gt; section the folders, company and tracing switches,
''' and the section of the interface its own settings (&lt;CoGe&gt; for Contabilita). Each setting
''' is a &lt;param name="..." value="..."/&gt; element; switches are "yes" when on.
''' </summary>
Public Class AppConfiguration
    ''' <summary>
    ''' Kept only to name the file in ConfigParameterMissingException.
    ''' </summary>
    Private _configFilename As String
    ''' <summary>
    ''' Stays loaded after construction; param reads every setting from it.
    ''' </summary>
    Private _doc As New XmlDocument
    ''' <summary>
    ''' Filled only for the Contabilita interface and read through seriePrimaNota.
    ''' </summary>
    Private _seriePrimaNota As New Dictionary(Of Integer, String)

    Public ReadOnly Property importAbsolutePath As String
    Public ReadOnly Property importWorkPath As String
    Public ReadOnly Property importArchivePath As String
    Public ReadOnly Property importFailedPath As String
    ''' <summary>
    ''' True only for exactly "yes", case-sensitive; "no", "Yes" or any other value gives False.
    ''' </summary>
    Public ReadOnly Property importFailedPathActive As Boolean
    Public ReadOnly Property dbServer As String
    Public ReadOnly Property companyDB As String
    Public ReadOnly Property cmpUser As String
    Public ReadOnly Property cmpPwd As String
    ''' <summary>
    ''' Parsed by enum member name. An unknown name makes Enum.Parse throw ArgumentException, which
    ''' stops construction.
    ''' </summary>
    Public ReadOnly Property cmpLang As SAPbobsCOM.BoSuppLangs
    Public ReadOnly Property cmpEnvironment As Application.CompanyEnvironment
    Public ReadOnly Property licenseServer As String
    Public ReadOnly Property licPort As String
    Public ReadOnly Property dbTrust As Boolean
    Public ReadOnly Property dbType As SAPbobsCOM.BoDataServerTypes
    Public ReadOnly Property dbUser As String
    Public ReadOnly Property dbPwd As String
    Public ReadOnly Property traceSuccess As Boolean
    Public ReadOnly Property traceFail As Boolean
    Public ReadOnly Property maskFileCoGe As String
    Public ReadOnly Property generalLedgerCounterparty As String

    Public Sub New(ByVal intf As Application.InterfaceType, ByVal configFilename As String)
        _configFilename = configFilename
        Try
            ' Any load failure, such as a missing file or bad XML, is rethrown as
            ' ConfigFileOpeningException carrying the original message.
            _doc.Load(configFilename)
        Catch ex As Exception
            Throw New ConfigFileOpeningException(configFilename, ex.Message)
        End Try
        Dim version As String = _doc.DocumentElement.GetAttribute("version")
        ' The version must equal CONFIG_VER_SUPP exactly; any other value stops construction
        ' before any setting is read.
        If version <> Application.CONFIG_VER_SUPP Then
            Throw New B1ApplicationException(String.Format(ERR_CONFIGURATION_VERSION_SUPPORTED_MSG, _
                                             configFilename, version, Application.CONFIG_VER_SUPP))
        End If

        ' Each read throws on a missing param, so the first missing one in this order is the one
        ' reported. A removed companyDB reaches the launcher this way as event 5004.
        importAbsolutePath = param("application", "importAbsolutePath")
        importWorkPath = param("application", "importWorkPath")
        importArchivePath = param("application", "importArchivePath")
        importFailedPath = param("application", "importFailedPath")
        importFailedPathActive = param("application", "importFailedPathActive") = "yes"
        dbServer = param("application", "dbServer")
        companyDB = param("application", "companyDB")
        cmpUser = param("application", "cmpUser")
        cmpPwd = param("application", "cmpPwd")
        cmpLang = [Enum].Parse(GetType(SAPbobsCOM.BoSuppLangs), param("application", "cmpLang"))
        cmpEnvironment = [Enum].Parse(GetType(Application.CompanyEnvironment), param("application", "cmpEnvironment"))
        licenseServer = param("application", "licenseServer")
        licPort = param("application", "licPort")
        dbTrust = param("application", "dbTrust") = "yes"
        dbType = [Enum].Parse(GetType(SAPbobsCOM.BoDataServerTypes), param("application", "dbType"))
        dbUser = param("application", "dbUser")
        dbPwd = param("application", "dbPwd")
        traceSuccess = param("application", "traceSuccess") = "yes"
        traceFail = param("application", "traceFail") = "yes"

        ' Other interfaces skip the CoGe section, which leaves maskFileCoGe and
        ' generalLedgerCounterparty as Nothing and the series map empty.
        If intf = Application.InterfaceType.Contabilita Then
            maskFileCoGe = param("CoGe", "maskFileCoGe")
            generalLedgerCounterparty = param("CoGe", "generalLedgerCounterparty")
            For Each serie As XmlElement In _doc.SelectNodes("/*/CoGe/serie")
                ' CInt throws on a non-numeric siv, and Add throws ArgumentException when two
                ' serie elements share one siv number.
                _seriePrimaNota.Add(CInt(serie.GetAttribute("siv")), serie.GetAttribute("b1"))
            Next
        End If
    End Sub

    ''' <summary>
    ''' The B1 series name of SIV series n; an unmapped n throws KeyNotFoundException.
    ''' </summary>
    Public ReadOnly Property seriePrimaNota(ByVal n As Integer) As String
        Get
            Return _seriePrimaNota(n)
        End Get
    End Property

    ''' <summary>
    ''' Scans the param elements of the named section under the root in document order and returns
    ''' the first whose name matches, so a duplicate name keeps the earlier value. The match is
    ''' case-sensitive.
    ''' </summary>
    Private Function param(ByVal section As String, ByVal name As String) As String
        For Each prm As XmlElement In _doc.SelectNodes("/*/" & section & "/param")
            If prm.GetAttribute("name") = name Then Return prm.GetAttribute("value")
        Next
        Throw New ConfigParameterMissingException(name, _configFilename)
    End Function
End Class

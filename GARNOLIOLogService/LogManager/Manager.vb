Imports System.Xml

Namespace LogManager
''' <summary>
''' Reads the plug-ins section of the configuration repository: each plugIn element names its key,
''' assembly and class, and its param children hold the plug-in's configuration.
''' </summary>
Public Class Manager
    Public Const ERR_NO_PLUGIN As Long = 7001
    Private Const ERR_NO_PLUGIN_MSG As String = "No plug-in declared in configuration repository '{0}'."

    Private _cfgFile As String
    Private _lastErrCode As Long
    Private _lastError As String = ""

    Public Sub New(ByVal cfgFile As String)
        _cfgFile = cfgFile
    End Sub

    Public ReadOnly Property lastErrCode() As Long
        Get
            Return _lastErrCode
        End Get
    End Property

    Public ReadOnly Property lastError() As String
        Get
            Return _lastError
        End Get
    End Property

    ''' <summary>
    ''' ok is False when the repository can't be read. ok is True with Nothing, and lastErrCode and
    ''' lastError set, when it declares no plug-in.
    ''' </summary>
    Public Function getPlugInsList(ByRef ok As Boolean) As Dictionary(Of String, PlugIn)
        Dim nodes As XmlNodeList = readPlugIns(ok)
        If Not ok Then Return Nothing
        If nodes.Count = 0 Then
            _lastErrCode = ERR_NO_PLUGIN
            _lastError = String.Format(ERR_NO_PLUGIN_MSG, _cfgFile)
            Return Nothing
        End If

        Dim list As New Dictionary(Of String, PlugIn)
        For Each node As XmlElement In nodes
            list.Add(node.GetAttribute("key"), New PlugIn With {
                     .assemblyName = node.GetAttribute("assembly"),
                     .className = node.GetAttribute("class")})
        Next
        Return list
    End Function

    ''' <summary>
    ''' The param children of the plug-in, by name. ok is False when the repository can't be read or
    ''' names no plug-in with this key.
    ''' </summary>
    Public Function getPlugInConfig(ByVal key As String, ByRef ok As Boolean) As Dictionary(Of String, ConfigParam)
        Dim nodes As XmlNodeList = readPlugIns(ok)
        If Not ok Then Return Nothing

        For Each node As XmlElement In nodes
            If node.GetAttribute("key") = key Then
                Dim cfg As New Dictionary(Of String, ConfigParam)
                For Each prm As XmlElement In node.SelectNodes("param")
                    cfg.Add(prm.GetAttribute("name"), New ConfigParam With {.Value = prm.GetAttribute("value")})
                Next
                Return cfg
            End If
        Next
        ok = False
        Return Nothing
    End Function

    Private Function readPlugIns(ByRef ok As Boolean) As XmlNodeList
        Try
            Dim doc As New XmlDocument
            doc.Load(_cfgFile)
            ok = True
            Return doc.SelectNodes("/*/plugIns/plugIn")
        Catch ex As Exception
            ok = False
            Return Nothing
        End Try
    End Function
End Class

Public Class PlugIn
    Public Property assemblyName As String
    Public Property className As String
End Class

Public Class ConfigParam
    Public Property Value As String
End Class
End Namespace

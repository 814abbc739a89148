' Describes a database version through its alias list, date, comment and dbsMode; itemAlias pairs
' each alias name with a description.
Namespace ComponentVersion
Public Interface IDBVersion
    ''' vector of aliases
    Function getAliasesList() As itemAlias()
    ReadOnly Property DateVersion() As String
    ReadOnly Property DBMode() As dbsMode

    ReadOnly Property VersionComment() As String

End Interface

Public Enum dbsMode
    dbsTest = 1
    dbsDevelop = 2
    dbsProduction = 3
End Enum

Public Structure itemAlias
    Dim name As String
    Dim description As String
End Structure

End Namespace

' Abstract base for test helpers that create an item, look up the next item GUID (optionally
' inside an OleDb transaction) and clean up; the constants name an existing test item and a
' missing one.
Namespace TestManager
Public MustInherit Class SupportTest

    Public Const TEST_EXISTING_ITEM As String = "NUnit Test Item"
    Public Const TEST_UNEXISTING_ITEM As String = "NUnit Test Item Inesistente"

    Public Id As Integer

    Public MustOverride Function createItem() As Boolean
    Public MustOverride Function getNextItemGUID(Optional ByVal transact As OleDb.OleDbTransaction = Nothing) As Long
    Public MustOverride Function cleanAll() As Boolean

End Class
End Namespace

' Declares a contract for importing a named file, optionally as journal entries or balances.
Namespace com.garnolio.b1
Public Interface IImport
    Enum DocToImport
        JournalEntry
        Balance
    End Enum
    Function run(filenameToImport As String) As Boolean
    Function run(filenameToImport As String, source As DocToImport) As Boolean
End Interface
End Namespace

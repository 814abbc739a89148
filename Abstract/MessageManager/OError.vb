' Keeps a single last-error record that callers store with PersistError and read back once through
' LastError. PersistError copies the fields into the owned CLastError instead of keeping the
' caller's object, so later changes to that object do not leak in. LastError returns a fresh copy
' and then resets the stored fields to zero and empty strings, so a second call without a new
' PersistError yields a blank record.
Namespace MessageManager
Public Class OError
    Private m_LastError As ILastError

    Public Sub New()
        m_LastError = New CLastError
    End Sub

    ''' <summary>
    ''' Protected route for subclasses; reading through it also clears the stored error.
    ''' </summary>
    Protected Function getLastError() As ILastError
        Return LastError()
    End Function

    Public Function LastError() As ILastError
        Dim oRet As ILastError
        oRet = Clone(m_LastError)
        ClearPersist()
        Return oRet
    End Function

    Public Sub PersistError(ByVal lastError As ILastError)
        With m_LastError
            .Code = lastError.Code
            .Message = lastError.Message
            .Source = lastError.Source
            .Category = lastError.Category
            .CodeButtons = lastError.CodeButtons
            .IdHelp = lastError.IdHelp
            .Level = lastError.Level
            .AlterMessage = lastError.AlterMessage
        End With
    End Sub

    Private Sub ClearPersist()
        With m_LastError
            .Code = 0
            .Message = ""
            .Source = ""
            .Category = 0
            .CodeButtons = 0
            .Level = 0
            .IdHelp = 0
            .AlterMessage = ""
        End With
    End Sub

    Private Function Clone(ByVal lastError As ILastError) As ILastError
        Dim nLastError As ILastError
        nLastError = New CLastError
        With nLastError
            .Code = lastError.Code
            .Message = lastError.Message
            .Source = lastError.Source
            .Category = lastError.Category
            .CodeButtons = lastError.CodeButtons
            .Level = lastError.Level
            .IdHelp = lastError.IdHelp
            .AlterMessage = lastError.AlterMessage
        End With
        Return nLastError
    End Function
End Class
End Namespace

' Stand-in for the Business One DI API (SAPbobsCOM), which is a Windows COM library: each company is
' a SQLite database, Server naming its folder on this machine and CompanyDB the file's name. A new
' company is made from seed.sql the first time it is opened. No licence server is contacted.
Imports Mono.Data.Sqlite

Public Enum BoObjectTypes
    oBusinessPartners
    oJournalEntries
    oVatGroups
    oUserTables
    oUserFields
    BoRecordset
End Enum

Public Enum BoWfTransOpt
    wf_RollBack
    wf_Commit
End Enum

Public Enum BoSuppLangs
    ln_English
    ln_Italian
End Enum

Public Enum BoDataServerTypes
    dst_MSSQL2016
    dst_HANADB
End Enum

Public Class Company
    Public Const ERR_LOGIN As Integer = -111
    Public Const ERR_OPEN As Integer = -100

    Public Property Server As String = ""
    Public Property CompanyDB As String = ""
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property language As BoSuppLangs
    ''' <summary>
    ''' Kept as given: the stand-in contacts no licence server.
    ''' </summary>
    Public Property LicenseServer As String = ""
    Public Property UseTrusted As Boolean
    Public Property DbServerType As BoDataServerTypes
    Public Property DbUserName As String = ""
    Public Property DbPassword As String = ""

    Private _cnn As SqliteConnection
    Private _tx As SqliteTransaction
    Private _lastErrCode As Integer
    Private _lastErrDescr As String = ""
    Friend newObjectKey As String = ""

    ''' <summary>
    ''' 0 once the company database is open; ERR_LOGIN without trusted mode and database
    ''' credentials; ERR_OPEN when the company can't be opened.
    ''' </summary>
    Public Function Connect() As Integer
        If Not UseTrusted AndAlso (DbUserName = "" OrElse DbPassword = "") Then
            Return setError(ERR_LOGIN, "Login failed: database user or password missing.")
        End If
        If Not IO.Directory.Exists(Server) Then
            Return setError(ERR_OPEN, String.Format("Server folder '{0}' not found.", Server))
        End If
        Dim dbFile As String = IO.Path.Combine(Server, CompanyDB & ".db")
        Dim isNew As Boolean = Not IO.File.Exists(dbFile)
        Try
            _cnn = New SqliteConnection("Data Source=" & dbFile)
            _cnn.Open()
            If isNew Then
                Using seed As New IO.StreamReader(GetType(Company).Assembly.GetManifestResourceStream("seed.sql"))
                    command(seed.ReadToEnd()).ExecuteNonQuery()
                End Using
            End If
        Catch ex As Exception
            Return setError(ERR_OPEN, String.Format("Company '{0}' can't be opened: {1}", CompanyDB, ex.Message))
        End Try
        Return setError(0, "")
    End Function

    Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
        errCode = _lastErrCode
        errMsg = _lastErrDescr
    End Sub

    Public Function GetLastErrorCode() As Integer
        Return _lastErrCode
    End Function

    Public Function GetLastErrorDescription() As String
        Return _lastErrDescr
    End Function

    Public Sub StartTransaction()
        _tx = _cnn.BeginTransaction()
    End Sub

    Public Sub EndTransaction(ByVal endType As BoWfTransOpt)
        If endType = BoWfTransOpt.wf_Commit Then
            _tx.Commit()
        Else
            _tx.Rollback()
        End If
        _tx = Nothing
    End Sub

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return _tx IsNot Nothing
        End Get
    End Property

    Public Function GetBusinessObject(ByVal objectType As BoObjectTypes) As Object
        Select Case objectType
            Case BoObjectTypes.oBusinessPartners
                Return New BusinessPartners(Me)
            Case BoObjectTypes.oJournalEntries
                Return New JournalEntries(Me)
            Case BoObjectTypes.oVatGroups
                Return New VatGroups(Me)
            Case BoObjectTypes.oUserTables
                Return New UserTablesMD(Me)
            Case BoObjectTypes.oUserFields
                Return New UserFieldsMD(Me)
            Case Else
                Return New Recordset(Me)
        End Select
    End Function

    Public Function GetCompanyService() As CompanyService
        Return New CompanyService(Me)
    End Function

    ''' <summary>
    ''' Key of the last object added.
    ''' </summary>
    Public Function GetNewObjectKey() As String
        Return newObjectKey
    End Function

    ''' <summary>
    ''' A command inside the open transaction, if any; values bind to @p0, @p1, ... in order.
    ''' </summary>
    Friend Function command(ByVal sql As String, ByVal ParamArray values() As Object) As SqliteCommand
        Dim cmd As New SqliteCommand(sql, _cnn, _tx)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' The first row of the result, with NULL as Nothing, or Nothing when there is no row.
    ''' </summary>
    Friend Function firstRow(ByVal sql As String, ByVal ParamArray values() As Object) As Object()
        Using rdr As SqliteDataReader = command(sql, values).ExecuteReader()
            If Not rdr.Read() Then Return Nothing
            Dim row(rdr.FieldCount - 1) As Object
            For i As Integer = 0 To row.Length - 1
                If Not rdr.IsDBNull(i) Then row(i) = rdr.GetValue(i)
            Next
            Return row
        End Using
    End Function

    Friend Function setError(ByVal code As Integer, ByVal descr As String) As Integer
        _lastErrCode = code
        _lastErrDescr = descr
        Return code
    End Function
End Class

' Stand-in for the Business One DI API (SAPbobsCOM): the business objects that the project loads,
' adds and queries, over the company's SQLite database (see Company.vb).

Public Enum BoUTBTableType
    ''' <summary>
    ''' Only one member of the library's enumeration is declared here, and UserTablesMD.Add ignores
    ''' TableType and TableDescription, unlike the library, where the type decides what kind of user
    ''' table is created.
    ''' </summary>
    bott_NoObject
End Enum

Public Enum BoFieldTypes
    ''' <summary>
    ''' Only db_Alpha is declared here, unlike the library, which also has numeric, date, memo and
    ''' float field types.
    ''' </summary>
    db_Alpha
End Enum

Public Class BusinessPartners
    Private _cmp As Company

    Public Property DebitorAccount As String = ""

    Friend Sub New(ByVal cmp As Company)
        _cmp = cmp
    End Sub

    Public Function GetByKey(ByVal cardCode As String) As Boolean
        Dim row() As Object = _cmp.firstRow("SELECT DebPayAcct FROM OCRD WHERE CardCode = @p0", cardCode)
        If row Is Nothing Then Return False
        DebitorAccount = CStr(row(0))
        Return True
    End Function
End Class

Public Class VatGroups
    Private _cmp As Company

    Public Property TaxAccount As String = ""

    Friend Sub New(ByVal cmp As Company)
        _cmp = cmp
    End Sub

    Public Function GetByKey(ByVal code As String) As Boolean
        Dim row() As Object = _cmp.firstRow("SELECT Account FROM OVTG WHERE Code = @p0", code)
        If row Is Nothing Then Return False
        TaxAccount = CStr(row(0))
        Return True
    End Function
End Class

''' <summary>
''' A user table is the table "@TableName", with Code and Name columns.
''' </summary>
Public Class UserTablesMD
    Private _cmp As Company

    Public Property TableName As String = ""
    Public Property TableDescription As String = ""
    Public Property TableType As BoUTBTableType

    Friend Sub New(ByVal cmp As Company)
        _cmp = cmp
    End Sub

    Public Function GetByKey(ByVal name As String) As Boolean
        Return _cmp.firstRow("SELECT name FROM sqlite_master WHERE type = 'table' AND name = @p0", "@" & name) IsNot Nothing
    End Function

    Public Function Add() As Integer
        Try
            _cmp.command(String.Format("CREATE TABLE [@{0}] (Code TEXT PRIMARY KEY, Name TEXT)", TableName)).ExecuteNonQuery()
        Catch ex As Exception
            Return _cmp.setError(-1, ex.Message)
        End Try
        Return _cmp.setError(0, "")
    End Function
End Class

''' <summary>
''' A user field is the column "U_Name" of the table "@TableName".
''' </summary>
Public Class UserFieldsMD
    Private _cmp As Company

    Public Property TableName As String = ""
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property Type As BoFieldTypes
    Public Property EditSize As Integer

    Friend Sub New(ByVal cmp As Company)
        _cmp = cmp
    End Sub

    Public Function Add() As Integer
        Try
            ' Type and Description are ignored: every field becomes an NVARCHAR column of
            ' EditSize, unlike the library, which creates the column for the chosen field type.
            _cmp.command(String.Format("ALTER TABLE [@{0}] ADD COLUMN [U_{1}] NVARCHAR({2})", TableName, Name, EditSize)).ExecuteNonQuery()
        Catch ex As Exception
            Return _cmp.setError(-1, ex.Message)
        End Try
        Return _cmp.setError(0, "")
    End Function
End Class

''' <summary>
''' Runs the caller's SQL as it is and keeps the first row of its result.
''' </summary>
Public Class Recordset
    Private _cmp As Company

    ''' <summary>
    ''' Only one row is ever available: this stub has no MoveNext, EoF or RecordCount, unlike the
    ''' library's Recordset, which walks every row of the result.
    ''' </summary>
    Public ReadOnly Property Fields As New Fields

    Friend Sub New(ByVal cmp As Company)
        _cmp = cmp
    End Sub

    ''' <summary>
    ''' A NULL, or any field of an empty result, holds the empty value of its column's type: "" or 0.
    ''' </summary>
    Public Sub DoQuery(ByVal queryStr As String)
        Using rdr As Mono.Data.Sqlite.SqliteDataReader = _cmp.command(queryStr).ExecuteReader()
            Dim found As Boolean = rdr.Read()
            ReDim Fields.row(rdr.FieldCount - 1)
            For i As Integer = 0 To rdr.FieldCount - 1
                If found AndAlso Not rdr.IsDBNull(i) Then
                    Fields.row(i) = rdr.GetValue(i)
                ElseIf rdr.GetFieldType(i) Is GetType(String) Then
                    Fields.row(i) = ""
                Else
                    Fields.row(i) = Activator.CreateInstance(rdr.GetFieldType(i))
                End If
            Next
        End Using
    End Sub
End Class

Public Class Fields
    Friend row() As Object

    ''' <summary>
    ''' Only a column index is accepted here, unlike the library's Fields.Item, which also takes a
    ''' column name.
    ''' </summary>
    Public Function Item(ByVal index As Integer) As Field
        Return New Field With {.Value = row(index)}
    End Function
End Class

Public Class Field
    Public Property Value As Object
End Class

''' <summary>
''' Add writes the entry to OJDT and its lines to JDT1, numbering it in its series.
''' </summary>
Public Class JournalEntries
    Public Const ERR_UNKNOWN_ACCOUNT As Integer = -10
    Public Const ERR_UNKNOWN_PARTNER As Integer = -11
    Public Const ERR_UNKNOWN_SERIES As Integer = -12
    Public Const ERR_UNBALANCED As Integer = -13

    Private _cmp As Company

    Public Property ReferenceDate As Date
    Public Property DueDate As Date
    Public Property TaxDate As Date
    Public Property Memo As String = ""
    Public Property Reference As String = ""
    Public Property Reference2 As String = ""
    Public Property Series As Integer
    Public ReadOnly Property Lines As New JournalEntries_Lines

    Friend Sub New(ByVal cmp As Company)
        _cmp = cmp
    End Sub

    Public Function Add() As Integer
        Dim lines As List(Of JournalEntries_Lines) = Me.Lines.all()
        Dim debit As Double = 0
        Dim credit As Double = 0
        For Each ln As JournalEntries_Lines In lines
            If _cmp.firstRow("SELECT AcctCode FROM OACT WHERE AcctCode = @p0", ln.account) Is Nothing Then
                Return _cmp.setError(ERR_UNKNOWN_ACCOUNT, String.Format("Account '{0}' not found.", ln.account))
            End If
            If ln.ShortName <> "" AndAlso _cmp.firstRow("SELECT CardCode FROM OCRD WHERE CardCode = @p0", ln.ShortName) Is Nothing Then
                Return _cmp.setError(ERR_UNKNOWN_PARTNER, String.Format("Business partner '{0}' not found.", ln.ShortName))
            End If
            debit += ln.Debit
            credit += ln.Credit
        Next
        Dim serie() As Object = _cmp.firstRow("SELECT NextNumber FROM NNM1 WHERE Series = @p0", Series)
        If serie Is Nothing Then
            Return _cmp.setError(ERR_UNKNOWN_SERIES, String.Format("Series '{0}' not found.", Series))
        End If
        If Math.Round(debit, 2) <> Math.Round(credit, 2) Then
            Return _cmp.setError(ERR_UNBALANCED, String.Format("Debit {0} and credit {1} differ.", debit, credit))
        End If

        Dim transId As Long = CLng(_cmp.firstRow("SELECT IFNULL(MAX(TransId), 0) + 1 FROM OJDT")(0))
        _cmp.command("INSERT INTO OJDT VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", transId, Series, serie(0),
                     ReferenceDate.ToString("yyyy-MM-dd"), DueDate.ToString("yyyy-MM-dd"), TaxDate.ToString("yyyy-MM-dd"),
                     Memo, Reference, Reference2).ExecuteNonQuery()
        _cmp.command("UPDATE NNM1 SET NextNumber = NextNumber + 1 WHERE Series = @p0", Series).ExecuteNonQuery()
        For i As Integer = 0 To lines.Count - 1
            _cmp.command("INSERT INTO JDT1 VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", transId, i, lines(i).account,
                         If(lines(i).ShortName = "", lines(i).account, lines(i).ShortName), lines(i).Debit, lines(i).Credit).ExecuteNonQuery()
        Next
        _cmp.newObjectKey = transId.ToString()
        Return _cmp.setError(0, "")
    End Function
End Class

''' <summary>
''' The properties are those of the current line; Add keeps it and starts a new, empty one.
''' </summary>
Public Class JournalEntries_Lines
    Public Property AccountCode As String = ""
    Public Property ShortName As String = ""
    Public Property ControlAccount As String = ""
    Public Property Debit As Double
    Public Property Credit As Double

    Private ReadOnly _added As New List(Of JournalEntries_Lines)

    Public Sub Add()
        _added.Add(DirectCast(MemberwiseClone(), JournalEntries_Lines))
        AccountCode = ""
        ShortName = ""
        ControlAccount = ""
        Debit = 0
        Credit = 0
    End Sub

    Friend Function all() As List(Of JournalEntries_Lines)
        Dim lines As New List(Of JournalEntries_Lines)(_added)
        lines.Add(Me)
        Return lines
    End Function

    ''' <summary>
    ''' A partner's line posts on its control account.
    ''' </summary>
    Friend Function account() As String
        Return If(AccountCode <> "", AccountCode, ControlAccount)
    End Function
End Class

' Stand-in for the Business One DI API (SAPbobsCOM): the series service, reading the numbering
' series of NNM1 in the company's SQLite database (see Company.vb).

Public Enum ServiceTypes
    SeriesService
End Enum

Public Enum SeriesServiceDataInterfaces
    ssdiSeriesParams
End Enum

Public Class CompanyService
    Private _cmp As Company

    Friend Sub New(ByVal cmp As Company)
        _cmp = cmp
    End Sub

    Public Function GetBusinessService(ByVal serviceType As ServiceTypes) As Object
        ' This stub ignores serviceType and always returns a SeriesService, whereas the DI API
        ' returns the service that matches the requested type.
        Return New SeriesService(_cmp)
    End Function
End Class

Public Class SeriesService
    Private _cmp As Company

    Friend Sub New(ByVal cmp As Company)
        _cmp = cmp
    End Sub

    Public Function GetDataInterface(ByVal dataInterface As SeriesServiceDataInterfaces) As Object
        Return New SeriesParams
    End Function

    Public Function GetSeries(ByVal params As SeriesParams) As Series
        Dim row() As Object = _cmp.firstRow("SELECT Series, SeriesName, NextNumber FROM NNM1 WHERE Series = @p0", params.Series)
        If row Is Nothing Then
            Throw New Runtime.InteropServices.COMException(String.Format("Series '{0}' not found.", params.Series))
        End If
        Return New Series With {.Series = CInt(row(0)), .Name = CStr(row(1)), .NextNumber = CInt(row(2))}
    End Function
End Class

Public Class SeriesParams
    Public Property Series As Integer
End Class

Public Class Series
    Public Property Series As Integer
    Public Property Name As String
    Public Property NextNumber As Integer
End Class

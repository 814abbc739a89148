' Shared lookups against a connected company: business partners and VAT groups by key, and
' document numbering series by name. Series lookups query NNM1 with the name's quotes doubled and
' read the first column of the first row. getSeries then loads the full series through the
' company's SeriesService.
Imports Abstract

Public Class B1Utils

    Public Sub New()
    End Sub

    Public Shared Function getB1Partner(ByVal cmp As SAPbobsCOM.Company, ByVal cardcode As String) As SAPbobsCOM.BusinessPartners
        Dim bp As SAPbobsCOM.BusinessPartners
        bp = cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        ' Nothing means no partner has that code; otherwise the loaded object goes to the caller.
        If Not bp.GetByKey(cardcode) Then
            Return Nothing
        Else
            Return bp
        End If
    End Function

    Public Shared Function getB1AccountForVATGroup(ByVal cmp As SAPbobsCOM.Company, ByVal vatCode As String) As String
        Dim vatGrp As SAPbobsCOM.VatGroups
        vatGrp = cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oVatGroups)
        If Not vatGrp.GetByKey(vatCode) Then
            ' Returns Nothing for an unknown VAT code, otherwise the group's tax account.
            Return Nothing
        Else
            Return vatGrp.TaxAccount
        End If
    End Function

    Public Shared Function getIdSeries(ByVal cmp As SAPbobsCOM.Company, ByVal name As String) As Integer
        ' Quotes are doubled and Nothing becomes empty, so A'B is sent as 'A''B'.
        Dim query As String = String.Format("SELECT Series FROM NNM1 WHERE SeriesName='{0}'", If(name, "").Replace("'", "''"))
        Dim rst As SAPbobsCOM.Recordset
        rst = cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rst.DoQuery(query)
        Dim idSeries As Integer = CInt(rst.Fields.Item(0).Value)
        Return idSeries
    End Function

    Public Shared Function getNextSeriesNumber(ByVal cmp As SAPbobsCOM.Company, ByVal name As String) As Integer
        Dim query As String = String.Format("SELECT NextNumber FROM NNM1 WHERE SeriesName='{0}'", If(name, "").Replace("'", "''"))
        Dim rst As SAPbobsCOM.Recordset
        rst = cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rst.DoQuery(query)
        Dim nextNumber As Integer = CInt(rst.Fields.Item(0).Value)
        Return nextNumber
    End Function

    Public Shared Function getSeries(ByVal cmp As SAPbobsCOM.Company, ByVal serie As String) As SAPbobsCOM.Series
        Dim query As String = String.Format("SELECT Series FROM NNM1 WHERE SeriesName='{0}'", If(serie, "").Replace("'", "''"))
        Dim rst As SAPbobsCOM.Recordset
        rst = cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rst.DoQuery(query)
        ' The id found by name is passed as SeriesParams.Series, the key that GetSeries loads by.
        Dim idSeries As Integer = CInt(rst.Fields.Item(0).Value)

        Dim cmpService As SAPbobsCOM.CompanyService = cmp.GetCompanyService()
        Dim seriesSrv As SAPbobsCOM.SeriesService
        seriesSrv = cmpService.GetBusinessService(SAPbobsCOM.ServiceTypes.SeriesService)
        Dim result As SAPbobsCOM.Series
        Dim seriesPrm As SAPbobsCOM.SeriesParams
        seriesPrm = seriesSrv.GetDataInterface(SAPbobsCOM.SeriesServiceDataInterfaces.ssdiSeriesParams)
        seriesPrm.Series = idSeries
        result = seriesSrv.GetSeries(seriesPrm)
        Return result
    End Function

End Class

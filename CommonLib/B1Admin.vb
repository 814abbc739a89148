' Checks, through a user table in the connected company, that the company is marked as the same
' environment (development, quality or production) that the configuration asks for.
' checkEnvironment is the single entry point. When the table is absent, it creates the table and
' its single three-character field inside one transaction. It then reads the stored code, maps it
' to TipiEnvironment, and throws a distinct exception for a failed creation, a missing value or a
' mismatch. All helpers share the Company passed to the constructor and release each metadata COM
' object right after use.
Imports Abstract

Public Class B1Admin
#Region "Declarations - Globali"
    ''' <summary>
    ''' Supplied by the caller and used by every helper; this class never connects or disconnects
    ''' it.
    ''' </summary>
    Private _cmp As SAPbobsCOM.Company

#End Region

#Region "Costanti"

    Private Const TBL_WIZOADM As String = "SYS_MELNOFEN_OADM"
    Private Const TBL_WIZOADM_DESCR As String = "Used by B1InterJALMEVIK"
    Private Const FLD_ENVIR As String = "ENVIRONMENT"
    Private Const FLD_ENVIR_DESC As String = "DEV|QLT|PRD"
    ''' <summary>
    ''' Three characters, matching the stored codes DEV, QLT and PRD.
    ''' </summary>
    Private Const FLD_ENVIR_SIZE = 3

    ''' <summary>
    ''' Underlying values run from 0 to 3; checkEnvironment compares this enum with the caller's
    ''' value, so both sides use this type.
    ''' </summary>
    Public Enum TipiEnvironment
        Undefined = 0
        Development
        Quality
        Production
    End Enum

    Private Const ERR_SYS_OADM_CREATION As Long = 8130

    Private Const ERR_SYS_OADM_CREATION_MSG As String = _
            "Following error occurs during creation of table {0}: [{1}] {2}"

    Private Const ERR_SYS_OADM_NO_ENV As Long = 8131

    Private Const ERR_SYS_OADM_NO_ENV_MSG As String = _
            "Kind of environment for current company not specified in table {0}."

    Private Const ERR_SYS_OADM_DIFF_ENV As Long = 8132

    Private Const ERR_SYS_OADM_DIFF_ENV_MSG As String = _
            "The kind of environment, '{0}', defined for the current Company is different from that required in configuration repository '{1}'."

#End Region

#Region "Costruttore"

    Public Sub New(ByVal cmp As SAPbobsCOM.Company)
        _cmp = cmp
    End Sub


#End Region

#Region "Metodi"

    Public Function checkEnvironment(ByVal cfgEnv As TipiEnvironment) As TipiEnvironment
        Dim ownEnvir As TipiEnvironment

        ' A freshly created table has no row yet, so even a successful creation ends in the
        ' undefined-environment exception; the code must be entered in the table before a later
        ' check can pass.
        If Not existWizTable() Then
            Dim errCode As Long = 0
            Dim errMsg As String = ""
            If Not createWizTable(errCode, errMsg) Then
                Throw New B1ConfigurationTableCreationException( _
                            String.Format( _
                            ERR_SYS_OADM_CREATION_MSG, _
                            TBL_WIZOADM, _
                            errCode, errMsg))
            End If
            Throw New B1ConfigurationTableEnvironmentUndefException( _
                                String.Format( _
                                ERR_SYS_OADM_NO_ENV_MSG, _
                                TBL_WIZOADM))
        End If

        ownEnvir = getCompanyEnvironment()
        If ownEnvir = TipiEnvironment.Undefined Then
            Throw New B1ConfigurationTableEnvironmentUndefException( _
                                String.Format( _
                                ERR_SYS_OADM_NO_ENV_MSG, _
                                TBL_WIZOADM))
        End If
        ' Enum values format by name, so a company set to QLT checked against Production reports
        ' 'Quality' and 'Production'.
        If ownEnvir <> cfgEnv Then
            Throw New B1ConfigurationTableDifferentEnvironmentException( _
                                String.Format( _
                                ERR_SYS_OADM_DIFF_ENV_MSG, _
                                ownEnvir, cfgEnv))
        End If
        Return ownEnvir
    End Function

    Private Function existWizTable() As Boolean
        Dim tblMd As SAPbobsCOM.UserTablesMD
        tblMd = _cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        ' Released at once, so it is no longer alive when createWizTable adds the table.
        Dim found As Boolean = tblMd.GetByKey(TBL_WIZOADM)
        If System.Runtime.InteropServices.Marshal.IsComObject(tblMd) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(tblMd)
        Return found
    End Function

    Private Function createWizTable(ByRef lErr As Long, ByRef sErr As String) As Boolean
        Dim tblMd As SAPbobsCOM.UserTablesMD

        lErr = 0
        sErr = ""

        ' Forces a collection so that metadata COM wrappers no longer referenced are finalized
        ' before a new metadata object is requested.
        System.GC.Collect()

        ' Crea la tabella
        tblMd = _cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

        tblMd.TableName = TBL_WIZOADM
        tblMd.TableDescription = TBL_WIZOADM_DESCR
        ' A plain user table with no registered business object behind it.
        tblMd.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

        ' The table and the field are added inside one transaction, which is committed only after
        ' both succeed.
        _cmp.StartTransaction()

        Dim lRetCode As Long
        lRetCode = tblMd.Add()

        If lRetCode <> 0 Then
            If System.Runtime.InteropServices.Marshal.IsComObject(tblMd) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(tblMd)
            ' The error is read before the rollback, which is a DI API call of its own.
            _cmp.GetLastError(lErr, sErr)
            _cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)

            Return False

        Else
            If System.Runtime.InteropServices.Marshal.IsComObject(tblMd) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(tblMd)

            If Not addField(FLD_ENVIR, FLD_ENVIR_DESC, FLD_ENVIR_SIZE, lErr, sErr) Then
                _cmp.GetLastError(lErr, sErr)
                _cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)

                Return False
            End If

            _cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

            ' Always True here, since this branch is reached only when lRetCode is zero.
            Return (lRetCode = 0)
        End If
    End Function

    Private Function addField( _
            ByVal name As String, _
            ByVal descr As String, _
            ByVal size As Integer, _
            ByRef lErr As Long, ByRef sErr As String) As Boolean
        Dim fldMd As SAPbobsCOM.UserFieldsMD

        lErr = 0
        sErr = ""

        System.GC.Collect()

        Dim lRetCode As Long

        fldMd = _cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        fldMd.TableName = TBL_WIZOADM
        fldMd.Name = name
        fldMd.Description = descr
        ' An alphanumeric field of EditSize characters, which is three for the environment code.
        fldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        fldMd.EditSize = size

        lRetCode = fldMd.Add()

        If lRetCode <> 0 Then
            If System.Runtime.InteropServices.Marshal.IsComObject(fldMd) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(fldMd)

            _cmp.GetLastError(lErr, sErr)

            Return False
        Else
            If System.Runtime.InteropServices.Marshal.IsComObject(fldMd) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(fldMd)
            fldMd = Nothing
            Return True
        End If
    End Function

    Private Function getCompanyEnvironment() As TipiEnvironment
        Dim rst As SAPbobsCOM.Recordset
        rst = _cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim query As String
        ' User fields are reached with the U_ prefix and user tables as [@name], giving "select
        ' U_ENVIRONMENT from [@SYS_MELNOFEN_OADM]".
        query = String.Format("select U_{0} from [@{1}]", FLD_ENVIR, TBL_WIZOADM)
        rst.DoQuery(query)

        Dim oEnvir As TipiEnvironment = TipiEnvironment.Undefined
        ' Only the first row's value is read. Case is ignored, and any text other than DEV, QLT or
        ' PRD stays Undefined, which checkEnvironment rejects.
        Dim sEnvir As String = CStr(rst.Fields.Item(0).Value)
        Select Case sEnvir.ToUpper
            Case "DEV"
                oEnvir = TipiEnvironment.Development
            Case "QLT"
                oEnvir = TipiEnvironment.Quality
            Case "PRD"
                oEnvir = TipiEnvironment.Production
        End Select

        Return oEnvir
    End Function

#End Region

End Class

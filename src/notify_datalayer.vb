Imports System.Data.SqlClient

Public Class notify_datalayer
    Dim objCn As classConnection
    Dim dt As New DataTable
    Dim ProductName As String
    ''' <summary>
    ''' The order matters. The product's settings and INI path must be prepared before DBNAME is
    ''' read, because getLocalData reads from the iniPath that initializeConnectionObject sets.
    ''' </summary>
    Sub New(prdname As String)
        Dim ObjApp As New Application
        ProductName = prdname
        Call ApplicationProperty.InitApplicationPrep(prdname)
        Call initializeConnectionObject(prdname)
        Dim DBNAME As String = getLocalData("DBNAME")
        objCn = New classConnection(DBNAME)
    End Sub
    Public Function getMessage(day As String) As DataTable
        Dim strQuery As String
        ' Single quotes in day are doubled so the value stays inside the SQL string literal, for
        ' example a'b becomes a''b.
        strQuery = "select LEM_TITLE,LEM_MESSAGE,LEM_ISWARN from LIC_EXP_MESSAGE where LEM_DAY='" & Replace(day, "'", "''") & "'"
        Return objCn.GetDataTable(strQuery, Nothing)
    End Function
    Public Function getStoreURl() As String
        Dim urlPath As String = getLocalData("GFTSTORESERVER")
        Dim StrQ As String = "SELECT MSM_LIC_VALUE,MSM_RAD_LIC_NO,msm_prod_code FROM MED_SHOP_MAST WHERE MSM_DEFAULT = 1 "
        Dim tbl As DataTable = objCn.GetDataTable(StrQ, Nothing)
        Dim oMd5 As New MD5()
        Dim LicNo As String = Nothing, ProdCode As String = Nothing
        ' With no default shop row, LicNo and ProdCode stay Nothing, and the identity string sent
        ' below is empty.
        If tbl.Rows.Count <> 0 Then
            LicNo = Replace(tbl.Rows(0)("MSM_RAD_LIC_NO").ToString(), "-", "")
            ProdCode = fndecript(tbl.Rows(0)("msm_prod_code"))
        End If
        Dim ConFamily As String = Nothing
        ' Product names other than these three, including "RPOS6.5", leave the family code empty
        ' in the URL.
        If ProductName = "RPOS7" Then
            ConFamily = "500-07.0"
        ElseIf ProductName = "RPOS6" Then
            ConFamily = "500-06.5"
        ElseIf ProductName = "DE" Then
            ConFamily = "200-06.0"
        End If
        ' The identity is the license number with its dashes removed, followed by the decoded
        ' product code. Its hex digest from DigestStrToHexStr is sent alongside it for comparison.
        Dim strencrypt As String = Trim(Replace(LicNo, "-", "")) + Trim(ProdCode)
        Dim hashpwd As String = oMd5.DigestStrToHexStr(strencrypt)
        Return urlPath & "/service_index.php?idendity=" & strencrypt & "&eidendity=" & hashpwd & "&pfamily_code=" & ConFamily
    End Function
    Public Sub writeError(ByVal err_msg As String)
        WriteErrorLog(err_msg, True, "notify_datalayer", "writeError", True)
    End Sub
End Class

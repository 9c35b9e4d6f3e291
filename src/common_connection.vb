Imports System.Data.SqlClient
Module common_connection
    ''' <summary>
    ''' Set by initializeConnectionObject and reused by getLocalData and setLocalData, so that call
    ''' must come first.
    ''' </summary>
    Private iniPath As String
    ''' <summary>
    ''' The connection settings are filled from the INI file by initializeConnectionObject and read
    ''' by getConnection and getConnectionString. OverrideDatasourceName can replace
    ''' sql_datasource_name.
    ''' </summary>
    Private sql_username As String
    Private sql_password As String
    Private sql_datasource_name As String
    Private sql_type As String
    Private installation_type As String
    Private connection_string As String
    Private Client_datasource_name As String
    ''' <summary>
    ''' Win32 INI access. GetPrivateProfileString copies at most nSize characters into the builder
    ''' and falls back to the default when the key is absent.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    '****************************************************************************************
    'Determines the connection string based on the type of conection
    '****************************************************************************************
    Public Function getConnection(ByVal dbName As String, ByRef con As Object, Optional offline As Boolean = False, Optional ApplicationName As String = "") As Boolean
        ' Any failure, including a failed Open, is logged through WriteErrorLog and reported as
        ' False. con is then Nothing or an unopened connection.
        Try
            Dim datasourcename As String
            ' offline switches the server to the client data source name from the INI. The localdb
            ' branch ignores both names.
            If offline = True Then
                datasourcename = Client_datasource_name
            Else
                datasourcename = sql_datasource_name
            End If
            con = Nothing
            ' sql_type is Nothing until initializeConnectionObject has read the INI. In that case
            ' ToLower throws and the catch returns False.
            If sql_type.ToLower() = "localdb" Then
                ' The local-database branch uses OLE DB with Windows authentication instead of the
                ' stored SQL username and password.
                con = New Data.OleDb.OleDbConnection
                con.connectionString = "Provider=SQLNCLI11;Data Source=(localdb)\mygft;Initial Catalog=" & dbName & ";Integrated Security=SSPI"
            Else
                con = New Data.SqlClient.SqlConnection
                ' An Application Name is appended only when one is given. For example, "Pos" adds
                ' ";Application Name=Pos" to the end.
                If ApplicationName = "" Then
                    con.connectionstring = "User id=" & sql_username & ";password=" & sql_password & ";Initial Catalog=" & dbName & ";data source=" & datasourcename & ""
                Else
                    con.connectionstring = "User id=" & sql_username & ";password=" & sql_password & ";Initial Catalog=" & dbName & ";data source=" & datasourcename & ";Application Name=" & ApplicationName & ""
                End If
            End If
            If con IsNot Nothing Then con.open()
            Return True
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "common_connection", "getConnection", True)
            Return False
        End Try
    End Function
    '****************************************************************************************
    'Retrieves conection String
    '****************************************************************************************

    Public Function getConnectionString(ByVal DB_name As String, Optional ByVal env As String = "VB") As String
        Try
            ' env is compared trimmed and upper-cased, so " vb " matches "VB". "VB.NET" gives a
            ' string with no Provider, while "VB" gives an OLE DB string with a Provider. Any
            ' other value returns an explanatory text instead of a connection string.
            If Trim(UCase(env)) = "VB.NET" Then
                getConnectionString = "User ID=" & sql_username & "; Password=" & sql_password & ";Initial Catalog=" & DB_name & ";Data Source=" & sql_datasource_name & ""
            ElseIf Trim(UCase(env)) = "VB" Then
                If LCase(sql_type) = "localdb" Then
                    getConnectionString = "Provider=SQLNCLI11;Data Source=(localdb)\mygft;Integrated Security=SSPI;Initial Catalog=" & DB_name
                Else
                    getConnectionString = "Provider=sqloledb.1;Persist Security Info=true; User id=" & sql_username & ";password=" & sql_password & ";Initial Catalog=" & DB_name & ";data source=" & sql_datasource_name & ""
                End If
            Else
                getConnectionString = "environment variable is not valid"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            getConnectionString = ""
        End Try
    End Function


    '****************************************************************************************
    'Read the local INI File information and get the SQL username and password
    '****************************************************************************************
    Public Function initializeConnectionObject(Optional ByVal pname As String = "") As Boolean
        ' rs stays Nothing when pname is empty or not recognised, which the close step below
        ' relies on.
        Dim rs As Microsoft.Win32.RegistryKey
        Dim CompName As String
        ' The two partner modes take the registry key name from the executing assembly's company
        ' attribute; otherwise a fixed name is used.
        If ApplicationProperty.objAP.IsMarketingPartner Or ApplicationProperty.objAP.IsDealerShipProgram Then
            CompName = Trim(System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).CompanyName)
        Else
            CompName = "Evvevo"
        End If
        ' An empty pname uses localdata.ini beside the executable. Each recognised product code
        ' reads a folder from its own registry value under the current user and appends the same
        ' file name. An unrecognised code or a missing key leaves iniPath as an earlier call set
        ' it.
        If pname = "" Then
            iniPath = My.Application.Info.DirectoryPath & "\localdata.ini"
        ElseIf Trim(UCase(pname)) = "RPOS7" Then
            rs = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & CompName, True)
            If Not rs Is Nothing Then
                iniPath = rs.GetValue("RPOS7PATH") & "\localdata.ini"
            End If
        ElseIf Trim(UCase(pname)) = "RPOS6" Or Trim(UCase(pname)) = "RPOS6.5" Then
            rs = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & CompName, True)
            If Not rs Is Nothing Then
                iniPath = rs.GetValue("RPOSPATH") & "\localdata.ini"
            End If
        ElseIf Trim(UCase(pname)) = "NT" Then
            rs = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Evvevo", True)
            If Not rs Is Nothing Then
                iniPath = rs.GetValue("NTPATH") & "\localdata.ini"
            End If
        ElseIf Trim(UCase(pname)) = "DE" Or Trim(UCase(pname)) = "DE6" Then
            rs = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Evvevo", True)
            If Not rs Is Nothing Then
                iniPath = rs.GetValue("DEPATH") & "\localdata.ini"
            End If
        End If
        If Not rs Is Nothing Then rs.Close()

        ' When the file is missing, a message is shown and False is returned, and the connection
        ' fields keep their previous values.
        If System.IO.File.Exists(iniPath) Then
            ' dsenabled = "1" selects credentials stored under the ds_ keys, decoded through the
            ' COM object in getBlowFishValue. Otherwise the plain username and password keys are
            ' decoded with fndecript's default key. The remaining settings go through fndecript in
            ' both cases.
            If readIniValue(iniPath, "LOCAL", "dsenabled") = "1" Then
                Dim testEnc As String
                testEnc = getBlowFishValue("D", "testttt")
                sql_username = getBlowFishValue("D", readIniValue(iniPath, "LOCAL", "ds_username"))
                sql_password = getBlowFishValue("D", readIniValue(iniPath, "LOCAL", "ds_password"))
            Else
                ' readIniValue redirects the "password" key to a different entry name, so this
                ' reads that entry.
                sql_username = fndecript(readIniValue(iniPath, "LOCAL", "username"))
                sql_password = fndecript(readIniValue(iniPath, "LOCAL", "password"))
            End If
            sql_datasource_name = fndecript(readIniValue(iniPath, "LOCAL", "datasourcename"))
            sql_type = fndecript(readIniValue(iniPath, "LOCAL", "sqltype"))
            installation_type = fndecript(readIniValue(iniPath, "LOCAL", "instype"))
            Client_datasource_name = fndecript(readIniValue(iniPath, "LOCAL", "clientdatasourcename"))
            Return True
        Else
            MsgBox("Product license information not available!")
            Return False
        End If
    End Function
    '**************************************************************************************** 
    'Retrieves Any Key value from Ini file
    '****************************************************************************************
    Public Function getLocalData(ByVal key As String, Optional ByVal section As String = "LOCAL") As Object
        Try
            ' Reads from the iniPath chosen by the last initializeConnectionObject call; a missing
            ' key yields an empty string.
            getLocalData = readIniValue(iniPath, section, key)
        Catch ex As Exception
            MsgBox(ex.Message)
            getLocalData = Nothing
        End Try
    End Function

    '****************************************************************************************
    ' Key value and Ini path and Specify the section name and Return value
    '****************************************************************************************
    Public Function readIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String) As String
        ' Values longer than the 255-character buffer are cut off. The final Trim also drops
        ' leading and trailing spaces that were stored in the value.
        Dim strIniValue As New System.Text.StringBuilder(255)
        strIniValue.Append(Space(255))
        Dim datalen As Integer = strIniValue.Capacity
        ' A key spelled "password" in any letter case is read from the entry named "pwassword"
        ' instead.
        If key.ToUpper = "PASSWORD" Then
            key = "pwassword"
        End If
        Call GetPrivateProfileString(section, key, "", strIniValue, datalen, iniPath)
        readIniValue = Trim(Left(strIniValue.ToString, datalen))
    End Function

    '****************************************************************************************
    'We passed Ini value and Ini path and Specify the section name and Return value
    '****************************************************************************************
    Public Function writeIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String, ByVal value As String) As String
        ' The API's success flag is discarded, and no value is assigned, so the String result is
        ' Nothing.
        Call WritePrivateProfileString(section, key, value, iniPath)
    End Function

    '****************************************************************************************
    'Write the LOCAL Section in local ini Files
    '****************************************************************************************
    Public Function setLocalData(ByVal key As String, ByVal value As String, Optional ByVal section As String = "LOCAL") As Boolean
        ' Unlike writeIniValue, this targets the iniPath set by initializeConnectionObject and
        ' returns the API result, where any non-zero value becomes True.
        setLocalData = CBool(WritePrivateProfileString(section, key, value, iniPath))
    End Function
    '****************************************************************************************
    'Override DatasourceName
    '****************************************************************************************

    Public Sub OverrideDatasourceName(ByVal insname As String)
        ' Affects only the SQL Server branches. Offline connections still use the client name, and
        ' a later initializeConnectionObject call overwrites this value.
        sql_datasource_name = insname
    End Sub


    Public Function getBlowFishValue(ByVal encType As String, ByVal encStr As String) As String
        Try
            Dim opsubject As Object
            opsubject = Nothing
            ' A late-bound COM object is created by ProgID on every call. "E" encrypts, "D"
            ' decrypts and any other type returns Nothing. A creation or call failure is logged
            ' and also returns Nothing.
            opsubject = CreateObject("Ray_SubscribSOLBENIA.clsLicence")
            If encType = "E" Then
                getBlowFishValue = opsubject.EncryptStrToBlowFish(encStr)
            ElseIf encType = "D" Then
                'decrypt
                getBlowFishValue = opsubject.DecryptBlowFishToString(encStr)
            End If
            opsubject = Nothing
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmSetupWizard", "getBlowFishValue", False)
        End Try
    End Function
End Module

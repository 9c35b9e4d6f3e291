' Runs with the SQL Server stand-in in this folder on 127.0.0.1:14330 for user sa (stubs/SqlServer/with-server).
Public Class DataLayerTests
    Const Db As String = "notifytest"
    Const Password As String = "St4nd-in!"
    Shared ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' This is where the library's error log is expected, and the checks compare its text before
    ''' and after calls.
    ''' </summary>
    Shared ReadOnly LogFile As String = Path.Combine(Dir, "logs", "notifydatalayer_log.txt")

    ''' <summary>
    ''' Runs once before any test. It clears log and alert output from earlier runs, builds the
    ''' schema, and seeds messages for days 15 and 30 plus two shops whose codes are stored through
    ''' fnencrypt with key lambent. Only the second shop has 1 in its last column, and the
    ''' store-address check expects that shop.
    ''' </summary>
    Shared Sub New()
        File.Delete(LogFile)
        File.Delete(Path.Combine(Dir, "showAlert.txt"))
        Run(File.ReadAllText(Path.Combine(Dir, "schema.sql")))
        Run("INSERT INTO LIC_EXP_MESSAGE VALUES (@p0, @p1, @p2, @p3)", "15", "Licence expiring", "Your licence ends in 15 days.", 1)
        Run("INSERT INTO LIC_EXP_MESSAGE VALUES (@p0, @p1, @p2, @p3)", "30", "Renew soon", "Your licence ends in 30 days.", 0)
        Run("INSERT INTO MED_SHOP_MAST VALUES (@p0, @p1, @p2, @p3)", "old", "ZZ99-0000", fnencrypt("OLD", "lambent"), 0)
        Run("INSERT INTO MED_SHOP_MAST VALUES (@p0, @p1, @p2, @p3)", "lic", "AB12-CD34-EF56", fnencrypt("RP7PRO", "lambent"), 1)
    End Sub

    Shared Sub Run(ByVal sql As String, ByVal ParamArray values As Object())
        Using con As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(Dir, Db & ".db"))
            con.Open()
            Dim cmd As New Mono.Data.Sqlite.SqliteCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Writes a localdata.ini into its own folder and points registry value name of HKCU\Software\key at that folder
    Shared Sub Install(ByVal key As String, ByVal name As String, ByVal ParamArray credentials As String())
        Dim folder As String = Path.Combine(Dir, key & name)
        Directory.CreateDirectory(folder)
        ' The data source is stored encrypted with the same lambent key as the seed rows, and the
        ' credential lines are appended exactly as the caller built them.
        File.WriteAllLines(Path.Combine(folder, "localdata.ini"), New String() {"[Local]", "DBNAME=" & Db, "GFTSTORESERVER=http://store.test",
                           "datasourcename=" & fnencrypt("127.0.0.1,14330", "lambent")}.Concat(credentials))
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\" & key).SetValue(name, folder)
    End Sub

    Shared Function Login(ByVal pwd As String) As String()
        Return {"username=" & fnencrypt("sa", "lambent"), "pwassword=" & fnencrypt(pwd, "lambent")}
    End Function

    Shared Function Open(ByVal product As String, ByVal name As String) As notify_datalayer.notify_datalayer
        Install("Evvevo", name, Login(Password))
        Return New notify_datalayer.notify_datalayer(product)
    End Function

    Shared Function LogText() As String
        Return If(File.Exists(LogFile), File.ReadAllText(LogFile), "")
    End Function

    <Fact>
    Sub GetMessageReturnsTheDaysRowsOnly()
        Dim layer = Open("RPOS7", "RPOS7PATH")
        Dim rows = layer.getMessage("15").Rows
        Assert.Equal(1, rows.Count)
        Assert.Equal({"Licence expiring", "Your licence ends in 15 days.", 1}, rows(0).ItemArray)
        Assert.Equal({"Renew soon", "Your licence ends in 30 days.", 0}, layer.getMessage("30").Rows(0).ItemArray)
        Assert.Equal(0, layer.getMessage("7").Rows.Count)
        Dim before = LogText()
        ' A day carrying quotes must match nothing and add nothing to the log, so the quoted text
        ' neither selects every row nor raises a logged error.
        Assert.Equal(0, layer.getMessage("15' OR '1'='1").Rows.Count)
        Assert.Equal(before, LogText())
    End Sub

    <Fact>
    Sub GetStoreUrlBuildsTheAddressFromTheDefaultShop()
        ' idendity joins the second shop's code, without dashes, to its decrypted product code:
        ' AB12-CD34-EF56 and RP7PRO give AB12CD34EF56RP7PRO. eidendity holds 32 lowercase hex
        ' digits, the form of an MD5 digest.
        Assert.Equal("http://store.test/service_index.php?idendity=AB12CD34EF56RP7PRO&eidendity=" &
                     "ef8325d90ad4301bfeae63918f36ba50&pfamily_code=500-07.0", Open("RPOS7", "RPOS7PATH").getStoreURl())
    End Sub

    <Fact>
    Sub WrongPasswordIsLoggedAndGetMessageDoesNotThrow()
        Install("Evvevo", "DEPATH", Login("wrong"))
        Dim layer As New notify_datalayer.notify_datalayer("DE")
        Assert.Contains("Procedure/Function : getConnection" & Environment.NewLine & "Login failed for user 'sa'.", LogText())
        Assert.Equal(0, layer.getMessage("15").Rows.Count)
    End Sub

    <Fact>
    Sub MarketingPartnerReadsThePathUnderTheCompanyName()
        Dim company = FileVersionInfo.GetVersionInfo(GetType(notify_datalayer.notify_datalayer).Assembly.Location).CompanyName
        ' Only the company-name key holds the right password, so a returned row shows that a
        ' marketing partner's path is read there rather than under Evvevo.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Evvevo\RPOS6").SetValue("IsMarketingPartner", 1)
        Install("Evvevo", "RPOSPATH", Login("wrong"))
        Install(company, "RPOSPATH", Login(Password))
        Assert.Equal(1, New notify_datalayer.notify_datalayer("RPOS6").getMessage("15").Rows.Count)
    End Sub

    <Fact>
    Sub DsEnabledCredentialsGoThroughTheLicenceComponent()
        Dim licence As New Ray_SubscribSOLBENIA.clsLicence
        ' No username or pwassword lines are written, so the login can succeed only through the
        ' Blowfish ds_ credentials.
        Install("Evvevo", "NTPATH", "dsenabled=1", "ds_username=" & licence.EncryptStrToBlowFish("sa"), "ds_password=" & licence.EncryptStrToBlowFish(Password))
        Assert.Equal(1, New notify_datalayer.notify_datalayer("NT").getMessage("15").Rows.Count)
    End Sub

    <Fact>
    Sub WriteErrorLogsAndAlerts()
        Open("RPOS7", "RPOS7PATH").writeError("Disk full")
        Assert.Contains("Form/Module :notify_datalayer" & vbCrLf & "Procedure/Function : writeError" & Environment.NewLine & "Disk full", LogText())
        Dim alerts As String = Path.Combine(Dir, "showAlert.txt")
        ' The alert program is launched without waiting, so its output is polled up to 100 times
        ' at 100 ms intervals.
        For i As Integer = 1 To 100
            If File.Exists(alerts) AndAlso File.ReadAllText(alerts).Contains("Disk full notifydatalayer 1 1") Then Return
            Threading.Thread.Sleep(100)
        Next
        Assert.Fail("showAlert.exe did not receive the message")
    End Sub
End Class

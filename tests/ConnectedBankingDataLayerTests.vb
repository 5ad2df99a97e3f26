' The jobs of ConnectedBankingDataLayer on a localdata.ini and registry values written here, against the
' SQL Server stand-in that the test command starts on 127.0.0.1:14330 for the login sa/secret.
Public Class ConnectedBankingDataLayerTests
    ''' <summary>
    ''' Every test shares this one temp folder, and each call to Layer overwrites its localdata.ini
    ''' and the registry values under the current user.
    ''' </summary>
    Private Shared ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "cbdl-tests")).FullName
    Private Shared ReadOnly logPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs", "ConnectedBankingDataLayer_log.txt")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the log is cleared before every test and the
    ''' log assertions see only that test's entries.
    ''' </summary>
    Public Sub New()
        File.Delete(logPath)
    End Sub

    ' Writes the product's localdata.ini (extra lines first, so that they win), points the registry at it and
    ' creates the data layer as a host program does.
    Private Function Layer(Optional pname As String = "RPOS7", Optional extra As String = "") As ConnectedBankingDataLayer.ConnectedBankingDataLayer
        ' The login settings are stored through fnencrypt and DBNAME and GFTSERVER as plain text.
        ' The client data source names port 1, which the offline test expects to fail to connect.
        File.WriteAllText(Path.Combine(folder, "localdata.ini"), "[LOCAL]" & vbLf & extra &
                          "username=" & fnencrypt("sa", "") & vbLf &
                          "pwassword=" & fnencrypt("secret", "") & vbLf &
                          "datasourcename=" & fnencrypt("127.0.0.1,14330", "") & vbLf &
                          "sqltype=" & fnencrypt("sqlserver", "") & vbLf &
                          "clientdatasourcename=" & fnencrypt("127.0.0.1,1", "") & vbLf &
                          "DBNAME=shop" & vbLf & "GFTSERVER=\\gft\server" & vbLf)
        Dim key = Registry.CurrentUser.CreateSubKey("Software\Evvevo")
        ' The folder is written under all three path values, so whichever one the layer reads for
        ' the pname of the theory below, it finds the same ini.
        For Each name In {"RPOS7PATH", "RPOSPATH", "DEPATH"}
            key.SetValue(name, folder)
        Next
        Return New ConnectedBankingDataLayer.ConnectedBankingDataLayer(pname)
    End Function

    <Theory>
    <InlineData("RPOS7", "RPOS7", "RPOS7TracDB", "MedAudDBRPOS7")>
    <InlineData("RPOS6", "medishopdb", "RPOSTracDB", "rposauditdb")>
    <InlineData("DE", "RayMedi", "DETRACDB", "MedAudDBDE")>
    Public Sub New_ReadsTheDecodedSettingsAndNamesTheDatabases(pname As String, baseDb As String, tracDb As String, audDb As String)
        Dim layer = Me.Layer(pname)
        ' The expected trac log path is the application folder followed by \Traclog.txt.
        Assert.Equal({"sa", "secret", "127.0.0.1,14330", folder, folder & "\Traclog.txt"},
                     {layer.getSqlUserName(), layer.getSqlPassword(), layer.getSqlDataSource(), layer.getApplicationPath(), layer.getTracLogPath()})
        Assert.Equal({baseDb, tracDb, audDb}, {layer.baseDbName, layer.TracDbName, layer.AudDbName})
    End Sub

    <Fact>
    Public Sub LocalSettings_ComeFromTheProductsLocaldataIni()
        Dim layer = Me.Layer()
        Assert.Equal("\\gft\server", layer.GetServerPath())
        Assert.Equal("shop", layer.GetLocalDataValue("DBNAME"))
    End Sub

    <Fact>
    Public Sub ReadIniValueFromPath_ReadsPasswordAsPwasswordAndNothingForAMissingKey()
        Dim ini = Path.Combine(folder, "other.ini")
        File.WriteAllText(ini, "[S]" & vbLf & "pwassword=p" & vbLf & "k=v" & vbLf)
        Dim layer = Me.Layer()
        ' The key Password is looked up as pwassword, and a key that is missing gives an empty
        ' string, not Nothing.
        Assert.Equal({"v", "p", ""}, {layer.ReadIniValueFromPath(ini, "S", "k"), layer.ReadIniValueFromPath(ini, "S", "Password"), layer.ReadIniValueFromPath(ini, "S", "missing")})
    End Sub

    <Fact>
    Public Sub GetEncryptedIdentityValue_IsTheMd5HexDigest()
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Me.Layer().GetEncryptedIdentityValue("abc"))
    End Sub

    <Fact>
    Public Sub FnDeCryptImpl_UndoesFnencryptUnderTheCodesKey()
        ' This round trip holds only if FnDeCryptImpl decrypts under that same key.
        Assert.Equal("Secret 42", Me.Layer().FnDeCryptImpl(fnencrypt("Secret 42", "YOUR_DECRYPTION_KEY")))
    End Sub

    <Fact>
    Public Sub Statements_FillATableThatQueriesReadBack()
        Dim layer = Me.Layer()
        layer.executeStatements("drop table if exists items; create table items(id int, price real, name text); insert into items values (1, 2.5, 'tea'), (2, 4, 'milk')", "shop")
        ' getValueFromTbl hands the count back as the string "2".
        Assert.Equal("2", layer.getValueFromTbl("select count(*) from items", "shop"))
        Assert.Equal({2L, 4.0, "milk"}, layer.getDataTable("select id, price, name from items order by id", "shop").Rows(1).ItemArray)
        Dim ds = layer.getDataSet("select name from items where id = 1; select id from items", "shop")
        ' The two statements of the batch give two tables, and the second table holds both rows.
        Assert.Equal({"tea", 2}, {ds.Tables(0).Rows(0)(0), ds.Tables(1).Rows.Count})
    End Sub

    <Fact>
    Public Sub AFailingStatement_IsLoggedThenThrownOrAnEmptyValue()
        Dim layer = Me.Layer()
        ' A read that fails is logged and gives Nothing, while executeStatements rethrows the
        ' failure as a SqlException. The log carries SQLite's message.
        Assert.Null(layer.getValueFromTbl("select * from no_such_table", "shop"))
        Assert.Throws(Of SqlClient.SqlException)(Sub() layer.executeStatements("insert into no_such_table_2 values (1)", "shop"))
        Assert.Contains("no such table: no_such_table_2", File.ReadAllText(logPath))
    End Sub

    <Fact>
    Public Sub AWrongPassword_IsRefusedAtLoginAndLogged()
        Dim layer = Me.Layer(extra:="pwassword=" & fnencrypt("wrong", "") & vbLf)
        Assert.Null(layer.getValueFromTbl("select 1", "shop"))
        Assert.Contains("Login failed for user 'sa'", File.ReadAllText(logPath))
    End Sub

    <Fact>
    Public Sub Offline_UsesTheClientDataSource()
        Dim layer = Me.Layer()
        ' Passing True as the third argument switches to the client data source, which cannot be
        ' reached, so the call gives Nothing instead of "1".
        Assert.Equal({"1", Nothing}, {layer.getValueFromTbl("select 1", "shop"), layer.getValueFromTbl("select 1", "shop", True)})
    End Sub

    <Fact>
    Public Sub GetBlowfishDecryptedValue_UndoesTheComponentsEncryption()
        Assert.Equal("ds secret", Me.Layer().GetBlowfishDecryptedValue(getBlowFishValue("E", "ds secret")))
    End Sub

    <Fact>
    Public Sub DsEnabled_TakesTheLoginFromDsUsernameAndDsPassword()
        ' With dsenabled=1, the login is taken from ds_username and ds_password, which are stored
        ' encrypted through getBlowFishValue.
        Dim layer = Me.Layer(extra:="dsenabled=1" & vbLf & "ds_username=" & getBlowFishValue("E", "ds_user") & vbLf &
                                    "ds_password=" & getBlowFishValue("E", "ds_pw") & vbLf)
        Assert.Equal({"ds_user", "ds_pw"}, {layer.getSqlUserName(), layer.getSqlPassword()})
    End Sub

    <Fact>
    Public Sub CallAddOnForUserMapping_HandsOnTheRequestAndIsRefused()
        Dim layer = Me.Layer(), output As New StringWriter, console = System.Console.Out
        System.Console.SetOut(output)
        Dim provisioned = layer.CallAddOnForUserMapping("{""orderno"": ""AB 12 34"", ""productcode"": ""P9""}")
        System.Console.SetOut(console)
        Assert.False(provisioned)
        ' The spaces are stripped from the order number, so "AB 12 34" arrives as AB1234. The one
        ' productcode fills both pProdCode and pSkuCode.
        Assert.Contains("POrderNo = AB1234", output.ToString())
        Assert.Contains("pProdCode = P9", output.ToString())
        Assert.Contains("pSkuCode = P9", output.ToString())
        ' Truncated JSON makes the call throw a Json.NET exception instead of giving False.
        Assert.ThrowsAny(Of Newtonsoft.Json.JsonException)(Function() layer.CallAddOnForUserMapping("{""orderno"": "))
    End Sub
End Class

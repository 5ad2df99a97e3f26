Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Text


''' <summary>
''' Holds process-wide SQL settings loaded from a localdata.ini file, and builds connections and
''' connection strings from them. initializeConnectionObject must run first. It finds the ini file,
''' beside the executable or in a folder stored in the current user's registry, and decodes the
''' credentials, server names, SQL type and installation type into module fields. getConnection,
''' getConnectionString, getLocalData and setLocalData then use those fields and that path. Ini
''' access goes through the Win32 profile-string APIs, and failures go to WriteErrorLog or a message
''' box instead of being thrown.
''' </summary>
Module common_connection

    'Ini Path
    Private iniPath As String
    Public TracLogPath As String
    Public ApplicationPath As String
    'SQL Login
    Public sql_username As String
    Public sql_password As String
    Public sql_datasource_name As String
    ''' <summary>
    ''' Holds the decoded sqltype setting; the value localdb switches both connection builders to
    ''' LocalDB with Windows authentication.
    ''' </summary>
    Private sql_type As String
    Private installation_type As String
    Private connection_string As String
    ''' <summary>
    ''' getConnection uses this server only when offline is True; getConnectionString never uses it.
    ''' </summary>
    Private Client_datasource_name As String

    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String,
                                                                         ByVal lpKeyName As String,
                                                                         ByVal lpDefault As String,
                                                                         ByVal lpReturnedString As StringBuilder,
                                                                         ByVal nSize As Integer,
                                                                         ByVal lpFileName As String) _
                                                                                                   As Integer
    Private Declare Unicode Function WritePrivateProfileString _
                          Lib "kernel32" Alias "WritePrivateProfileStringW" _
                          (ByVal lpApplicationName As String, _
                           ByVal lpKeyName As String, _
                           ByVal lpString As String, _
                           ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Creates and opens a connection in the ByRef con: an OleDbConnection for LocalDB, otherwise a
    ''' SqlConnection with a SQL login. Any exception is logged and returns False, including a null
    ''' sql_type when initializeConnectionObject has not run; con then keeps whatever object was
    ''' created.
    ''' </summary>
    Public Function getConnection(dbName As String, ByRef con As Object, Optional offline As Boolean = False, Optional ApplicationName As String = "") As Boolean
        Try
            Dim ds_name As String
            If offline Then
                ds_name = Client_datasource_name
            Else
                ds_name = sql_datasource_name
            End If
            con = Nothing
            If sql_type.ToLower = "localdb" Then
                con = New OleDbConnection
                ' The LocalDB branch ignores ds_name, the credentials and ApplicationName, so
                ' offline has no effect here.
                con.connectionString = "Provider=SQLNCLI11;Data Source=(localdb)\mygft;Initial Catalog=" & dbName & ";Integrated Security=SSPI"
            Else
                con = New SqlConnection
                If ApplicationName = "" Then
                    con.connectionstring = "User id=" & sql_username & ";password=" & sql_password & ";Initial Catalog=" & dbName & ";data source=" & ds_name & ""
                Else
                    con.connectionstring = "User id=" & sql_username & ";password=" & sql_password & ";Initial Catalog=" & dbName & ";data source=" & ds_name & ";Application Name=" & ApplicationName & ""
                End If
            End If

            If con IsNot Nothing Then
                con.open()
            End If
            getConnection = True
            Exit Function
        Catch ex As Exception
            Call WriteErrorLog(ex.Message, True, "common_connection", "getConnection", True)
            getConnection = False
        End Try
    End Function
    ''' <summary>
    ''' Builds a string without connecting. VB.NET gives a SqlClient string with no Provider, and VB
    ''' gives an OLE DB string. env is trimmed and uppercased first, so vb.net also matches.
    ''' </summary>
    Public Function getConnectionString(ByVal DB_name As String, Optional ByVal env As String = "VB") As String
        Try
            If Trim(UCase(env)) = "VB.NET" Then
                getConnectionString = "User ID=" & sql_username & "; Password=" & sql_password & ";Initial Catalog=" & DB_name & ";Data Source=" & sql_datasource_name & ""
            ElseIf Trim(UCase(env)) = "VB" Then
                ' Unlike getConnection, this comparison is case-sensitive, so only the lowercase
                ' value selects LocalDB here.
                If sql_type = "localdb" Then
                    getConnectionString = "Provider=SQLNCLI11;Data Source=(localdb)\mygft;Integrated Security=SSPI;Initial Catalog=" & DB_name
                Else
                    getConnectionString = "Provider=sqloledb.1;Persist Security Info=true; User id=" & sql_username & ";password=" & sql_password & ";Initial Catalog=" & DB_name & ";data source=" & sql_datasource_name & ""
                End If
            Else
                ' Any other env returns this message text as the result, so callers must test for
                ' it.
                getConnectionString = "environment variable is not valid"
            End If
            Exit Function
        Catch ex As Exception
            MsgBox(ex.Message)
            getConnectionString = ""
        End Try
    End Function
    ''' <summary>
    ''' An empty pname uses the executable's folder. Each recognised pname reads a folder path from
    ''' a value under an HKCU Software key. An unrecognised pname or a missing key leaves iniPath
    ''' unchanged, so on a first call File.Exists fails and the function returns False.
    ''' </summary>
    Public Function initializeConnectionObject(Optional ByVal pname As String = "") As Boolean
        Dim regkey As Microsoft.Win32.RegistryKey
        Dim companyName As String

        ' The first two registry branches use the assembly's CompanyName attribute when either
        ' program flag is set; the NT and DE branches always open a fixed key.
        If modApplicationPropertyInit_dotNet.objAP.isMarketingPartner Or modApplicationPropertyInit_dotNet.objAP.IsDealerShipProgram Then
            companyName = Trim(FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).CompanyName)
        Else
            companyName = "Evvevo"
        End If
        If pname = "" Then
            iniPath = My.Application.Info.DirectoryPath & "\localdata.ini"
            TracLogPath = My.Application.Info.DirectoryPath & "\Traclog.txt"
            ApplicationPath = My.Application.Info.DirectoryPath
        ElseIf Trim(UCase(pname)) = "RPOS7" Then
            regkey = Registry.CurrentUser.OpenSubKey("Software\" & companyName & "", True)
            If Not regkey Is Nothing Then
                iniPath = regkey.GetValue("RPOS7PATH") & "\localdata.ini"
                TracLogPath = regkey.GetValue("RPOS7PATH") & "\Traclog.txt"
                ApplicationPath = regkey.GetValue("RPOS7PATH")
            End If
        ElseIf ((Trim(UCase(pname)) = "RPOS6") Or (Trim(UCase(pname)) = "RPOS6.5") Or (Trim(UCase(pname)) = "RPOS")) Then
            regkey = Registry.CurrentUser.OpenSubKey("Software\" & companyName & "", True)
            If Not regkey Is Nothing Then
                iniPath = regkey.GetValue("RPOSPATH") & "\localdata.ini"
                TracLogPath = regkey.GetValue("RPOSPATH") & "\Traclog.txt"
                ApplicationPath = regkey.GetValue("RPOSPATH")
            End If
        ElseIf Trim(UCase(pname)) = "NT" Then
            regkey = Registry.CurrentUser.OpenSubKey("Software\Evvevo", True)
            If Not regkey Is Nothing Then
                iniPath = regkey.GetValue("NTPATH") & "\localdata.ini"
                TracLogPath = regkey.GetValue("NTPATH") & "\Traclog.txt"
                ApplicationPath = regkey.GetValue("NTPATH")
            End If
        ElseIf Trim(UCase(pname)) = "DE" Or Trim(UCase(pname)) = "DE6" Then
            regkey = Registry.CurrentUser.OpenSubKey("Software\Evvevo", True)
            If Not regkey Is Nothing Then
                iniPath = regkey.GetValue("DEPATH") & "\localdata.ini"
                TracLogPath = regkey.GetValue("DEPATH") & "\Traclog.txt"
                ApplicationPath = regkey.GetValue("DEPATH")
            End If

        End If
        ' regkey is still Nothing when pname is empty or unrecognised, so Close runs only after a
        ' registry lookup.
        If Not regkey Is Nothing Then regkey.Close()
        If System.IO.File.Exists(iniPath) Then
            ' When dsenabled is 1, the credentials come from the ds_ keys and are decoded by the
            ' COM object in getBlowFishValue; otherwise fndecript decodes them with its default
            ' key.
            If readIniValue(iniPath, "LOCAL", "dsenabled") = "1" Then
                getBlowFishValue("D", "testttt")
                sql_username = getBlowFishValue("D", readIniValue(iniPath, "LOCAL", "ds_username"))
                sql_password = getBlowFishValue("D", readIniValue(iniPath, "LOCAL", "ds_password"))
            Else

                sql_username = fndecript(readIniValue(iniPath, "LOCAL", "username"))
                ' readIniValue maps the key password to pwassword, so this reads the pwassword
                ' entry.
                sql_password = fndecript(readIniValue(iniPath, "LOCAL", "password"))
            End If
            ' These four settings are always fndecript-encoded, whatever dsenabled says; a missing
            ' entry reads as empty and decodes to empty.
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
    ''' <summary>
    ''' Returns the raw, undecoded value from the ini file chosen by initializeConnectionObject, or
    ''' Nothing after a message box on error.
    ''' </summary>
    Public Function getLocalData(ByVal key As String, Optional section As String = "LOCAL")
        Try
            getLocalData = readIniValue(iniPath, section, key)
        Catch ex As Exception
            MsgBox(ex.Message)
            getLocalData = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The empty default makes a missing file, section or key return an empty string. Filling the
    ''' builder with 255 spaces sets Capacity to 255, so the API may write up to 254 characters plus
    ''' a terminator. The result is then cut to that size and trimmed.
    ''' </summary>
    Public Function readIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String) As String
        Dim sb As StringBuilder = New StringBuilder(255) ' one block: Mono copies the value back into the last block only
        sb.Append(Space(255))
        Dim bufferSize As Integer = sb.Capacity()
        If key.ToUpper = "PASSWORD" Then
            key = "pwassword"
        End If
        GetPrivateProfileString(section, key, "", sb, bufferSize, iniPath)
        Return Trim(Left$(sb.ToString, bufferSize))
    End Function
    ''' <summary>
    ''' Writes value unencoded to the given path; the profile API creates the file or section if it
    ''' is missing.
    ''' </summary>
    Public Function writeIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String, ByVal value As String) As String
        WritePrivateProfileString(section, key, value, iniPath)
    End Function
    Public Function setLocalData(key As String, value As String, Optional section As String = "LOCAL") As Boolean
        ' A nonzero API result converts to True and zero to False. This uses the module iniPath,
        ' so initializeConnectionObject must run first.
        Return WritePrivateProfileString(section, key, value, iniPath)
    End Function
    ''' <summary>
    ''' Replaces the online server for later getConnection and getConnectionString calls;
    ''' Client_datasource_name is untouched.
    ''' </summary>
    Public Sub OverrideDatasourceName(ByVal insname As String)
        sql_datasource_name = insname
    End Sub
    ''' <summary>
    ''' Creates the licence COM object by ProgID on each call and calls it late-bound: E encrypts
    ''' and D decrypts. Any other encType returns Nothing, and so does a failure such as an
    ''' unregistered class, which is also logged.
    ''' </summary>
    Public Function getBlowFishValue(ByVal encType As String, ByVal encStr As String) As String
        Try
            Dim objLic
            objLic = Nothing
            objLic = CreateObject("Ray_SubscribSOLBENIA.clsLicence")

            If encType = "E" Then
                getBlowFishValue = objLic.EncryptStrToBlowFish(encStr)
            ElseIf encType = "D" Then
                getBlowFishValue = objLic.DecryptBlowFishToString(encStr)
            End If
            objLic = Nothing
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmSetupWizard", "getBlowFishValue")
        End Try
    End Function
End Module

' Exposes database, configuration and licensing helpers to callers through a single object. The
' constructor stores the product name, runs the two init routines, reads DBNAME from local data
' and builds a shared connection for it. It then picks the base, trace and audit database names
' for that product. The query methods ignore that shared connection and open a new classConnection
' for whichever database the caller names on each call. CallAddOnForUserMapping copies a JSON
' request onto a late-bound licensing object and returns that object's result.
Imports Newtonsoft.Json.Linq

Public Class ConnectedBankingDataLayer
    ''' <summary>
    ''' Built once in the constructor for maindbname; the query methods declare a local objCn that
    ''' hides this field.
    ''' </summary>
    Dim objCn As classConnection
    Public AccountsDLL As Object = Nothing

    Dim maindbname As String 'dbname
    Private prdname As String
    Dim LogPath As String

    Public Property baseDbName As String
    Public Property TracDbName As String
    Public Property AudDbName As String
    ''' <summary>
    ''' Both init calls run before DBNAME is read and the connection is built. The product name
    ''' picks the database set: "RPOS6" gives medishopdb, RPOSTracDB and rposauditdb, and any name
    ''' other than RPOS7 or RPOS6, such as "RPOS5", falls to the RayMedi set.
    ''' </summary>
    Public Sub New(ByVal pname As String, Optional isClientOffline As Boolean = False)
        Try
            prdname = pname
            InitApplicationPrep(prdname)

            Call initializeConnectionObject(prdname)
            maindbname = getLocalData("DBNAME", "LOCAL")

            objCn = New classConnection(maindbname, isClientOffline)
            If prdname = "RPOS7" Then
                Me.baseDbName = "RPOS7"
                Me.TracDbName = "RPOS7TracDB"
                Me.AudDbName = "MedAudDBRPOS7"
            ElseIf prdname = "RPOS6" Then
                Me.baseDbName = "medishopdb"
                Me.TracDbName = "RPOSTracDB"
                Me.AudDbName = "rposauditdb"
            Else
                Me.baseDbName = "RayMedi"
                Me.TracDbName = "DETRACDB"
                Me.AudDbName = "MedAudDBDE"
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "dashBoardDataLayer", "CreateAccObject", True)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Opens a fresh connection for dbname, so the caller chooses the database, for example
    ''' TracDbName, and the 30 passed here is handed to GetValueFromTbl.
    ''' </summary>
    Function getValueFromTbl(qry As String, dbname As String, Optional isClientOffline As Boolean = False) As String
        Dim objCn As New classConnection(dbname, isClientOffline)
        Return CStr(objCn.GetValueFromTbl(qry, True, Nothing, 30))
    End Function
    Function getTracLogPath() As String
        Return TracLogPath
    End Function

    Function getApplicationPath() As String
        Return ApplicationPath
    End Function
    Function getSqlUserName() As String
        Return sql_username
    End Function
    Function getSqlPassword() As String
        Return sql_password
    End Function

    Function getSqlDataSource() As String
        Return sql_datasource_name
    End Function
    ''' <summary>
    ''' Uses the same pattern of one new connection per call for the named database; nothing here
    ''' returns a result to the caller.
    ''' </summary>
    Sub executeStatements(qry As String, dbname As String, Optional isClientOffline As Boolean = False)
        Dim objCn As New classConnection(dbname, isClientOffline)
        objCn.ExecuteQryUHE(qry, True)
    End Sub
    Function getDataSet(qry As String, dbname As String, Optional isClientOffline As Boolean = False) As DataSet
        Dim objCn As New classConnection(dbname, isClientOffline)
        Return objCn.GetDataSet(qry)
    End Function
    Function getDataTable(qry As String, dbname As String, Optional isClientOffline As Boolean = False) As DataTable
        Dim objCn As New classConnection(dbname, isClientOffline)
        Return objCn.GetDataTable(qry, Nothing)
    End Function
    ''' <summary>
    ''' The "D" mode flag makes getBlowFishValue decrypt.
    ''' </summary>
    Function GetBlowfishDecryptedValue(strToDecrypt As String) As String
        Return getBlowFishValue("D", strToDecrypt)
    End Function

    Function GetServerPath() As String
        Return CStr(getLocalData("GFTSERVER", "LOCAL"))
    End Function
    Function GetLocalDataValue(strKey As Object) As String
        Return CStr(getLocalData(strKey, "LOCAL"))
    End Function

    ''' <summary>
    ''' Returns the MD5 digest as a hex string; this is a one-way hash and cannot be reversed.
    ''' </summary>
    Function GetEncryptedIdentityValue(strIdentity As String) As String
        Return New MD5().DigestStrToHexStr(strIdentity)
    End Function
    Function ReadIniValueFromPath(iniPath As String, section As String, key As String) As String
        Return readIniValue(iniPath, section, key)
    End Function
    Function FnDeCryptImpl(strValue As String) As String
        Return CStr(ModEncrypt.fndecript(strValue, "YOUR_DECRYPTION_KEY"))
    End Function

    ''' <summary>
    ''' JObject.Parse throws on malformed JSON. A missing key makes SelectToken return Nothing,
    ''' which is then assigned unchanged. The productcode value feeds both pProdCode and pSkuCode,
    ''' and sqlpassword feeds both psqlPassword and pSqlPwd.
    ''' </summary>
    Function CallAddOnForUserMapping(strInputJson As String) As Boolean
        Dim ResponseStatus As Boolean
        Dim m_ResultObject As Object = Nothing
        Dim obj As JObject
        obj = JObject.Parse(strInputJson)
        m_ResultObject = CreateObject("Ray_SubscribGFT.clsLicence")
        m_ResultObject.pSAMserverPath = getLocalData("GFTSERVER", "LOCAL")
        m_ResultObject.pStoreServerPath = getLocalData("GFTSTORESERVER", "LOCAL")
        m_ResultObject.PVersion = obj.SelectToken("version")
        ' Spaces are stripped from the order number, so "ORD 12 3" becomes "ORD123".
        m_ResultObject.POrderNo = Replace(CStr(obj.SelectToken("orderno")), " ", "")
        m_ResultObject.pFamilyCode = obj.SelectToken("pfcode")
        m_ResultObject.pProductGroup = obj.SelectToken("prodgroup")
        m_ResultObject.pProdCode = obj.SelectToken("productcode")
        m_ResultObject.pSkuCode = obj.SelectToken("productcode")
        m_ResultObject.pApplicationPath = obj.SelectToken("apppath")
        m_ResultObject.pCheckSkewOnACTivation = obj.SelectToken("vaildateskewcode")
        m_ResultObject.pCustomerID = obj.SelectToken("custid")
        m_ResultObject.pProductName = obj.SelectToken("productname")
        m_ResultObject.pShopName = obj.SelectToken("shopname")
        m_ResultObject.pASAsts = obj.SelectToken("asasts")
        m_ResultObject.pVertical = obj.SelectToken("verticalid")
        m_ResultObject.pSQLUserName = obj.SelectToken("sqlusername")
        m_ResultObject.psqlPassword = obj.SelectToken("sqlpassword")
        m_ResultObject.pUKeyType = "2"
        m_ResultObject.pSqlInstance = obj.SelectToken("datasourcename")
        m_ResultObject.pSqlPwd = obj.SelectToken("sqlpassword")
        m_ResultObject.pdataBaseName = obj.SelectToken("licdbname")
        ' Unlike the other fields, which are copied as they arrive, the subscription licence is
        ' decrypted before it is assigned.
        m_ResultObject.pProductLicSts = ModEncrypt.fndecript(CStr(obj.SelectToken("subscriptionlic")), "")
        m_ResultObject.pAddonSkewCode_Provision = obj.SelectToken("addonskucode")
        m_ResultObject.pSilentCall = False
        ' The late-bound result is turned into a strict Boolean: any value the If treats as true
        ' returns True, and anything else returns False.
        If m_ResultObject.InvokeSubscrib("AddonProvisionWithUserMapping") Then
            ResponseStatus = True
        Else
            ResponseStatus = False
        End If
        Return ResponseStatus
    End Function


End Class

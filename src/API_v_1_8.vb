Imports HelpersAutoprov.XLicense
Imports System.Xml
Imports System.Web
Imports AutoprovLibs.v2
Imports System.Text
Imports HelpersObnorelPublic
Imports AutoprovConsts

Friend Class API_v_1_8

    ''' <summary>
    ''' Scans "name=value" pieces and returns the value of the last piece whose lowercased name
    ''' equals the enum member's name, or "" if none matches. Example: {"aid=K1", "LICID=P9"} with
    ''' licid gives "P9", because the name is lowercased first. Pieces that are empty or have no "="
    ''' are skipped. "aid=a=b" splits into three parts, and only "a" is returned.
    ''' </summary>
    Private Shared Function GetQsParamValue(strParams As String(), qsParam As qsParamName) As String
        Dim ReturnValue As String = ""

        For Each param In strParams
            If param > "" AndAlso param.IndexOf("=") > -1 Then
                Dim strVal = Split(param, "=")
                ' Every enum name is lowercase, so lowercasing the incoming name makes the match
                ' case-insensitive.
                If strVal.Length > 1 AndAlso strVal(0).ToLower = System.Enum.GetName(GetType(qsParamName), qsParam) Then
                    ReturnValue = strVal(1)
                End If
            End If
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' The member names are the parameter names GetQsParamValue matches, so renaming a member
    ''' changes which key it accepts.
    ''' </summary>
    Private Enum qsParamName
        aid
        licid
        computerid
        lcid
        tagstr
        vid
        winusr
        localip
        user
    End Enum

    ''' <summary>
    ''' Returns True only when the client's REMOTE_ADDR matches an address listed in the IP
    ''' restrictions of the key's scheme. On every False path it has already written an XML error
    ''' (701, 705 or 505), so callers must only exit and write nothing more.
    ''' </summary>
    Private Shared Function IsAllowedToUseThisService(ByVal licenseKey As String) As Boolean
        Dim bIsAllowedToUseThisService As Boolean = False
        Dim oHttpRequest As HttpRequest = HttpContext.Current.Request
        Dim strClientIP As String = oHttpRequest.ServerVariables("REMOTE_ADDR")

        If licenseKey = "" Then
            Dim error_Code As Integer = 701, strDescriptionAppend As String
            strDescriptionAppend = "Empty license key"
            XmlResponseError(error_Code, strDescriptionAppend)
            Return False
        End If

        Dim oJugglerKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
        Dim NKL_C = New AutoprovLibs.v1.KeysLicense.Autoprovisioning

        oJugglerKey = NKL_C.GetJugglerKey(licenseKey, "", "", "")
        ' An empty LicenseKey on the returned object is what marks the key as unknown.
        If oJugglerKey.LicenseKey = "" Then
            Dim error_Code As Integer = 705, strDescriptionAppend As String
            strDescriptionAppend = "License key not found"
            XmlResponseError(error_Code, strDescriptionAppend)
            Return False
        End If

        Dim colIPRestrictionsItems As List(Of Structures.DB.ninja_keys_license_API_IP_restrictions)
        ' Restrictions are looked up by the key's SchemeGUID, so every key of one scheme shares
        ' the same address list.
        colIPRestrictionsItems = Queries.Licensing.Get_API_IP_Restrictions(False, oJugglerKey.SchemeGUID)

        For Each ip As Structures.DB.ninja_keys_license_API_IP_restrictions In colIPRestrictionsItems
            For Each ipIpaddress As String In ip.IPs
                If Not IsNumeric(Replace(ipIpaddress, ".", "")) Then
                    Dim hostAddresses As Net.IPAddress() = Net.Dns.GetHostAddresses(ipIpaddress)
                    For Each ipadress In hostAddresses
                        If ipadress.ToString = strClientIP Then
                            bIsAllowedToUseThisService = True
                            ' This leaves only the loop over resolved addresses; the outer loops
                            ' keep running, but the flag stays True.
                            Exit For
                        End If
                    Next
                Else
                    If ipIpaddress = strClientIP Then
                        bIsAllowedToUseThisService = True
                        ' This leaves only the loop over this entry's IPs; later restriction
                        ' entries are still scanned.
                        Exit For
                    End If
                End If
            Next
        Next
        ' With no restriction entries at all, the flag stays False and the caller is refused with
        ' 505.
        If Not bIsAllowedToUseThisService Then
            Dim error_Code As Integer = 505, strDescriptionAppend As String
            strDescriptionAppend = $"Not allowed to use this service. IP ""{strClientIP}"" not authorized!"
            XmlResponseError(error_Code, strDescriptionAppend)
        End If
        Return bIsAllowedToUseThisService
    End Function

    ''' <summary>
    ''' Writes the common error document: an Errors node holding a timestamp, the request type, the
    ''' code and the text.
    ''' </summary>
    Private Shared Sub XmlResponseError(errorCode As Integer, errorString As String)
        '<NinjaAutoprov>
        'Errors />
        '</NinjaAutoprov>

        Dim sCommand As String = "", oHttpRequest As HttpRequest = HttpContext.Current.Request

        ' The request type is the value of the first query-string parameter, whatever its name.
        ' For "?cmd=list&aid=X" it is "list"; with no query string it stays "".
        If oHttpRequest.QueryString.Count > 0 Then
            sCommand = oHttpRequest.QueryString(0)
        End If

        Dim xmlResponse As XmlDocument, xNodeErrors As XmlNode

        xmlResponse = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")

        ' Every builder in this class appends under ChildNodes(1) of the document XmlInitXmlDoc
        ' returns, so all responses share that element as their parent.
        xNodeErrors = XML.XmlBuilder.XmlAppendNode(xmlResponse, xmlResponse.ChildNodes(1), "Errors", "")

        ' yyyyMMddHHmmss is local time as 14 digits with no separators.
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeErrors, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeErrors, "RequestType", sCommand)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeErrors, "ErrorCode", errorCode)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeErrors, "ErrorString", errorString)

        XML.XmlBuilder.XmlResponseToPage(xmlResponse, True)
    End Sub
    ''' <summary>
    ''' Requires aid and licid; oid is optional. sessionid is echoed inside the encrypted block and
    ''' also feeds both the key and the IV derivation.
    ''' </summary>
    Friend Shared Sub ResponseActivatePreparingLicense(licLicensing As LicLicensing)
        Dim oHttpRequest As HttpRequest = HttpContext.Current.Request
        Dim strSessionID = oHttpRequest.QueryString("sessionid")
        ' GetClearCode turns the transmitted aid into the clear key used by every later query and
        ' echoed in the response.
        Dim strLicenseKey As String = AutoprovLibs.v1.JugglerLicenser.GetClearCode(oHttpRequest.QueryString("aid"))
        Dim strLicPhoneID As String = oHttpRequest.QueryString("licid")
        Dim strOrderID As String = oHttpRequest.QueryString("oid")

        If Not IsAllowedToUseThisService(strLicenseKey) Then
            Exit Sub
        End If

        If strLicenseKey = "" Then
            XmlResponseError(701, "License key ""aid"" is empty")
            Exit Sub
        End If
        If strLicPhoneID = "" Then
            XmlResponseError(703, "Phone ID ""licid"" is empty")
            Exit Sub
        End If


        ' The result supplies the count, registration and status fields written below, plus the
        ' SchemeGUID that selects the brand parameters for encryption.
        Dim tmpCodes As Structures.API_Licensing.ResponseObjects.ActivatePreparingLicense = Queries2.NinjaLicensing.ActivatePreparingLicense(strLicenseKey, strLicPhoneID, strOrderID)

        Dim xmlResponse As XmlDocument, xNodeCodeInfos As XmlNode

        xmlResponse = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")

        xNodeCodeInfos = XML.XmlBuilder.XmlAppendNode(xmlResponse, xmlResponse.ChildNodes(1), "PreparingActivateLicense", "")
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "LicenseKey", strLicenseKey)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "LICID", strLicPhoneID)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "LicenseCount", tmpCodes.LicenseCount)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "RegisteredItems", tmpCodes.RegisteredItems)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "LicenseStatus", tmpCodes.LicenseStatus)
        ' The status is sent twice, as its number and as its LicenseStatus enum name; Enum.GetName
        ' gives Nothing for a value the enum does not define.
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "LicenseStatusStr", System.Enum.GetName(GetType(Enums.LicenseStatus), tmpCodes.LicenseStatus))
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "Registered", tmpCodes.Registered.ToString())


        ' These settings are never added to the document as plain XML; they only travel encrypted
        ' inside the Data node.
        Dim sb As New StringBuilder

        sb.Append("<TimeBomb value=""1899-12-31-T-00-00-00""/>")
        sb.AppendFormat("<SessionID value=""{0}""/>", strSessionID)
        ' ActivateLicense and IsDemoVersion are always opposite: Registered True gives 1 and 0,
        ' and False gives 0 and 1.
        sb.AppendFormat("<ActivateLicense value=""{0}""/>", IIf(tmpCodes.Registered, 1, 0))
        sb.AppendFormat("<IsDemoVersion value=""{0}""/>", IIf(tmpCodes.Registered, 0, 1))
        sb.AppendFormat("<ActivationID value=""{0}""/>", strLicenseKey)
        sb.AppendFormat("<CustomerNumber value=""{0}""/>", tmpCodes.CustomerNumber)
        ' The letters of the pattern are format fields and "-T-" is literal, so a 14:05:09
        ' creation time ends in "-T-14-05-09".
        sb.AppendFormat("<CreatedAt value=""{0:yyyy-MM-dd-T-HH-mm-ss}""/>", tmpCodes.LicenseDate)

        ' The scheme comes from the license result, not from a request parameter, so the brand
        ' parameters always belong to the license's own scheme.
        Dim Scheme As Structures.DB.Scheme = Queries.Scheme.GetScheme(tmpCodes.SchemeGUID, False, False)

        Dim arrAprParams = Queries.Params.GetParams(Scheme.GUID, "", AutoprovConsts.ParamsTypes.BrandParams)
        Dim oLibParams As New libParams(arrAprParams)
        Dim strPartnerID = libParams.GetParamValue(oLibParams.AprParams, "\Brand\PartnerID")
        Dim strMD5SALT = libParams.GetParamValue(oLibParams.AprParams, "\WebApp\ParamSalt")

        ' The key is the hex MD5 of PartnerID, session ID and ParamSalt concatenated, which is 32
        ' characters. A receiver needs all three values to rebuild the same key.
        Dim strKey As String = Crypt.MD5.MD5Hash(strPartnerID & strSessionID & strMD5SALT, Crypt.MD5.MD5Format.Hex)
        ' The IV is the first 16 hex characters of the session ID's MD5, so it changes with every
        ' session ID.
        Dim strIV As String = Crypt.MD5.MD5Hash(strSessionID, Crypt.MD5.MD5Format.Hex).Substring(0, 16)
        Dim AES As New Crypt.AES(strKey, strIV, 256, System.Security.Cryptography.CipherMode.CBC, Encoding.UTF8)
        Dim strEncryptedParamsData As String = AES.EncryptData(sb.ToString)

        ' Data is appended to the root itself, making it a sibling of PreparingActivateLicense
        ' rather than its child.
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xmlResponse.ChildNodes(1), "Data", strEncryptedParamsData)
        XML.XmlBuilder.XmlResponseToPage(xmlResponse, True)
    End Sub
    ''' <summary>
    ''' Activates the license and reports ActivateLicense's Boolean result as the text "True" or
    ''' "False".
    ''' </summary>
    Friend Shared Sub ResponseActivateLicense(licLicensing As LicLicensing)
        Dim oHttpRequest As HttpRequest = HttpContext.Current.Request
        Dim strLicenseKey As String = AutoprovLibs.v1.JugglerLicenser.GetClearCode(oHttpRequest.QueryString("aid"))

        If Not IsAllowedToUseThisService(strLicenseKey) Then
            Exit Sub
        End If

        If strLicenseKey = "" Then
            XmlResponseError(701, "License key ""aid"" is empty")
            Exit Sub
        End If

        Dim bIsActive As Boolean

        bIsActive = Queries2.NinjaLicensing.ActivateLicense(strLicenseKey)

        Dim xmlResponse As XmlDocument, xNodeCodeInfos As XmlNode

        xmlResponse = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        xNodeCodeInfos = XML.XmlBuilder.XmlAppendNode(xmlResponse, xmlResponse.ChildNodes(1), "ActivateLicense", "")
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "LicenseKey", strLicenseKey)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "ActivateLicense", bIsActive.ToString())
        XML.XmlBuilder.XmlResponseToPage(xmlResponse, True)
    End Sub
    ''' <summary>
    ''' Deactivates the license and reports the Boolean result under a DesactivateLicense element;
    ''' clients read that element name exactly as written.
    ''' </summary>
    Friend Shared Sub ResponseDeactivateLicense(licLicensing As LicLicensing)
        Dim oHttpRequest As HttpRequest = HttpContext.Current.Request
        Dim strLicenseKey As String = AutoprovLibs.v1.JugglerLicenser.GetClearCode(oHttpRequest.QueryString("aid"))

        If Not IsAllowedToUseThisService(strLicenseKey) Then
            Exit Sub
        End If

        If strLicenseKey = "" Then
            XmlResponseError(701, "License key ""aid"" is empty")
            Exit Sub
        End If

        Dim bIsDeactivate As Boolean

        bIsDeactivate = Queries2.NinjaLicensing.DeactivateLicense(strLicenseKey)

        Dim xmlResponse As XmlDocument, xNodeCodeInfos As XmlNode

        xmlResponse = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        xNodeCodeInfos = XML.XmlBuilder.XmlAppendNode(xmlResponse, xmlResponse.ChildNodes(1), "DesactivateLicense", "")
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "LicenseKey", strLicenseKey)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "DeactivateLicense", bIsDeactivate.ToString())
        XML.XmlBuilder.XmlResponseToPage(xmlResponse, True)
    End Sub
    ''' <summary>
    ''' Unregisters all phones of the key in one call through UnregisterPhones and reports the
    ''' Boolean outcome.
    ''' </summary>
    Friend Shared Sub ResponseUnregisterLicense(licLicensing As LicLicensing)
        Dim oHttpRequest As HttpRequest = HttpContext.Current.Request
        Dim strLicenseKey As String = AutoprovLibs.v1.JugglerLicenser.GetClearCode(oHttpRequest.QueryString("aid"))

        If Not IsAllowedToUseThisService(strLicenseKey) Then
            Exit Sub
        End If

        If strLicenseKey = "" Then
            XmlResponseError(701, "License key ""aid"" is empty")
            Exit Sub
        End If

        Dim bIsUnregisterLicense As Boolean

        bIsUnregisterLicense = Queries2.NinjaLicensing.UnregisterPhones(strLicenseKey)

        Dim xmlResponse As XmlDocument, xNodeCodeInfos As XmlNode

        xmlResponse = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        xNodeCodeInfos = XML.XmlBuilder.XmlAppendNode(xmlResponse, xmlResponse.ChildNodes(1), "UnregisterLicense", "")
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "LicenseKey", strLicenseKey)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "UnregisterPhones", bIsUnregisterLicense.ToString())
        XML.XmlBuilder.XmlResponseToPage(xmlResponse, True)
    End Sub
    ''' <summary>
    ''' Unregisters one phone, either from plain aid/licid parameters or from an encrypted "str"
    ''' parameter decrypted with sessionid. A success is written to the license log.
    ''' </summary>
    Friend Shared Sub ResponseUnregisterPhoneID(licLicensing As LicLicensing)
        Dim oHttpRequest As HttpRequest = HttpContext.Current.Request
        Dim strData = oHttpRequest.QueryString("str"), strSessionID = oHttpRequest.QueryString("sessionid")
        Dim strAid = oHttpRequest.QueryString("aid")
        Dim strLicid = oHttpRequest.QueryString("licid")
        Dim strComputerid As String = ""

        ' The check runs on the raw aid before any GetClearCode. In encrypted mode the plain aid
        ' must still be present here, because an empty value fails with 701 before decryption.
        If Not IsAllowedToUseThisService(strAid) Then
            Exit Sub
        End If

        ' Encrypted mode needs both str and sessionid to be non-empty; otherwise the plain aid and
        ' licid must both be given.
        If strData > "" And strSessionID > "" Then
            ' Query-string decoding turns "+" into a space, so spaces are turned back before
            ' decrypting.
            strData = Replace(strData, " ", "+")
            Dim strDecryptedData As String = HelpersAutoprov.HelpersNinjaTools.DecryptString(strData, strSessionID)

            ' The decrypted text is ";"-separated name=value pairs, such as "aid=X;licid=Y", and
            ' those values replace the plain parameters.
            Dim strDecryptedParams = Split(strDecryptedData, ";")
            strAid = GetQsParamValue(strDecryptedParams, qsParamName.aid)
            strLicid = GetQsParamValue(strDecryptedParams, qsParamName.licid)
            ' strComputerid is passed along with the licid here; in plain mode it stays "" when
            ' UnregisterPhone is called.
            HelpersAutoprov.LICID.ParseLICID(strLicid, strComputerid)

            ' The decrypted aid gets its own access check with the clear key, since it may differ
            ' from the plain aid checked above.
            If Not IsAllowedToUseThisService(AutoprovLibs.v1.JugglerLicenser.GetClearCode(strAid)) Then
                Exit Sub
            End If

        Else
            If strAid = "" Then
                XmlResponseError(701, "License key ""aid"" is empty")
                Exit Sub
            End If
            If strLicid = "" Then
                XmlResponseError(703, "Phone ID ""licid"" is empty")
                Exit Sub
            End If
        End If
        ' Both modes reach this point with the transmitted form of aid, so it is cleared once here
        ' for the query, the log and the response.
        strAid = AutoprovLibs.v1.JugglerLicenser.GetClearCode(strAid)
        Dim bIsUnregisterPhone As Boolean

        bIsUnregisterPhone = Queries2.NinjaLicensing.UnregisterPhone(strAid, strLicid, strComputerid)

        ' Only a successful unregister is logged, with status good and reason
        ' ServerManualUnregisterPhone.
        If bIsUnregisterPhone = True Then
            Queries2.NinjaLicensing.AddLicenseLog(strAid, strLicid, "", HelpersAutoprov.Enums.PhoneStatus.good, HelpersAutoprov.Enums.RegUnregReason.ServerManualUnregisterPhone)
        End If

        Dim xmlResponse As XmlDocument, xNodeCodeInfos As XmlNode

        xmlResponse = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        ' This reuses the UnregisterLicense element name; the PhoneID and UnregisterPhone children
        ' are what tell it apart from the whole-license response.
        xNodeCodeInfos = XML.XmlBuilder.XmlAppendNode(xmlResponse, xmlResponse.ChildNodes(1), "UnregisterLicense", "")
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "LicenseKey", strAid)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "PhoneID", strLicid)
        XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeCodeInfos, "UnregisterPhone", bIsUnregisterPhone.ToString())
        XML.XmlBuilder.XmlResponseToPage(xmlResponse, True)
    End Sub
    ''' <summary>
    ''' Lists the license's phones: a LicensePhones element carrying key, active flag, counter and
    ''' date attributes, then one LicensePhone child per phone ID.
    ''' </summary>
    Friend Shared Sub ResponseLicensePhoneIdList(licLicensing As LicLicensing)
        Dim oHttpRequest As HttpRequest = HttpContext.Current.Request
        Dim strLicenseKey As String = AutoprovLibs.v1.JugglerLicenser.GetClearCode(oHttpRequest.QueryString("aid"))

        If Not IsAllowedToUseThisService(strLicenseKey) Then
            Exit Sub
        End If

        If strLicenseKey = "" Then
            XmlResponseError(701, "License key ""aid"" is empty")
            Exit Sub
        End If

        Dim oJugglerKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
        Dim NKL_C = New AutoprovLibs.v1.KeysLicense.Autoprovisioning

        ' The result is not checked for an empty LicenseKey here; IsAllowedToUseThisService has
        ' already refused unknown keys with 705.
        oJugglerKey = NKL_C.GetJugglerKey(strLicenseKey, "", "", "")

        '<LicensePhones LicenseKey="France" LicenseDate="2015-12-25" IsActive="Y" LicenseCounter="4">
        '    <LicensePhone PhoneID="adfsdkhadkfilewpi820i452tyu" PhoneStatus="registerOk" PhoneADName="admin"/>
        '</LicensePhones>

        Dim xmlResponse As XmlDocument = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov"), xNodeLicensePhones As XmlNode
        Dim lsAttributes As New List(Of XML.XmlBuilder.XmlNodeAttribute)

        lsAttributes.Add(New XML.XmlBuilder.XmlNodeAttribute("LicenseKey", strLicenseKey))
        lsAttributes.Add(New XML.XmlBuilder.XmlNodeAttribute("IsActive", oJugglerKey.IsActive))
        lsAttributes.Add(New XML.XmlBuilder.XmlNodeAttribute("LicenseCounter", oJugglerKey.LicenseCounter))
        lsAttributes.Add(New XML.XmlBuilder.XmlNodeAttribute("LicenseDate", oJugglerKey.LicenseDate))


        xNodeLicensePhones = XML.XmlBuilder.XmlAppendNode(xmlResponse, xmlResponse.ChildNodes(1), "LicensePhones", lsAttributes, "")

        Dim lsAttributes2 As List(Of XML.XmlBuilder.XmlNodeAttribute)
        For Each phoneID As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID In oJugglerKey.PhoneIDs
            lsAttributes2 = New List(Of XML.XmlBuilder.XmlNodeAttribute)
            lsAttributes2.Add(New XML.XmlBuilder.XmlNodeAttribute("PhoneID", phoneID.PhoneId))
            ' PhoneStatus is written as its enum name, not its number.
            lsAttributes2.Add(New XML.XmlBuilder.XmlNodeAttribute("PhoneStatus", System.Enum.GetName(GetType(HelpersAutoprov.Enums.PhoneStatus), phoneID.PhoneStatus)))
            lsAttributes2.Add(New XML.XmlBuilder.XmlNodeAttribute("PhoneIP", phoneID.LocalIP))
            ' The Windows user name is HTML-encoded before it becomes the PhoneADName attribute
            ' value.
            lsAttributes2.Add(New XML.XmlBuilder.XmlNodeAttribute("PhoneADName", Web.HttpUtility.HtmlEncode(phoneID.WinUser)))
            XML.XmlBuilder.XmlAppendNode(xmlResponse, xNodeLicensePhones, "LicensePhone", lsAttributes2, "")
        Next

        XML.XmlBuilder.XmlResponseToPage(xmlResponse, True)
    End Sub
End Class

' Drives services.aspx as served by `bash run.sh test` (APP_URL) and reads its database (APP_DB).
Public Class ServicesTests
    Private Shared Function Sql(query As String, ParamArray args As Object()) As Object
        ' Opens a fresh connection per call on the file the service uses. ExecuteScalar returns
        ' the first column of the first row, or Nothing when the statement returns no rows.
        Using conn As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("APP_DB")), cmd As New SqliteCommand(query, conn)
            conn.Open()
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' A licence of its own, with phones PH1.., on a scheme of its own whose callers are the given IPs.
    Private Shared Function NewLicence(count As Integer, active As String, Optional phones As Integer = 0, Optional ips As String = "127.0.0.1") As String
        ' The 32-character GUID serves as both licence key and scheme GUID, so tests never share
        ' rows.
        Dim key = Guid.NewGuid().ToString("N")
        ' The scheme gets its IP list plus the BrandParams PartnerID "P" and ParamSalt "S" that
        ' the settings test uses to build its key.
        Sql("INSERT INTO Scheme (GUID) VALUES (@p0); INSERT INTO ninja_keys_license_API_IP_restrictions VALUES (@p0, @p1);
             INSERT INTO Params VALUES (@p0, 'BrandParams', '\Brand\PartnerID', 'P'), (@p0, 'BrandParams', '\WebApp\ParamSalt', 'S');
             INSERT INTO ninja_keys_license (license_key, scheme_guid, license_count, is_active, license_date) VALUES (@p0, @p0, @p2, @p3, '2015-12-25')", key, ips, count, active)
        For i = 1 To phones
            ' Status 1 is registerOk, which the phone list test filters on.
            Sql("INSERT INTO ninja_keys_license_phones (license_key, phone_id, phone_status) VALUES (@p0, @p1, 1)", key, "PH" & i)
        Next
        Return key
    End Function

    Private Shared Function Phones(key As String, Optional phoneID As String = "%") As Long
        ' The default "%" counts every phone; an ID without wildcards matches exactly. COUNT comes
        ' back as Int64, hence Long.
        Return Sql("SELECT COUNT(*) FROM ninja_keys_license_phones WHERE license_key = @p0 AND phone_id LIKE @p1", key, phoneID)
    End Function

    Private Shared Function Ask(query As String) As XmlDocument
        Dim doc As New XmlDocument
        ' The request text starts right after "?request=", so request is the first query-string
        ' value, which LicLicensing dispatches on. Values are not escaped here.
        doc.LoadXml(New WebClient().DownloadString(Environment.GetEnvironmentVariable("APP_URL") & "?request=" & query))
        Return doc
    End Function

    Private Shared Function Md5Hex(text As String) As String
        Return BitConverter.ToString(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLower()
    End Function

    ' AES keyed as the service keys it: the key string's bytes, the IV the session ID's MD5 hex cut to 16.
    Private Shared Function Crypt(bytes As Byte(), key As String, sessionID As String, encrypt As Boolean) As Byte()
        Dim oAes = Aes.Create()
        oAes.Key = Encoding.UTF8.GetBytes(key)
        ' CBC mode and PKCS7 padding are the Aes.Create defaults, matching the service's AES in
        ' CBC mode.
        oAes.IV = Encoding.UTF8.GetBytes(Md5Hex(sessionID).Substring(0, 16))
        Return If(encrypt, oAes.CreateEncryptor(), oAes.CreateDecryptor()).TransformFinalBlock(bytes, 0, bytes.Length)
    End Function

    <Fact>
    Public Sub ActivatePreparingLicenseRegistersThePhoneAndSendsItsSettings()
        ' Two seats with PH1 holding one: NEW takes the second, so RegisteredItems reads 2 and NEW
        ' is stored.
        Dim key = NewLicence(2, "Y", phones:=1)
        Dim doc = Ask("ActivatePreparingLicense&aid=" & key & "&licid=NEW&oid=O1&sessionid=SESS")
        Assert.Equal({"2", "2", "1", "True"}, {"LicenseCount", "RegisteredItems", "LicenseStatus", "Registered"}.Select(Function(n) doc.SelectSingleNode("//" & n).InnerText))
        Assert.Equal(1L, Phones(key, "NEW"))
        ' The Data element decrypts with the MD5 hex of "PSESSS" as key, built from the scheme's
        ' "P", the session "SESS" and "S", with the IV still taken from "SESS".
        Dim data = Encoding.UTF8.GetString(Crypt(Convert.FromBase64String(doc.SelectSingleNode("//Data").InnerText), Md5Hex("PSESSS"), "SESS", False))
        Assert.Contains("<SessionID value=""SESS""/>", data)
        Assert.Contains("<ActivationID value=""" & key & """/>", data)
    End Sub

    ''' <summary>
    ''' A full licence refuses NEW, an inactive one refuses it despite a free seat, and PH1 keeps
    ''' the seat it holds.
    ''' </summary>
    <Theory, InlineData(1, "Y", "NEW", False), InlineData(2, "N", "NEW", False), InlineData(1, "Y", "PH1", True)>
    Public Sub ActivatePreparingLicenseNeedsAnActiveLicenceAndASeat(count As Integer, active As String, phoneID As String, registered As Boolean)
        Dim key = NewLicence(count, active, phones:=1)
        Assert.Equal(registered.ToString(), Ask("ActivatePreparingLicense&aid=" & key & "&licid=" & phoneID & "&sessionid=S").SelectSingleNode("//Registered").InnerText)
        Assert.Equal(If(registered, 1L, 0L), Phones(key, phoneID))
    End Sub

    <Theory, InlineData("ActivateLicense", "N", "Y"), InlineData("DeactivateLicense", "Y", "N")>
    Public Sub ActivateAndDeactivateSetTheActiveFlag(request As String, before As String, after As String)
        Dim key = NewLicence(1, before)
        Ask(request & "&aid=" & key)
        ' Checks the stored flag rather than the response.
        Assert.Equal(after, Sql("SELECT is_active FROM ninja_keys_license WHERE license_key = @p0", key))
    End Sub

    <Fact>
    Public Sub UnregisterLicenseRemovesEveryPhone()
        Dim key = NewLicence(2, "Y", phones:=2)
        Ask("UnregisterLicense&aid=" & key)
        Assert.Equal(0L, Phones(key))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub UnregisterPhoneIDRemovesThePhoneAndLogsIt(encrypted As Boolean)
        Dim key = NewLicence(2, "Y", phones:=2)
        Dim query = "&licid=PH1"
        If encrypted Then
            ' The encrypted form carries aid and licid inside str as ";"-separated pairs, keyed on
            ' the session ID alone. EscapeDataString keeps Base64's +, / and = intact in the URL.
            Dim str = Crypt(Encoding.UTF8.GetBytes("aid=" & key & ";licid=PH1"), Md5Hex("SESS"), "SESS", True)
            query = "&sessionid=SESS&str=" & Uri.EscapeDataString(Convert.ToBase64String(str))
        End If
        Ask("UnregisterPhoneID&aid=" & key & query)
        Assert.Equal({0L, 1L}, {Phones(key, "PH1"), Phones(key, "PH2")})
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM ninja_keys_license_log WHERE license_key = @p0 AND phone_id = 'PH1'", key))
    End Sub

    <Fact>
    Public Sub LicensePhoneIdListListsTheLicenceAndItsPhones()
        Dim key = NewLicence(3, "Y", phones:=2)
        Dim list = Ask("LicensePhoneIdList&aid=" & key).SelectSingleNode("//LicensePhones")
        ' IsActive comes back as the stored "Y" and the date as stored text.
        Assert.Equal({key, "Y", "3", "2015-12-25"}, {"LicenseKey", "IsActive", "LicenseCounter", "LicenseDate"}.Select(Function(a) list.Attributes(a).Value))
        Assert.Equal({"PH1", "PH2"}, list.SelectNodes("LicensePhone[@PhoneStatus='registerOk']/@PhoneID").Cast(Of XmlNode).Select(Function(a) a.Value))
    End Sub

    ' {0} stands for the test's own licence key.
    <Theory, InlineData("ActivateLicense&aid=", "127.0.0.1", "701"), InlineData("ActivateLicense&aid=unknown", "127.0.0.1", "705"),
        InlineData("ActivateLicense&aid={0}", "10.0.0.1", "505"), InlineData("ActivateLicense&aid={0}", "10.0.0.1;localhost", Nothing),
        InlineData("ActivatePreparingLicense&aid={0}&licid=", "127.0.0.1", "703")>
    Public Sub RequestsAnswerTheirErrors(query As String, ips As String, errorCode As String)
        Dim key = NewLicence(1, "N", ips:=ips)
        ' ?. yields Nothing when the answer has no ErrorCode, which the case with localhost in the
        ' list expects. An empty aid gives 701, an unknown one 705, an IP list without the caller
        ' 505, and an empty licid 703.
        Assert.Equal(errorCode, Ask(String.Format(query, key)).SelectSingleNode("//ErrorCode")?.InnerText)
    End Sub
End Class

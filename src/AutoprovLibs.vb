Namespace AutoprovLibs.v1
    Public Class JugglerLicenser
        ' The licence key as the database holds it: trimmed, without dashes.
        Public Shared Function GetClearCode(code As String) As String
            ' Example: " AB-CD-EF " becomes "ABCDEF". Dashes anywhere are removed, while Trim
            ' strips only leading and trailing spaces.
            Return Trim(code).Replace("-", "")
        End Function
    End Class
End Namespace

Namespace AutoprovLibs.v1.KeysLicense
    Public Class Autoprovisioning
        Public Class JugglerKey
            ''' <summary>
            ''' IsActive and LicenseDate keep the stored text unconverted, e.g. "Y" and
            ''' "2015-12-25".
            ''' </summary>
            Public LicenseKey As String = "", SchemeGUID As String, IsActive As String, LicenseDate As String
            Public LicenseCounter As Integer
            ''' <summary>
            ''' Each key creates this list empty, so a licence without phones gives an empty list
            ''' rather than Nothing.
            ''' </summary>
            Public PhoneIDs As New List(Of JugglerKeyPhoneID)

            Public Class JugglerKeyPhoneID
                Public PhoneId As String, LocalIP As String, WinUser As String
                Public PhoneStatus As HelpersAutoprov.Enums.PhoneStatus
            End Class
        End Class

        ' The licence and its phones; an unknown key gives an empty LicenseKey. The callers pass the filters empty; none is applied.
        Public Function GetJugglerKey(licenseKey As String, ParamArray filters As String()) As JugglerKey
            Dim oJugglerKey As New JugglerKey
            ' The key is bound as @p0. If several licence rows matched, each would replace the
            ' previous object, and the last would be returned.
            For Each r As DataRow In v2.SqliteDb.Query("SELECT license_key, scheme_guid, is_active, license_date, license_count FROM ninja_keys_license WHERE license_key = @p0", licenseKey).Rows
                oJugglerKey = New JugglerKey With {.LicenseKey = r(0), .SchemeGUID = r(1), .IsActive = r(2), .LicenseDate = r(3), .LicenseCounter = r(4)}
                For Each p As DataRow In v2.SqliteDb.Query("SELECT phone_id, phone_status, local_ip, win_user FROM ninja_keys_license_phones WHERE license_key = @p0", licenseKey).Rows
                    oJugglerKey.PhoneIDs.Add(New JugglerKey.JugglerKeyPhoneID With {.PhoneId = p(0), .PhoneStatus = p(1), .LocalIP = p(2), .WinUser = p(3)})
                Next
            Next
            Return oJugglerKey
        End Function
    End Class
End Namespace

Namespace AutoprovLibs.v2
    ' The SQLite file that web.config's "Database" setting names, relative to the application folder.
    Friend Class SqliteDb
        ''' <summary>
        ''' Opens a new connection on every call and returns the command with it still open. Query
        ''' and Execute close it through their Using blocks, so anything else that calls Command
        ''' must close cmd.Connection itself.
        ''' </summary>
        Private Shared Function Command(sql As String, args As Object()) As SqliteCommand
            ' If the setting is a rooted path, IO.Path.Combine returns it unchanged and ignores
            ' the application folder.
            Dim conn As New SqliteConnection("Data Source=" & IO.Path.Combine(HttpRuntime.AppDomainAppPath, Configuration.WebConfigurationManager.AppSettings("Database")))
            conn.Open()
            Dim cmd As New SqliteCommand(sql, conn)
            ' Arguments bind by position as @p0, @p1 and so on. SQL may use a name twice, as
            ' GetParams does with @p1.
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Return cmd
        End Function

        Friend Shared Function Query(sql As String, ParamArray args As Object()) As DataTable
            ' Listing conn in the Using closes the connection Command opened once the statement
            ' has run.
            Using cmd = Command(sql, args), conn = cmd.Connection
                Dim table As New DataTable
                ' Load reads every row into memory before disposal, so callers can iterate Rows
                ' after the connection is closed.
                table.Load(cmd.ExecuteReader())
                Return table
            End Using
        End Function

        Friend Shared Function Execute(sql As String, ParamArray args As Object()) As Integer
            Using cmd = Command(sql, args), conn = cmd.Connection
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Public Class libParams
        Public AprParams As Dictionary(Of String, String)

        Public Sub New(aprParams As Dictionary(Of String, String))
            Me.AprParams = aprParams
        End Sub

        Public Shared Function GetParamValue(aprParams As Dictionary(Of String, String), name As String) As String
            ' A missing name gives "", so callers cannot tell an absent parameter from one stored
            ' empty.
            Return If(aprParams.ContainsKey(name), aprParams(name), "")
        End Function
    End Class
End Namespace

Namespace AutoprovLibs.v2.Structures.DB
    Public Class Scheme
        Public GUID As String = ""
    End Class

    Public Class ninja_keys_license_API_IP_restrictions
        Public IPs As String()
    End Class
End Namespace

Namespace AutoprovLibs.v2.Structures.API_Licensing.ResponseObjects
    Public Class ActivatePreparingLicense
        Public LicenseCount As Integer, RegisteredItems As Integer, Registered As Boolean
        Public LicenseStatus As AutoprovConsts.Enums.LicenseStatus
        Public CustomerNumber As String, SchemeGUID As String, LicenseDate As Date
    End Class
End Namespace

Namespace AutoprovLibs.v2.Queries
    Public Class Licensing
        ' A row's IPs column holds addresses or host names separated by ";".
        Public Shared Function Get_API_IP_Restrictions(bAllSchemes As Boolean, schemeGUID As String) As List(Of Structures.DB.ninja_keys_license_API_IP_restrictions)
            Dim colItems As New List(Of Structures.DB.ninja_keys_license_API_IP_restrictions)
            ' @p0 short-circuits the filter. True is bound as 1, so every row of every scheme is
            ' returned. False leaves only rows whose scheme_guid equals schemeGUID.
            For Each r As DataRow In SqliteDb.Query("SELECT IPs FROM ninja_keys_license_API_IP_restrictions WHERE @p0 OR scheme_guid = @p1", bAllSchemes, schemeGUID).Rows
                colItems.Add(New Structures.DB.ninja_keys_license_API_IP_restrictions With {.IPs = Split(r(0), ";")})
            Next
            Return colItems
        End Function
    End Class

    Public Class Scheme
        ' The callers pass two False flags; none is applied.
        Public Shared Function GetScheme(schemeGUID As String, ParamArray flags As Boolean()) As Structures.DB.Scheme
            Dim oScheme As New Structures.DB.Scheme
            ' An unknown GUID leaves GUID as "", which callers can test for.
            For Each r As DataRow In SqliteDb.Query("SELECT GUID FROM Scheme WHERE GUID = @p0", schemeGUID).Rows
                oScheme.GUID = r(0)
            Next
            Return oScheme
        End Function
    End Class

    Public Class Params
        ' Name to value of the scheme's params of that type; an empty paramName takes them all.
        Public Shared Function GetParams(schemeGUID As String, paramName As String, paramsType As AutoprovConsts.ParamsTypes) As Dictionary(Of String, String)
            Dim arrParams As New Dictionary(Of String, String)
            For Each r As DataRow In SqliteDb.Query("SELECT name, value FROM Params WHERE scheme_guid = @p0 AND (@p1 = '' OR name = @p1) AND param_type = @p2", schemeGUID, paramName, paramsType.ToString()).Rows
                ' Indexer assignment, not Add, means a repeated name keeps the last row read
                ' instead of throwing.
                arrParams(r(0)) = r(1)
            Next
            Return arrParams
        End Function
    End Class
End Namespace

Namespace AutoprovLibs.v2.Queries2
    Public Class NinjaLicensing
        ' The phone gets or keeps a seat when the licence is active and it holds one already or one is free.
        Public Shared Function ActivatePreparingLicense(licenseKey As String, phoneID As String, orderID As String) As Structures.API_Licensing.ResponseObjects.ActivatePreparingLicense
            ' One query gives the licence columns plus two counts: r(5) is all phones on the key,
            ' and r(6) is how many of them have this phoneID. The key must exist, since Rows(0)
            ' throws when no row matches.
            Dim r = SqliteDb.Query("SELECT license_count, is_active, customer_number, license_date, scheme_guid, (SELECT COUNT(*) FROM ninja_keys_license_phones p WHERE p.license_key = l.license_key), (SELECT COUNT(*) FROM ninja_keys_license_phones p WHERE p.license_key = l.license_key AND phone_id = @p1) FROM ninja_keys_license l WHERE license_key = @p0", licenseKey, phoneID).Rows(0)
            ' Only the stored flag "Y" counts as active; "N" or any other value is Inactive.
            ' license_date must be text that CDate can parse.
            Dim oResponse As New Structures.API_Licensing.ResponseObjects.ActivatePreparingLicense With {
                .LicenseCount = r(0), .CustomerNumber = r(2), .LicenseDate = CDate(r(3)), .SchemeGUID = r(4), .RegisteredItems = r(5),
                .LicenseStatus = If(r(1) = "Y", AutoprovConsts.Enums.LicenseStatus.Active, AutoprovConsts.Enums.LicenseStatus.Inactive)}
            ' Example: with count 2, PH1 stored and an active licence, phone NEW gives r(6)=0 and
            ' 1 < 2, so it is Registered. With count 1 the same call gives 1 < 1, which is false.
            ' An already stored phone stays registered even when the licence is full.
            oResponse.Registered = oResponse.LicenseStatus = AutoprovConsts.Enums.LicenseStatus.Active AndAlso (r(6) > 0 OrElse oResponse.RegisteredItems < oResponse.LicenseCount)
            ' Only a phone not yet stored is inserted, so repeated activation of the same phone
            ' never adds a second row. RegisteredItems is raised to match the table after the
            ' insert, e.g. from 1 to 2.
            If oResponse.Registered AndAlso r(6) = 0 Then
                SqliteDb.Execute("INSERT INTO ninja_keys_license_phones (license_key, phone_id, order_id, phone_status) VALUES (@p0, @p1, @p2, @p3)", licenseKey, phoneID, orderID, CInt(HelpersAutoprov.Enums.PhoneStatus.registerOk))
                oResponse.RegisteredItems += 1
            End If
            Return oResponse
        End Function

        Public Shared Function ActivateLicense(licenseKey As String) As Boolean
            ' True whenever the key exists, because SQLite counts a matched row as changed even if
            ' it already held 'Y'.
            Return SqliteDb.Execute("UPDATE ninja_keys_license SET is_active = 'Y' WHERE license_key = @p0", licenseKey) > 0
        End Function

        Public Shared Function DeactivateLicense(licenseKey As String) As Boolean
            ' Stores 'N', which ActivatePreparingLicense treats as inactive. Returns False only
            ' for an unknown key.
            Return SqliteDb.Execute("UPDATE ninja_keys_license SET is_active = 'N' WHERE license_key = @p0", licenseKey) > 0
        End Function

        Public Shared Function UnregisterPhones(licenseKey As String) As Boolean
            ' Returns False when the key had no phones, even if the licence itself exists.
            Return SqliteDb.Execute("DELETE FROM ninja_keys_license_phones WHERE license_key = @p0", licenseKey) > 0
        End Function

        ' A phone is registered by its phone ID alone; the computer ID does not narrow it.
        Public Shared Function UnregisterPhone(licenseKey As String, phoneID As String, computerID As String) As Boolean
            ' Removes every row with this phone ID under the key, duplicates included. Returns
            ' False when none matched.
            Return SqliteDb.Execute("DELETE FROM ninja_keys_license_phones WHERE license_key = @p0 AND phone_id = @p1", licenseKey, phoneID) > 0
        End Function

        Public Shared Sub AddLicenseLog(licenseKey As String, phoneID As String, description As String, phoneStatus As HelpersAutoprov.Enums.PhoneStatus, reason As HelpersAutoprov.Enums.RegUnregReason)
            ' Both enums are stored as integers, e.g. registerOk as 1 and
            ' ServerManualUnregisterPhone as 0.
            SqliteDb.Execute("INSERT INTO ninja_keys_license_log (license_key, phone_id, description, phone_status, reason) VALUES (@p0, @p1, @p2, @p3, @p4)", licenseKey, phoneID, description, CInt(phoneStatus), CInt(reason))
        End Sub
    End Class
End Namespace

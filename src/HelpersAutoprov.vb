Namespace HelpersAutoprov.XLicense
    ' Created by services.aspx: hands the request named by the first query-string value to its API_v_1_8 sub.
    Public Class LicLicensing
        Public Sub ProcessRequest()
            Dim qs = HttpContext.Current.Request.QueryString
            Select Case If(qs.Count > 0, qs(0), "")
                Case "ActivatePreparingLicense" : API_v_1_8.ResponseActivatePreparingLicense(Me)
                Case "ActivateLicense" : API_v_1_8.ResponseActivateLicense(Me)
                Case "DeactivateLicense" : API_v_1_8.ResponseDeactivateLicense(Me)
                Case "UnregisterLicense" : API_v_1_8.ResponseUnregisterLicense(Me)
                Case "UnregisterPhoneID" : API_v_1_8.ResponseUnregisterPhoneID(Me)
                Case "LicensePhoneIdList" : API_v_1_8.ResponseLicensePhoneIdList(Me)
            End Select
        End Sub
    End Class
End Namespace

Namespace HelpersAutoprov
    Public Class HelpersNinjaTools
        ' Counterpart of Crypt.AES: key is the session ID's MD5 hex, IV its first 16 characters.
        Public Shared Function DecryptString(data As String, sessionID As String) As String
            Dim strKey = Crypt.MD5.MD5Hash(sessionID, Crypt.MD5.MD5Format.Hex)
            Return New Crypt.AES(strKey, strKey.Substring(0, 16), 256, System.Security.Cryptography.CipherMode.CBC, Encoding.UTF8).DecryptData(data)
        End Function
    End Class

    Public Class LICID
        ' A LICID may carry the computer ID after a "|": "phoneid|computerid".
        Public Shared Sub ParseLICID(ByRef licid As String, ByRef computerID As String)
            Dim parts = Split(licid, "|")
            licid = parts(0)
            If parts.Length > 1 Then computerID = parts(1)
        End Sub
    End Class
End Namespace

Namespace HelpersAutoprov.Enums
    Public Enum PhoneStatus
        good
        registerOk
    End Enum

    Public Enum RegUnregReason
        ServerManualUnregisterPhone
    End Enum
End Namespace

Partial Class services
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Every request, whatever its method, goes to a new LicLicensing dispatcher.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Call New HelpersAutoprov.XLicense.LicLicensing().ProcessRequest()
    End Sub
End Class

''' <summary>
''' Builds the demo APR licence as UTF-8 XML bytes from the brand, scheme, customer, licence key,
''' provisioning URL and scheme parameters. Also builds the SoftphoneAPI XML fragment embedded in
''' JSON responses and writes objects as JSON to the current response. GenarateDemoAPR reports
''' through its ByRef arguments, so callers check error_msg before using JugglerLic.
''' </summary>
Public Module HelpersLicensing_2015
    Enum SoftphoneApiResponses
        RestoredLicence
        UnregisteredPhone
    End Enum

    Sub GenarateDemoAPR(PhysicalApplicationPath As String, CustomerNumber As String, LicenseKey As String, BrandID As Enums.BrandOptions, SchemeGUID As String, autoprovURL As String, schemeParams As HelpersAutoprov.Scheme, ByRef JugglerLic As Byte(), ByRef error_msg As String)
        ' An empty scheme means its GUID matched nothing; JugglerLic is then left unchanged.
        If schemeParams.Count = 0 Then
            error_msg = "Unknown scheme: " & SchemeGUID
            Return
        End If
        JugglerLic = Text.Encoding.UTF8.GetBytes(<APR Brand=<%= BrandID %> Scheme=<%= SchemeGUID %> CustomerNumber=<%= CustomerNumber %> LicenseKey=<%= LicenseKey %> autoprovURL=<%= autoprovURL %>>
            <%= From p In schemeParams Select <param name=<%= p.Key %> value=<%= p.Value %>/> %></APR>.ToString)
    End Sub

    Function BuildXmlSoftphoneApi(SessionID As String, response As SoftphoneApiResponses, DemoLicense As Boolean, ReloadLicense As Boolean) As String
        Return <SoftphoneAPI SessionID=<%= SessionID %> Response=<%= response %> DemoLicense=<%= DemoLicense %> ReloadLicense=<%= ReloadLicense %>/>.ToString
    End Function
End Module

Namespace HelpersObnorelPublic
    Public Module json
        Sub ResponseJSonObject(obj As Object)
            Web.HttpContext.Current.Response.ContentType = "application/json"
            Web.HttpContext.Current.Response.Write(New Web.Script.Serialization.JavaScriptSerializer().Serialize(obj))
        End Sub
    End Module
End Namespace

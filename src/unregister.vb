Imports System.Web

Imports System.Web.Script.Serialization
Imports System.Web.Script


Imports HelpersAutoprov
Imports AutoprovLibs

Imports HelpersObnorelPublic.json

Imports HelpersLicensing_2015
Imports HelpersLicenseForm
Imports LicFileOperations


#Region "LiteHandlers"

''' <summary>
''' Two lightweight HTTP handlers unregister a phone's license and rebuild a license file. The
''' unregister handler decodes a JSON form_data query value and normalizes its customer number and
''' license key. In XML mode it then fetches a key record and unregisters; otherwise it runs
''' GenarateDemoAPR and unregisters only if that produced bytes. The reset handler runs
''' GenarateDemoAPR with empty customer data and returns the result base64-encoded in a JSON object.
''' Both read the application-wide license object and build RequestUrlParams from the current
''' request.
''' </summary>
Public Class license_unregister_phone
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' A response is always written, but unregistration happens only when both the cleaned license
    ''' key and reqParams.LicID are non-empty.
    ''' </summary>
    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        Dim JS As New JavaScriptSerializer
        Dim data As String = context.Request.QueryString("form_data")
        Dim registerPhone As Structures.HandlerRequest.RegisterPhone = JS.Deserialize(Of Structures.HandlerRequest.RegisterPhone)(data)

        ' Only the first occurrence is replaced, so after trimming, " 7107-7107-12" becomes
        ' "7107-12".
        registerPhone.CustomerNumber = Trim(registerPhone.CustomerNumber)
        If registerPhone.CustomerNumber > "" AndAlso registerPhone.CustomerNumber.StartsWith("7107-") Then
            registerPhone.CustomerNumber = Replace(registerPhone.CustomerNumber, "7107-", "", , 1)
        End If
        ' The key is cleaned before the emptiness test below, so that test and every later use see
        ' the GetClearCode result.
        registerPhone.LicenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(registerPhone.LicenseKey)


        Dim appLicense As XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim reqParams As New RequestUrlParams(HttpContext.Current.Request, 1033)

        Dim licenseAction As New DoAction
        Dim b_XMLlicense As Boolean = reqParams.libParams.ParamValueIsTrue("\CompilerValue\License\ResponseMethod\XMLLicense")

        ' Status keeps its default enum value unless an UnregisterPhone call runs.
        Dim status As Enums.ResponseStatus = Nothing
        Dim JugglerLic As Byte() = Nothing
        Dim error_msg As String = ""

        If registerPhone.LicenseKey > "" And reqParams.LicID > "" Then


            ' The key is copied before the brand override in the non-XML branch, so
            ' UnregisterPhone still receives the real key even after registerPhone's fields are
            ' zeroed.
            Dim LicenseKey As String = registerPhone.LicenseKey

            If b_XMLlicense Then

                Dim JugglerKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
                Dim Autoprovisioning As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
                JugglerKey = Autoprovisioning.GetJugglerKey(registerPhone.LicenseKey, reqParams.LicID, reqParams.LicID_Left, reqParams.PreviousLicID)
                status = licenseAction.UnregisterPhone(LicenseKey, reqParams.LicID, reqParams.LicID_Left, reqParams.PreviousLicID)

                ' The override runs after UnregisterPhone and changes only the record sent back in
                ' the response.
                If reqParams.BrandID = Enums.BrandOptions.soldalia Or reqParams.BrandID = Enums.BrandOptions.soldalia_shared Then
                    CType(JugglerKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).CustomerNumber = "00000000"
                    CType(JugglerKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).LicenseKey = "00000000000000000000"
                End If
                Response.DoResponse(status, reqParams, JugglerKey, error_msg)

            Else

                If reqParams.BrandID = Enums.BrandOptions.soldalia Or reqParams.BrandID = Enums.BrandOptions.soldalia_shared Then
                    registerPhone.CustomerNumber = "00000000"
                    registerPhone.LicenseKey = "00000000000000000000"
                End If

                HelpersLicensing_2015.GenarateDemoAPR(context.Request.PhysicalApplicationPath, registerPhone.CustomerNumber, registerPhone.LicenseKey, reqParams.BrandID, reqParams.scheme.GUID, appLicense.autoprovURL, reqParams.schemeParams, JugglerLic, error_msg)
                ' Unregistration depends on generation succeeding with no error and a non-empty
                ' byte array; otherwise status stays at its default and error_msg is returned.
                If String.IsNullOrEmpty(error_msg) And JugglerLic IsNot Nothing AndAlso JugglerLic.Length > 0 Then
                    status = licenseAction.UnregisterPhone(LicenseKey, reqParams.LicID, reqParams.LicID_Left, reqParams.PreviousLicID)
                End If

                Response.DoResponse(status, JugglerLic, reqParams.SessionID, True, error_msg)

            End If

        Else
            ' Reached when the key or LicID is empty; only the default status and the language
            ' code are passed back.
            Response.DoResponse(status, reqParams.LangCode)
        End If


    End Sub

    ''' <summary>
    ''' False makes ASP.NET create a fresh handler instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class

Public Class license_reset_lite
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim jsonResponse As New Structures.HandlerResponse.ResponseSoftphoneAPI
        Dim appLicense As XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim reqParams As New RequestUrlParams(HttpContext.Current.Request, 1033)

        Dim status As Enums.ResponseStatus = Nothing
        Dim JugglerLic As Byte() = Nothing
        Dim error_msg As String = ""

        HelpersLicensing_2015.GenarateDemoAPR(context.Request.PhysicalApplicationPath, "", "", reqParams.BrandID, reqParams.scheme.GUID, appLicense.autoprovURL, reqParams.schemeParams, JugglerLic, error_msg)
        ' RestoredLicence is reported only when GenarateDemoAPR returned no error and a non-empty
        ' byte array.
        If error_msg = "" And Not JugglerLic Is Nothing AndAlso JugglerLic.Length > 0 Then
            status = Enums.ResponseStatus.RestoredLicence
        End If

        jsonResponse.Error = error_msg
        jsonResponse.ResponseStatus = status
        ' When status kept its default, GetName returns the name of the member with that value, or
        ' Nothing if the enum defines none.
        jsonResponse.ResponseStatusString = [Enum].GetName(GetType(Enums.ResponseStatus), status)

        ' Without license bytes, the JSON carries only the error text and status fields.
        If Not JugglerLic Is Nothing AndAlso JugglerLic.Length > 0 Then
            jsonResponse.LicenseKey = Convert.ToBase64String(JugglerLic, Base64FormattingOptions.None)
            jsonResponse.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(reqParams.SessionID, SoftphoneApiResponses.RestoredLicence, True, True)
        End If


        ResponseJSonObject(jsonResponse)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class

#End Region

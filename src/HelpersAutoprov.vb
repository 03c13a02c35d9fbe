Namespace HelpersAutoprov

    Public Class RequestUrlParams
        Public LicID, LicID_Left, PreviousLicID, SessionID As String
        Public BrandID As Enums.BrandOptions
        Public LangCode As Integer
        Public scheme, schemeParams, libParams As Scheme

        ''' <summary>
        ''' HttpRequest's indexer searches the query string, form, cookies and server variables; an
        ''' absent value stays Nothing.
        ''' </summary>
        Sub New(request As Web.HttpRequest, defaultLangCode As Integer)
            LicID = request("LicID")
            LicID_Left = request("LicID_Left")
            PreviousLicID = request("PreviousLicID")
            SessionID = request("SessionID")
            ' Val turns a missing or non-numeric BrandID into 0, which is generic; "1" gives
            ' soldalia.
            BrandID = Val(request("BrandID"))
            LangCode = If(IsNumeric(request("LangCode")), CInt(request("LangCode")), defaultLangCode)
            scheme = New Scheme(request("scheme"), request.MapPath("~/App_Data/schemes.xml"))
            ' All three scheme fields refer to the same Scheme instance.
            schemeParams = scheme : libParams = scheme
        End Sub
    End Class

    Public Class Scheme
        Inherits Dictionary(Of String, String)
        Public GUID As String

        Sub New(GUID As String, file As String)
            Me.GUID = GUID
            ' Collects the param elements of every scheme whose GUID attribute matches. A repeated
            ' name keeps its last value, and an unknown GUID leaves the dictionary empty.
            For Each p In XElement.Load(file).Elements("scheme").Where(Function(s) s.@GUID = GUID).Elements("param")
                Me(p.@name) = p.@value
            Next
        End Sub

        Function ParamValueIsTrue(name As String) As Boolean
            ' The comparison ignores case, so "TRUE" counts, and a missing parameter gives false
            ' instead of throwing.
            Return ContainsKey(name) AndAlso LCase(Me(name)) = "true"
        End Function
    End Class

    Public Class DoAction
        Function UnregisterPhone(LicenseKey As String, LicID As String, LicID_Left As String, PreviousLicID As String) As Enums.ResponseStatus
            Dim keys = XElement.Load(LicFilePath)
            Dim key = FindKey(keys, LicenseKey, LicID, LicID_Left, PreviousLicID)
            ' The key must match on the licence key plus any of the three LicIDs; without a match
            ' the file is not rewritten.
            If key Is Nothing Then Return Enums.ResponseStatus.PhoneNotRegistered
            ' Clearing LicID keeps the record in place but makes FindKey ignore it, so a second
            ' unregister reports PhoneNotRegistered.
            key.@LicID = ""
            keys.Save(LicFilePath)
            Return Enums.ResponseStatus.PhoneUnregistered
        End Function
    End Class

    Public Module Response
        Sub DoResponse(status As Enums.ResponseStatus, reqParams As RequestUrlParams, JugglerKey As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes, error_msg As String)
            Web.HttpContext.Current.Response.ContentType = "text/xml"
            ' JugglerKey is dereferenced, so it must not be Nothing; GetJugglerKey always supplies
            ' one.
            Web.HttpContext.Current.Response.Write(<License Status=<%= status %> SessionID=<%= reqParams.SessionID %> CustomerNumber=<%= JugglerKey.CustomerNumber %> LicenseKey=<%= JugglerKey.LicenseKey %> Error=<%= error_msg %>/>)
        End Sub

        Sub DoResponse(status As Enums.ResponseStatus, JugglerLic As Byte(), SessionID As String, DemoLicense As Boolean, error_msg As String)
            Dim answer As New Structures.HandlerResponse.ResponseSoftphoneAPI With {.Error = error_msg, .ResponseStatus = status, .ResponseStatusString = status.ToString}
            ' Only this status fills LicenseKey and SoftphoneAPI, so JugglerLic must then be
            ' non-null; other statuses leave both fields null in the JSON.
            If status = Enums.ResponseStatus.PhoneUnregistered Then
                answer.LicenseKey = Convert.ToBase64String(JugglerLic)
                answer.SoftphoneAPI = BuildXmlSoftphoneApi(SessionID, SoftphoneApiResponses.UnregisteredPhone, DemoLicense, True)
            End If
            HelpersObnorelPublic.ResponseJSonObject(answer)
        End Sub

        Sub DoResponse(status As Enums.ResponseStatus, LangCode As Integer)
            ' LangCode is not used; the message is fixed, and no licence or session is sent.
            DoResponse(status, Nothing, Nothing, False, "A licence key and a LicID are required")
        End Sub
    End Module

End Namespace

''' <summary>
''' Stores a settings object built from the autoprovURL app setting in application state at startup.
''' Also defines the enums and the request and response classes that the licence handlers share.
''' </summary>
Public Class [Global]
    Inherits Web.HttpApplication
    Sub Application_Start()
        Application("AppVarName_License") = New XLicense.Lic With {.autoprovURL = Web.Configuration.WebConfigurationManager.AppSettings("autoprovURL")}
    End Sub
End Class

Namespace XLicense
    Public Class Lic
        Public autoprovURL As String
    End Class
End Namespace

Namespace Enums
    Public Enum ResponseStatus
        Failed
        PhoneUnregistered
        PhoneNotRegistered
        RestoredLicence
    End Enum

    Public Enum BrandOptions
        generic
        soldalia
        soldalia_shared
    End Enum
End Namespace

Namespace Structures.HandlerResponse
    Public Class ResponseSoftphoneAPI
        ''' <summary>
        ''' JavaScriptSerializer writes enums as numbers, so ResponseStatusString carries the status
        ''' name for readers of the JSON.
        ''' </summary>
        Public [Error], ResponseStatusString, LicenseKey, SoftphoneAPI As String
        Public ResponseStatus As Enums.ResponseStatus
    End Class
End Namespace

Namespace Structures.HandlerRequest
    Public Class RegisterPhone
        Public CustomerNumber, LicenseKey As String
    End Class
End Namespace

Namespace AutoprovLibs.v1
    Public Module JugglerLicenser
        Function GetClearCode(LicenseKey As String) As String
            ' Keeps only letters and digits and upper-cases the result, so "ab-cd-1234" becomes
            ' "ABCD1234"; a Nothing key yields an empty string.
            Return String.Concat(If(LicenseKey, "").Where(Function(c) Char.IsLetterOrDigit(c))).ToUpper
        End Function
    End Module
End Namespace

Namespace AutoprovLibs.v1.KeysLicense
    Public Class Autoprovisioning
        Public Class JugglerKey
        End Class

        Function GetJugglerKey(LicenseKey As String, LicID As String, LicID_Left As String, PreviousLicID As String) As JugglerKey
            Dim key = FindKey(XElement.Load(LicFilePath), LicenseKey, LicID, LicID_Left, PreviousLicID)
            ' Returns an object even when no key matches; CustomerNumber is then Nothing, and
            ' LicenseKey echoes the argument.
            Return New v2.Structures.DB.ninja_keys_license_codes With {.LicenseKey = LicenseKey, .CustomerNumber = key?.@CustomerNumber}
        End Function
    End Class
End Namespace

Namespace AutoprovLibs.v2.Structures.DB
    Public Class ninja_keys_license_codes
        Inherits v1.KeysLicense.Autoprovisioning.JugglerKey
        Public CustomerNumber, LicenseKey As String
    End Class
End Namespace

' App_Data/ninja_keys_license_codes.xml stands in for the licence database
Public Module LicFileOperations
    Function LicFilePath() As String
        Return Web.HttpContext.Current.Server.MapPath("~/App_Data/ninja_keys_license_codes.xml")
    End Function

    Function FindKey(keys As XElement, LicenseKey As String, ParamArray LicIDs As String()) As XElement
        ' Returns the first key element whose LicenseKey equals the argument exactly and whose
        ' LicID is non-empty and equals one of LicIDs. A key with an empty LicID never matches,
        ' which keeps a cleared phone unregistered.
        Return keys.Elements("key").FirstOrDefault(Function(k) k.@LicenseKey = LicenseKey AndAlso k.@LicID > "" AndAlso LicIDs.Contains(k.@LicID))
    End Function
End Module

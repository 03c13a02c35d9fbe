''' <summary>
''' Calls the licence handlers on a local server and checks each response against a wildcard pattern
''' with Like. Four checks run, and the number of failures is printed and used as the exit code, so
''' zero means all passed.
''' </summary>
Module Tests
    Function GetText(query As String) As String
        Return New Net.Http.HttpClient().GetStringAsync("http://127.0.0.1:8080/license_" & query).Result
    End Function

    Function Licence(query As String) As String
        ' Takes the Base64 licence as the twelfth piece of the body split on double quotes,
        ' relying on a fixed JSON field order.
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(GetText(query).Split(""""c)(11)))
    End Function

    Sub Main()
        Dim phone1 = "unregister_phone.ashx?scheme=xml&LicID=phone1&form_data={""CustomerNumber"":""7107-1"",""LicenseKey"":""ab-cd-1234""}"
        Dim failed = 4 - {
            Licence("reset_lite.ashx?scheme=sip") Like "*127.0.0.1:8080*sip.example.com*" AndAlso GetText("reset_lite.ashx?scheme=no") Like "*Unknown*:null*",
            GetText(phone1) Like "*PhoneUnregistered*12345678*ABCD1234*" AndAlso GetText(phone1) Like "*PhoneNotRegistered*",
            Licence("unregister_phone.ashx?scheme=sip&BrandID=1&LicID=x&PreviousLicID=phone2&form_data={""LicenseKey"":""WXYZ9876""}") Like "*""00000000""*""00000000000000000000""*",
            GetText("unregister_phone.ashx?form_data={""LicenseKey"":""x""}") Like "*required*Failed*"
        }.Count(Function(ok) ok)
        Console.WriteLine($"{4 - failed} passed, {failed} failed")
        Environment.Exit(failed)
    End Sub
End Module

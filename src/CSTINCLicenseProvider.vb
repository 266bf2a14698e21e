' The licence check of Trend. It hands on to the framework's file-based provider: a licence is
' granted only for a valid key, from a .lic file beside the assembly or from the key that an
' application embeds at run time.
Public Class CSTINCLicenseProvider
    Inherits LicFileLicenseProvider
End Class

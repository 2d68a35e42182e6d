' Stand-in for the product's licence service, which can't be had here. It always answers
' FENDEVEXViewer, so the adds that need a higher level stop at their licence check.
Module Common_Functions
    Function LicenseLevel(ByRef pLicenseInitialized As Boolean) As FENDEVEXLicense
        Return FENDEVEXLicense.FENDEVEXViewer
    End Function
End Module

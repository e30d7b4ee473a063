' Stands in for the HyDrawCAD2024_LicenseCheck library (COM ProgID HyDrawCAD2024_LicenseCheck.CLicenseCheck),
' the product's licence check, which is not in the repository. Without it no licence can be verified,
' so the check always refuses.

Namespace Global.HyDrawCAD2024_LicenseCheck

    Public Class CLicenseCheck

        ''' <summary>
        ''' Checks the licence before a command runs. Always False here, with the reason in Message.
        ''' </summary>
        Public Function CheckLicenseOnCommandRun(ByRef Message As String) As Boolean
            Message = "No valid HyDrawCAD licence was found: the licence check library is not installed."
            Return False
        End Function

    End Class

End Namespace

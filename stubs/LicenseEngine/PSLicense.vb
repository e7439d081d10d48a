' Stands in for the licensing library (LicenseEngine.PSLicense), which was not shipped. It always refuses:
' GetLicense answers that there is no licence, the features code grants nothing (all zero digits) and no
' new licence can be entered, so nothing passes the program's licence checks. Its events are never raised.

Namespace LicenseEngine

    Public Enum enInvalidLicense
        ilOK = 0
        ilNoLicense = 1
    End Enum

    Public Class PSLicense

        Public Event Expired()
        Public Event ExpiryImminent(SecondsToExpiry As Integer)
        Public Event GetFeaturesCodeFacilites(FeaturesCode As String, ByRef FeaturesAvailable As String)
        Public Event Released()
        Public Event Renewed()

        Public Property ProductID As Integer
        Public Property ProductRegistryKey As String
        Public Property ProductName As String
        ''' <summary>Seconds between expiry notices.</summary>
        Public Property ExpiryNoticeInterval As Integer
        ''' <summary>Seconds before expiry at which the notices begin.</summary>
        Public Property ExpiryThreshold As Integer

        ''' <summary>
        ''' The features code: eight characters that the program skips, then digits that grant nothing.
        ''' </summary>
        Public ReadOnly Property FullFeaturesCode As String = New String("0"c, 16)

        ''' <summary>
        ''' Looks for the product's licence. There is never one.
        ''' </summary>
        Public Function GetLicense(Optional refresh As Boolean = False) As enInvalidLicense
            Return enInvalidLicense.ilNoLicense
        End Function

        ''' <summary>
        ''' Asks the user for a new licence. None can be entered, so the answer is False.
        ''' </summary>
        Public Function RequestNewLicense() As Boolean
            Return False
        End Function

    End Class

End Namespace

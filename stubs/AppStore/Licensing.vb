' Stand-in for the app store's licence check, which can't be had here. It answers unpaid: every
' licence it gives is LicenseKind.None, unless a test has called SetForTests. No key, setting,
' date or start of the program changes that.
Namespace AppStore
Public Enum LicenseKind
    None
    Full
    Limited
    Trial
End Enum

Public Class License
    Public ReadOnly Kind As LicenseKind

    Friend Sub New(ByVal kind As LicenseKind)
        Me.Kind = kind
    End Sub

    Public ReadOnly Property IsPurchaseTrial As Boolean
        Get
            Return Kind = LicenseKind.Trial
        End Get
    End Property
End Class

Public Class LicenseChecker
    Private Shared testKind As LicenseKind = LicenseKind.None

    ''' <summary>
    ''' The licence of the application appId for the signed-in user.
    ''' </summary>
    Public Shared Function GetLicense(ByVal appId As String) As License
        Return New License(testKind)
    End Function

    ''' <summary>
    ''' For tests only: the kind of licence that GetLicense answers from now on.
    ''' </summary>
    Public Shared Sub SetForTests(ByVal kind As LicenseKind)
        testKind = kind
    End Sub
End Class
End Namespace

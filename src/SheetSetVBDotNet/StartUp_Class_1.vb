Imports Autodesk.AutoCAD.Runtime

Namespace SheetSetVBDotNet
''' <summary>
''' Loaded by AutoCAD with the plug-in: takes this plug-in's licence from the app store.
''' </summary>
Public Class StartUp_Class_1
    Implements IExtensionApplication

    Public Shared mLicense As AppStore.License

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        mLicense = AppStore.LicenseChecker.GetLicense(My.Application.Info.ProductName)
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
    End Sub

    ''' <summary>
    ''' A full licence sets purchasedPartner; a limited or trial one sets purchasedNOpartner.
    ''' </summary>
    Public Shared Sub A(ByRef purchasedPartner As Boolean, ByRef purchasedNOpartner As Boolean)
        purchasedPartner = False
        purchasedNOpartner = False
        If mLicense Is Nothing Then Return
        purchasedPartner = mLicense.Kind = AppStore.LicenseKind.Full
        purchasedNOpartner = mLicense.Kind = AppStore.LicenseKind.Limited OrElse mLicense.Kind = AppStore.LicenseKind.Trial
    End Sub
End Class
End Namespace

Namespace RenroNor.Registry.Licensing

    ''' <summary>
    ''' Represents an assembly that enable the licensed access.
    ''' </summary>
    <System.ComponentModel.LicenseProvider(GetType(RenroNor.ComponentModel.ComponentLicenseProvider))> _
    Public NotInheritable Class AssemblyLicensor
        Inherits RenroNor.ComponentModel.Licensor

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AssemblyLicensor" /> class.
        ''' </summary>
        Public Sub New()
            ' The LicenseProvider attribute makes GetLicense validate through
            ' ComponentLicenseProvider.
            MyBase.New()
        End Sub

    End Class

End Namespace

Namespace RenroNor.ComponentModel

    ''' <summary>
    ''' Represents an element with a licensed access.
    ''' </summary>
    Public Class Licensor

        ''' <summary>
        ''' Initializes a new instane of the <see cref="Licensor" /> class.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Gets the assembly component protection's license.
        ''' </summary>
        ''' <returns>
        ''' The <see cref="ComponentLicense" /> instance that represents 
        ''' a component's licensing within the component's instance.
        ''' </returns>
        ''' <exception cref="System.ComponentModel.LicenseException">
        ''' The license is not valid for the requested type.
        ''' </exception>
        Protected Friend Function GetLicense() As ComponentLicense

            '' Ask the runtime for the component protection license, the runtime will provide
            '' it based upon the type (using the license provider set for this type) and the instance.
            Return TryCast(System.ComponentModel.LicenseManager.Validate(Me.[GetType], Me), ComponentLicense)

        End Function

    End Class

End Namespace

Namespace RenroNor.Registry.Licensing

    ''' <summary>
    ''' Controls access to a component licensing.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)> _
    Public NotInheritable Class AssemblyLicenseAttribute
        Inherits RenroNor.ComponentModel.LicenseAttribute

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AssemblyLicenseAttribute" /> class.
        ''' </summary>
        ''' <param name="designTime"><c>true</c> when design time license is requested; otherwise for runtime.</param>
        Friend Sub New(ByVal designTime As Boolean)
            ' Sets only the design-time flag, so the password and serial number stay Nothing.
            ' Being Friend, this form is available only inside this assembly.
            m_designTime = designTime
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AssemblyLicenseAttribute" /> class 
        ''' with specified activation key and password.
        ''' </summary>
        ''' <param name="password">The component's protection password.</param>
        ''' <param name="serialNumber">The component's license serial number.</param>
        Public Sub New(ByVal password As String, ByVal serialNumber As String)
            ' DesigntimeLicense stays False for attributes built this way.
            MyBase.New(password, serialNumber)
        End Sub

        ''' <summary>
        ''' Gets a value that determines whether license can be valid at design time.
        ''' </summary>
        Public Overrides ReadOnly Property DesigntimeLicense() As Boolean
            Get
                Return m_designTime
            End Get
        End Property

        ' Specify whether license can be valid at design time.
        Private ReadOnly m_designTime As Boolean

    End Class

End Namespace

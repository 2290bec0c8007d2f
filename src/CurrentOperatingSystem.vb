Namespace RenroNor

    ''' <summary>
    ''' Tells which operating system the library runs on.
    ''' </summary>
    Friend NotInheritable Class CurrentOperatingSystem

        Private Sub New()
        End Sub

        ''' <summary>
        ''' True on the Windows NT line (NT 4, 2000, XP and later).
        ''' </summary>
        Public Shared ReadOnly Property IsNTSystem() As Boolean
            Get
                Return Environment.OSVersion.Platform = PlatformID.Win32NT
            End Get
        End Property

        ''' <summary>
        ''' True on Windows 2000 (NT 5.0).
        ''' </summary>
        Public Shared ReadOnly Property Is2000Windows() As Boolean
            Get
                Return IsNTSystem AndAlso Environment.OSVersion.Version.Major = 5 AndAlso Environment.OSVersion.Version.Minor = 0
            End Get
        End Property

    End Class

End Namespace

Namespace RenroNor.Registry.Licensing

    ''' <summary>The License Values</summary>
    ''' <remarks>the License values exists only and only because of the malloc method
    '''          so i can protect it (even if that would be no real protection) against
    '''          method over writes.
    '''          so you know where to place a patch in code and do not accidently tick</remarks>
    Class LicenseValue

#Region "Fields"

        'data layout :
        'bytes   0 --  1: version
        'bytes   1 --  2: random alignment for md5
        'bytes   2 -- 14: ??
        'bytes  15 -- 16: random alignment for md 5
        Private Shared m_Trial() As Byte = {&H7D, &H7D, &HA6, &HDA, &HAF, &H37, &H32, &HA0, _
            &H5B, &H10, &HCD, &H8B, &H62, &H5C, &H81, &HFD}
        ''' <summary>
        ''' Only the trial entries hold bytes. These five are empty arrays, so callers get a
        ''' zero-length array for every other licence kind, never Nothing.
        ''' </summary>
        Private Shared m_Single() As Byte = {}
        Private Shared m_Four() As Byte = {}
        Private Shared m_Eight() As Byte = {}
        Private Shared m_Site() As Byte = {}
        Private Shared m_Corporate() As Byte = {}

        '
        ' password hashes
        '
        ' you can and should gen this stuff with the generator
        ' it is not necessary that the generator could create CorrectResult
        ' so in theory you can replace the generator by a single program
        '
        ' neccessary test for empty license key
        '
        Private Shared m_PswdHashTrial() As Byte = {&HF0, &H8F, &HD1, &HB9, _
                                                    &HA5, &HA, &H2, &H23, _
                                                    &H1E, &H90, &H59, &HE5, _
                                                    &H5A, &HE1, &H5B, &HF6}

        ''' <summary>
        ''' As above, only the trial hash is filled. A check against any other level compares with a
        ''' zero-length array.
        ''' </summary>
        Private Shared m_PswdHashSingle() As Byte = {}
        Private Shared m_PswdHashFour() As Byte = {}
        Private Shared m_PswdHashEight() As Byte = {}
        Private Shared m_PswdHashSite() As Byte = {}
        Private Shared m_PswdHashCorporate() As Byte = {}

#End Region

#Region "Properties"

        Public Shared ReadOnly Property Identifier() As Integer
            Get
                ' Always zero; nothing in this class varies it.
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Sixteen bytes, laid out as in the field comment above.
        ''' </summary>
        Public Shared ReadOnly Property Trial() As Byte()
            Get
                ' The shared array itself is returned, not a copy, so a caller that writes into it
                ' changes the value for every later reader.
                Return m_Trial
            End Get
        End Property

        Public Shared ReadOnly Property [Single]() As Byte()
            Get
                Return m_Single
            End Get
        End Property

        Public Shared ReadOnly Property Four() As Byte()
            Get
                Return m_Four
            End Get
        End Property

        Public Shared ReadOnly Property Eight() As Byte()
            Get
                Return m_Eight
            End Get
        End Property

        Public Shared ReadOnly Property Site() As Byte()
            Get
                Return m_Site
            End Get
        End Property

        Public Shared ReadOnly Property Corporate() As Byte()
            Get
                Return m_Corporate
            End Get
        End Property

        Public Shared ReadOnly Property PasswordHashTrial() As Byte()
            Get
                ' Same as the value properties: the shared array is handed out directly, so writes
                ' through it persist for all callers.
                Return m_PswdHashTrial
            End Get
        End Property

        Public Shared ReadOnly Property PasswordHashSingle() As Byte()
            Get
                Return m_PswdHashSingle
            End Get
        End Property

        Public Shared ReadOnly Property PasswordHashFour() As Byte()
            Get
                Return m_PswdHashFour
            End Get
        End Property

        Public Shared ReadOnly Property PasswordHashEight() As Byte()
            Get
                Return m_PswdHashEight
            End Get
        End Property

        Public Shared ReadOnly Property PasswordHashSite() As Byte()
            Get
                Return m_PswdHashSite
            End Get
        End Property

        Public Shared ReadOnly Property PasswordHashCorporate() As Byte()
            Get
                Return m_PswdHashCorporate
            End Get
        End Property

#End Region

    End Class

End Namespace

Option Explicit On
Option Strict On

Imports System

Namespace RenroNor.ComponentModel

    ''' <summary>
    ''' Represents a base class for component licensing attributes.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True, Inherited:=True)> _
    Public MustInherit Class LicenseAttribute
        Inherits Attribute

        ' A password that secures an adition of serial number.
        Private m_password As String

        ' A serial number.
        Private m_serialNumber As String

        ''' <summary>
        ''' Initializes a new instance of the <see cref="LicenseAttribute"></see> class.
        ''' </summary>
        Protected Sub New()
            ' Leaves the password and the serial number as Nothing. AllowMultiple lets a class
            ' carry several license attributes, and Inherited passes them on to derived classes.
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="LicenseAttribute" /> class 
        ''' with specified activation key and password.
        ''' </summary>
        ''' <param name="password">The component's protection password.</param>
        ''' <param name="serialNumber">The component's license serial number.</param>
        Public Sub New(ByVal password As String, ByVal serialNumber As String)
            ' Both values are stored as given; neither is checked here.
            MyClass.m_password = password : MyClass.m_serialNumber = serialNumber
        End Sub

        ''' <summary>
        ''' Gets or sets a password that protects a value stored in <see cref="SerialNumber" /> property.
        ''' </summary>
        ''' <seealso cref="SerialNumber">See also.</seealso>
        Public Property Password() As String
            Get
                Return m_password
            End Get
            Set(ByVal value As String)
                m_password = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a valid serial number that represents the actual activation key protected by 
        ''' a specific password.
        ''' </summary>
        ''' <seealso cref="Password">See also.</seealso>
        Public Property SerialNumber() As String
            Get
                Return m_serialNumber
            End Get
            Set(ByVal value As String)
                m_serialNumber = value
            End Set
        End Property

        ' Indicates whether license can be valid at design time.
        Public MustOverride ReadOnly Property DesigntimeLicense() As Boolean

    End Class

End Namespace

Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Security
Imports System.Security.Permissions
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports RenroNor.ComponentModel

Namespace RenroNor.ComponentModel

  ''' <summary>
  ''' Shared helpers that read the executing assembly's identity once and show license messages
  ''' built from it.
  ''' </summary>
  Friend Class LicenseDialog

#Region " Object Declaration "

    Private Shared m_AssemblyVersion As String
    Private Shared m_AssemblyTitleFull As String
    Private Shared m_AssemblyTitleAttribute As AssemblyTitleAttribute
    Private Shared m_AssemblyCompanyAttribute As AssemblyCompanyAttribute

    ''' <summary>
    ''' Runs once, before the first shared member is used. It asserts file I/O permission under code
    ''' access security before reading assembly metadata by reflection.
    ''' </summary>
    Shared Sub New()
      Call New FileIOPermission(PermissionState.Unrestricted).Assert()
      ' GetExecutingAssembly returns the assembly that contains this class, so the vendor and
      ' product shown are this library's, not the host application's.
      Dim myAssembly As [Assembly] = [Assembly].GetExecutingAssembly()
      Dim myAssemblyName As AssemblyName = myAssembly.GetName()
      ' Get the assembly version using reflection
      m_AssemblyVersion = myAssemblyName.Version.ToString
      ' AssemblyName.ToString gives the full display name: simple name, version, culture and
      ' public key token.
      m_AssemblyTitleFull = myAssemblyName.ToString()
      ' GetCustomAttribute returns Nothing when the attribute is absent, so ProductTitle and
      ' Company have a value only if the assembly carries both attributes.
      m_AssemblyTitleAttribute = DirectCast([Attribute].GetCustomAttribute(myAssembly, GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
      m_AssemblyCompanyAttribute = DirectCast([Attribute].GetCustomAttribute(myAssembly, GetType(AssemblyCompanyAttribute)), AssemblyCompanyAttribute)
    End Sub

#End Region

#Region " Control Declarations "

    Friend Shared ReadOnly Property Company() As String
      Get
        Return m_AssemblyCompanyAttribute.Company
      End Get
    End Property

    Friend Shared ReadOnly Property Version() As String
      Get
        Return m_AssemblyVersion
      End Get
    End Property

    Friend Shared ReadOnly Property DisplayName() As String
      Get
        Return m_AssemblyTitleFull
      End Get
    End Property

    Friend Shared ReadOnly Property ProductTitle() As String
      Get
        Return m_AssemblyTitleAttribute.Title
      End Get
    End Property

#End Region

#Region " Constructor & Destructor Declarations "

    ''' <summary>
    ''' Builds a multi-line text with vendor, product, password and serial number, and shows it once
    ''' in a message box. Lines end with a bare line feed.
    ''' </summary>
    Public Shared Sub ShowEvaluation(ByVal licType As LicenseType, ByVal licenseKey As String, ByVal licensePassword As String, ByVal caption As String)
      Dim sb As New StringBuilder

      sb.AppendFormat("This is 15-day time limited fully functional version distributed only with the view of evaluation.{0}", ControlChars.Lf, licType.ToString.ToLower)
      sb.AppendFormat("Use the contact information below to get a fully valid license of this product from the vendor.{0}", ControlChars.Lf)
      sb.AppendFormat("{0}", ControlChars.Lf)
      sb.AppendFormat("Vendor:             {0}{1}", Company, ControlChars.Lf)
      sb.AppendFormat("Product:            {0}{1}", ProductTitle, ControlChars.Lf)
      sb.AppendFormat("Contact:            {0}{1}", "http://www.vendor.example", ControlChars.Lf)
      sb.AppendFormat("{0}", ControlChars.Lf)
      ' When the password is Nothing or String.Empty, a placeholder line is printed in place of a
      ' blank value. The serial number below is handled the same way.
      sb.AppendFormat("Password:         {0}{1}", IIf(licensePassword Is Nothing OrElse licensePassword Is String.Empty, "........ No Entry ........", licensePassword), ControlChars.Lf)
      sb.AppendFormat("Serial Number:  {0}{1}", IIf(licenseKey Is Nothing OrElse licenseKey Is String.Empty, "........ No Entry ........", licenseKey), ControlChars.Lf)

      ' The foreground window is tried first as owner, so the box appears above it. If that call
      ' throws, the box is shown again with ServiceNotification, which needs a Nothing owner and
      ' places it on the active desktop.
      Try
        MessageBox.Show(ActiveWindow.Current, sb.ToString, caption)
      Catch
        MessageBox.Show(CType(Nothing, IWin32Window), sb.ToString, caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
      End Try
    End Sub

    ''' <summary>
    ''' Same layout and fallback as ShowEvaluation. The first line names the status in lowercase;
    ''' for example, LicenseStatus.Expired reads "...the current one is expired."
    ''' </summary>
    Public Shared Sub ShowInvalid(ByVal status As LicenseStatus, ByVal licenseKey As String, ByVal licensePassword As String, ByVal caption As String)
      Dim sb As New StringBuilder

      sb.AppendFormat("This product is protected and requires to obtain a valid license but the current one is {0}.{1}", status.ToString.ToLower, ControlChars.Lf)
      sb.AppendFormat("Use the contact information below to get a fully valid license of this product from the vendor.{0}", ControlChars.Lf)
      sb.AppendFormat("{0}", ControlChars.Lf)
      sb.AppendFormat("Vendor:             {0}{1}", Company, ControlChars.Lf)
      sb.AppendFormat("Product:            {0}{1}", ProductTitle, ControlChars.Lf)
      sb.AppendFormat("Contact:            {0}{1}", "http://www.vendor.example", ControlChars.Lf)
      sb.AppendFormat("{0}", ControlChars.Lf)
      sb.AppendFormat("Password:         {0}{1}", IIf(licensePassword Is Nothing OrElse licensePassword Is String.Empty, "........ No Entry ........", licensePassword), ControlChars.Lf)
      sb.AppendFormat("Serial Number:  {0}{1}", IIf(licenseKey Is Nothing OrElse licenseKey Is String.Empty, "........ No Entry ........", licenseKey), ControlChars.Lf)

      Try
        MessageBox.Show(ActiveWindow.Current, sb.ToString, caption)
      Catch
        MessageBox.Show(CType(Nothing, IWin32Window), sb.ToString, caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
      End Try
    End Sub

    ''' <summary>
    ''' Public constructor, although every other member is shared.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

#End Region

  End Class ' LicenseDialog 

End Namespace ' RenroNor.ComponentModel

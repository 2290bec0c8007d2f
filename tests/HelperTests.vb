Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms
Imports RenroNor.Globalization
Imports RenroNor.Reflection
Imports RenroNor.Windows.Forms

''' <summary>
''' This class-level descriptor names the private Add method, which SingleMethodResolver is expected
''' to find and call on a Calculator instance.
''' </summary>
<MethodDescriptor("Add", GetType(Calculator))>
Public Class Calculator
    ''' <summary>
    ''' Add reads this instance field, so a resolved call only gives the asserted sums when it runs
    ''' against the Calculator object it was handed.
    ''' </summary>
    Private m_offset As Integer = 100

    Private Function Add(ByVal a As Integer, ByVal b As Integer) As Integer
        Return a + b + m_offset
    End Function

    ''' <summary>
    ''' Fail always throws, so any resolver that reaches it must let the ApplicationException and
    ''' its message through to the caller.
    ''' </summary>
    Private Function Fail(ByVal message As String) As Integer
        Throw New ApplicationException(message)
    End Function

    ''' <summary>
    ''' This descriptor sits on a member rather than on the class and names Fail.
    ''' MutableMethodResolver is expected to resolve through it.
    ''' </summary>
    <MethodDescriptor("Fail", GetType(Calculator))>
    Private Shared Sub Described()
    End Sub
End Class

''' <summary>
''' Unknown has no member called Missing. The test expects construction to succeed and the failure
''' to appear only when Invoke runs.
''' </summary>
<MethodDescriptor("Missing", GetType(Unknown))>
Public Class Unknown
End Class

''' <summary>Counts the name checks, which only a lookup that misses the cache makes.</summary>
Public Class CountingResolver
    Inherits SingleMethodResolver
    ''' <summary>
    ''' This counter goes up on every ContainsTargetMember call. That is how the test sees whether a
    ''' lookup happened.
    ''' </summary>
    Public Lookups As Integer

    Public Sub New(ByVal parentType As Type)
        MyBase.New(parentType)
    End Sub

    ''' <summary>
    ''' It only counts and then defers to the base check, so resolution itself behaves exactly as in
    ''' SingleMethodResolver.
    ''' </summary>
    Public Overrides Function ContainsTargetMember(ByVal memberName As String, ByVal type As Type) As Boolean
        Lookups += 1
        Return MyBase.ContainsTargetMember(memberName, type)
    End Function
End Class

''' <summary>
''' The binding flags are fixed to NonPublic, so the test can check that the base attribute stores
''' each argument it is given.
''' </summary>
Public Class ProbeAccessible
    Inherits AccessibleAttribute
    Public Sub New(ByVal typeName As String, ByVal targetType As ResolverTarget, ByVal targetName As String, ByVal parameters() As Object)
        MyBase.New(typeName, targetType, targetName, BindingFlags.NonPublic, parameters)
    End Sub
End Class

''' <summary>
''' Value is returned only from m_value, and only the setter writes m_value. The table test reads
''' Value right after construction, so it relies on the base constructor assigning through this
''' overridable property.
''' </summary>
Public Class Text
    Inherits LocalizedString
    Private m_value As String
    Private m_culture As CultureInfo
    Public Sub New(ByVal value As String, ByVal culture As CultureInfo)
        MyBase.New(value, culture)
    End Sub
    Public Overrides Property Value() As String
        Get
            Return m_value
        End Get
        Set(ByVal v As String)
            m_value = v
        End Set
    End Property
    Protected Overrides Property Culture() As CultureInfo
        Get
            Return m_culture
        End Get
        Set(ByVal v As CultureInfo)
            m_culture = v
        End Set
    End Property
End Class

''' <summary>The owner window whose methods the invoker form runs.</summary>
Public Class Worker
    Inherits WindowWrapper
    ''' <summary>
    ''' Starts unset. Waits blocks on it, which keeps an invocation running while the driver closes
    ''' the invoker form.
    ''' </summary>
    Public ReadOnly Release As New Threading.ManualResetEvent(False)

    ''' <summary>
    ''' CInt unboxes the Object argument, so a boxed 7 yields 49.
    ''' </summary>
    Public Function Square(ByVal x As Object) As Object
        Return CInt(x) * CInt(x)
    End Function

    Public Function Broken(ByVal x As Object) As Object
        Throw New ApplicationException("broken " & CStr(x))
    End Function

    Public Function Waits(ByVal x As Object) As Object
        Release.WaitOne()
        Return x
    End Function
End Class

Public Class HelperTests
    <Fact>
    Public Sub SingleMethodResolverCallsTheDescribedMethodOnceLookedUp()
        Dim resolver As New CountingResolver(GetType(Calculator))
        Assert.Equal(105, resolver.Invoke(New Calculator(), New Object() {2, 3}))
        Assert.Equal(111, resolver.Invoke(New Calculator(), New Object() {5, 6}))
        Assert.Equal(1, resolver.Lookups)
        ' A String target is not a Calculator, and the test expects InvalidOperationException
        ' directly, not wrapped.
        Assert.Throws(Of InvalidOperationException)(Function() resolver.Invoke("not a calculator", New Object() {1, 2}))
        ' The failing lookup for Unknown is expected as a ResolverException whose inner exception
        ' is an InvalidOperationException.
        Dim missing = Assert.Throws(Of ResolverException)(Function() New SingleMethodResolver(GetType(Unknown)).Invoke(New Unknown()))
        Assert.IsType(Of InvalidOperationException)(missing.InnerException)
        ' Worker carries no descriptor at all, so the constructor itself must throw.
        Assert.Throws(Of MissingMemberDescriptorAttributeException)(Function() New SingleMethodResolver(GetType(Worker)))
    End Sub

    <Fact>
    Public Sub MutableMethodResolverCallsTheMethodItsDescriptorNames()
        Dim resolver As New MutableMethodResolver(GetType(Calculator))
        ' The "boom" argument reaches Fail, and its ApplicationException is expected back
        ' unwrapped with its message intact.
        Dim thrown = Assert.Throws(Of ApplicationException)(Function() resolver.Invoke(New Calculator(), New Object() {"boom"}))
        Assert.Equal("boom", thrown.Message)
        Assert.Throws(Of MissingMemberDescriptorAttributeException)(Function() New MutableMethodResolver(GetType(Unknown)))
    End Sub

    <Fact>
    Public Sub AccessibleAttributeTakesItsTargets()
        Dim args = New Object() {1}
        Dim attribute As New ProbeAccessible("Some.Type", ResolverTarget.Field, "m_value", args)
        Assert.Equal("Some.Type", attribute.TypeName)
        Assert.Equal(ResolverTarget.Field, attribute.TargetType)
        Assert.Equal("m_value", attribute.TargetName)
        Assert.Equal(BindingFlags.NonPublic, attribute.InvokeAttributes)
        ' Assert.Same checks that the attribute keeps the very array it was given.
        Assert.Same(args, attribute.Parameters)
        ' The cast value is expected to lie outside ResolverTarget's defined members, so the
        ' constructor must reject it.
        Assert.Throws(Of InvalidEnumArgumentException)(Function() New ProbeAccessible("T", CType(7, ResolverTarget), "x", Nothing))
        Assert.Throws(Of ArgumentException)(Function() New ProbeAccessible("T", ResolverTarget.Method, "", Nothing))
        Assert.Throws(Of ArgumentNullException)(Sub() attribute.TargetName = Nothing)
    End Sub

    <Fact>
    Public Sub LocalizedStringTableKeepsAStringPerCulture()
        Dim english = CultureInfo.GetCultureInfo("en-US"), german = CultureInfo.GetCultureInfo("de-DE")
        Dim table As New LocalizedStringTable()
        ' Entries are keyed by name and culture together, so "greeting" can hold one string for
        ' en-US and another for de-DE.
        table.Add("greeting", english, New Text("Hello", english))
        table.Add("greeting", german, New Text("Hallo", german))
        Assert.Equal("Hello", table("greeting", english).Value)
        Assert.Equal("Hallo", table("greeting", german).ToString())
        Assert.True(table.Contains("greeting", german))
        ' A culture with no entry yields Nothing rather than an exception.
        Assert.Null(table("greeting", CultureInfo.GetCultureInfo("fr-FR")))
        ' Add refuses a name and culture pair that already exists, while assigning through the
        ' indexer replaces the entry.
        Assert.Throws(Of ArgumentException)(Sub() table.Add("greeting", german, New Text("Servus", german)))
        table("greeting", german) = New Text("Servus", german)
        Assert.Equal("Servus", table("greeting", german).Value)
        Assert.Throws(Of ArgumentNullException)(Sub() table("greeting", CultureInfo.GetCultureInfo("fr-FR")) = New Text("Salut", english))
        table.Remove("greeting", english)
        Assert.False(table.Contains("greeting", english))
        ' Two separately built Text objects with the same value and culture must land on the same
        ' Hashtable key, so LocalizedString has to make them equal and hash them alike.
        Dim seen As New Hashtable()
        seen(New Text("Hello", english)) = 1
        Assert.True(seen.ContainsKey(New Text("Hello", english)))
    End Sub

    <Fact>
    Public Sub InvokerFormRunsTheMethodWhileItIsShown()
        Dim owner As New Worker()
        Using form As New AsyncInvokerForm()
            ' The method runs while the form is shown, and its result, 7 squared, is returned from
            ' InvokeAsyncMethod.
            Assert.Equal(49, form.InvokeAsyncMethod(owner, New Func(Of Object, Object)(AddressOf owner.Square), 7))
            Assert.Equal("7!", form.InvokeAsyncMethod(owner, New Func(Of Object, Object)(Function(x) CStr(x) & "!"), 7))
        End Using
        Using form As New AsyncInvokerForm()
            ' An exception thrown inside the invoked method is expected to come out of
            ' InvokeAsyncMethod with its original type and message.
            Dim thrown = Assert.Throws(Of ApplicationException)(Function() form.InvokeAsyncMethod(owner, New Func(Of Object, Object)(AddressOf owner.Broken), "x"))
            Assert.Equal("broken x", thrown.Message)
        End Using
        Using form As New AsyncInvokerForm()
            Dim driver As New FormDriver()
            ' The driver shows the form through InvokeAsyncMethod. Its one step returns False
            ' until the form is visible and then closes it while Waits is still blocked. That
            ' close is expected to end the call with CancelledOperationException.
            Assert.Throws(Of CancelledOperationException)(
                Sub() driver.Run(Function() form.InvokeAsyncMethod(owner, New Func(Of Object, Object)(AddressOf owner.Waits), 1),
                                 Function()
                                     If Not form.Visible Then Return False
                                     form.Close()
                                     Return True
                                 End Function))
        End Using
    End Sub

    <System.Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Shared Function XSetInputFocus(ByVal display As IntPtr, ByVal window As IntPtr, ByVal revertTo As Integer, ByVal time As IntPtr) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Shared Function XSync(ByVal display As IntPtr, ByVal discard As Boolean) As Integer
    End Function

    <Fact>
    Public Sub WindowsHandOutTheirHandles()
        ' WindowWrapper hands back the handle it was built with, unchanged.
        Assert.Equal(New IntPtr(1234), New WindowWrapper(New IntPtr(1234)).Handle)
        Using form As New Form()
            form.Show()
            Application.DoEvents()
            ' Focus is moved to the form with the windowing library's own call, and XSync waits
            ' until the server has processed it, so ActiveWindow.Current reads the settled state.
            Dim display = XOpenDisplay(IntPtr.Zero)
            XSetInputFocus(display, form.Handle, 2, IntPtr.Zero)
            XSync(display, False)
            Assert.Equal(form.Handle, ActiveWindow.Current.Handle)
        End Using
    End Sub
End Class

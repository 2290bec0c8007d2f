Option Explicit On
Option Strict On

Imports System
Imports System.Threading
Imports System.Collections
Imports System.Windows.Forms

Namespace RenroNor.Windows.Forms

    ''' <summary>
    ''' Represents special form that supports asynchronous method invokes.
    ''' </summary>
    Partial Public Class AsyncInvokerForm
        Implements IProgress

        ''' <summary>
        ''' Invokes the inside method body that represents by delegate which has been received with the 
        ''' owner window specification.
        ''' </summary>
        ''' <param name="owner">
        ''' The <see cref="IWin32Window" /> that represents the owner window.
        ''' </param>
        ''' <param name="method">
        ''' The <see cref="Delegate"/> that indicates method to be invoked .
        ''' </param>
        ''' <param name="arguments">
        ''' The array of arguments being passed to invoked delegate.
        ''' </param>
        ''' <returns>
        ''' The value returned from the specific method proceed into this form instance.
        ''' </returns>
        ''' <exception cref="ArgumentNullException">
        ''' <paramref name="method" /> is a <c>null</c> reference.
        ''' </exception>
        ''' <exception cref="Exception">
        ''' An original exception that thrown inside the method implementation within.
        ''' </exception>
        ''' <exception cref="CancelledOperationException">
        ''' An operation was aborted.
        ''' </exception>
        Public Overridable Function InvokeAsyncMethod( _
             ByVal owner As IWin32Window, _
             ByVal method As [Delegate], _
             ByVal ParamArray arguments() As Object) As Object

            ' owner may be Nothing; only the method is required.
            If (method Is Nothing) Then Throw New ArgumentNullException("method")

            '' Initialize the internal delegate which will be invoked.
            m_owner = owner
            ' State is reset on every call, so a result or exception from an earlier run never
            ' leaks into this one.
            m_method = method
            m_arguments = arguments

            ''Initialize the other membres of an AsyncInvokerForm instance.
            m_result = Nothing : m_exception = Nothing : m_finished = False

            '' Initialize new thread that will operate on the specific method.
            Dim begin As New ThreadStart(AddressOf WorkerThreadStart)
            Dim worker As New Thread(begin)
            ' The apartment must be set before Start is called.
            worker.ApartmentState = ApartmentState.STA ''(required by some UI local apps)
            ' The worker starts before ShowDialog, which blocks until the worker closes the form
            ' or the user closes it first; m_finished tells the two cases apart. The window handle
            ' is made first, so the worker's closing Invoke always finds it.
            If Not IsHandleCreated Then CreateHandle()
            worker.Start()

            '' Display this form dialog that will be closed after final state of the complete 
            '' proceed operation.
            ShowDialog(owner)

            '' When method proceed has been finished check the operation 
            '' state and whether any exceptions was thrown.
            If (m_finished) Then
                ' An exception raised in the worker is rethrown here, on the caller's thread.
                If (Not m_exception Is Nothing) Then Throw m_exception
                Return m_result
            Else
                '' The operation has been cancelled.
                '' Abort the worker thread 'cause it is no longer needed.
                worker.Abort() : worker.Join()

                Throw New CancelledOperationException
            End If

        End Function

        ''' <summary>
        ''' Runs on the worker thread. Whatever the outcome, it marks the run finished before
        ''' closing the form, so ShowDialog returns with m_finished already True.
        ''' </summary>
        Private Sub WorkerThreadStart()
            Try
                Try
                    m_result = m_method.DynamicInvoke(m_arguments)
                Catch thrown As Exception
                    ''We need to obtain the INNER exception if 
                    ''we're getting an TargetInvocationException.
                    If (TypeOf thrown Is System.Reflection.TargetInvocationException AndAlso Not thrown.InnerException Is Nothing) Then
                        ''Note that we lose the original stack trace (current practice).
                        m_exception = thrown.InnerException
                    Else
                        m_exception = thrown
                    End If
                End Try
            Finally
                '' Raise "flag" to denote that worker thread is complete.
                m_finished = True
                '' Close the form by generating a Close() call (the Close() call must toss 
                '' back into the user-intreractive thread). An aborted worker leaves it, as the
                '' form was closed first.
                If (Thread.CurrentThread.ThreadState And ThreadState.AbortRequested) = 0 Then Invoke(New MethodInvoker(AddressOf Close))
            End Try
        End Sub


        ''' <summary>
        ''' Performs no action.
        ''' </summary>
        ''' <param name="step"></param>
        Public Overridable Sub PerformStep(ByVal [step] As Object) Implements IProgress.PerformStep
        End Sub


#Region "Methods invocation related Members."
        Private m_owner As IWin32Window

        Private m_method As [Delegate]

        Private m_arguments() As Object

        Private m_result As Object

        Private m_exception As Exception

        Private m_finished As Boolean
#End Region

        Public Sub New()
            '' Required by Windows Form Designer.
            Me.InitializeComponent()
        End Sub

    End Class

End Namespace

Option Explicit On 
Option Strict On

Imports System
Imports System.Threading

Namespace RenroNor

    ''' <summary>
    ''' Invoking event subscribers on the thread pool.  There should be no
    ''' return values, out args or ref args.  Exceptions that go unhandled
    ''' will crash the AppDomain, so operations should be wrapped in 
    ''' try/catch as appropriate.
    ''' </summary>
    Class AsyncEvents

        ''' <summary>
        ''' Fires the specific event from the specific delegate in a new thread.
        ''' </summary>
        ''' <param name="del">The delegate that represent an event delegate implementation.</param>
        ''' <param name="args">The array of arguments that will be send into delegate's parameters.</param>
        Public Shared Sub Fire(ByVal del As [Delegate], ByVal ParamArray args() As Object)
            ' Returns at once. The delegate and arguments are captured in an Invocation and run
            ' later on a pool thread.
            ThreadPool.QueueUserWorkItem(mediator, New Invocation(del, args))
        End Sub

        ''' <summary>
        ''' Invokes the event from the <see cref="WaitCallback" /> delegate pattern.
        ''' </summary>
        ''' <param name="value">The invocation task which will be passed into method call.</param>
        Private Shared Sub DynamicInvokeMediator(ByVal value As Object)
            Dim invocation As Invocation = CType(value, Invocation)
            ' Runs every subscriber of a multicast delegate in order on that thread. An exception
            ' from any of them stops the remaining subscribers and goes unhandled.
            invocation.Method.DynamicInvoke(invocation.Arguments)
        End Sub

        ''' <summary>
        ''' A callback delegate used to invoke the method in a new thread.
        ''' </summary>
        Private Shared mediator As WaitCallback = AddressOf DynamicInvokeMediator

        ''' <summary>
        ''' Represents an invocation task.
        ''' </summary>
        ''' <remarks>
        ''' Consists of two parts: a method to call and a list of arguments.
        ''' </remarks>
        Friend NotInheritable Class Invocation

            ''' <summary>
            ''' args is kept by reference, so changes made to the array before the work item runs
            ''' are seen by the subscribers.
            ''' </summary>
            Public Sub New(ByVal del As [Delegate], ByVal args() As Object)
                Me.Method = del
                Me.Arguments = args
            End Sub

            Public ReadOnly Method As [Delegate]

            Public ReadOnly Arguments() As Object

        End Class

    End Class


End Namespace

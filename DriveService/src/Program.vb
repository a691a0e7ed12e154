Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Threading

Module Program

    Public ServiceHost As ServiceHost

    ''' <summary>
    ''' Opens the WCF host (address and binding in App.config) on the calling thread, whose Windows
    ''' Forms context then runs every operation, so the ComConfig dialog shows on that thread.
    ''' </summary>
    Public Sub OpenServiceHost()
        ' The Forms context is installed before the host is built so that
        ' SynchronizationContext.Current, read on the next lines, is a Windows Forms context for
        ' this thread rather than Nothing.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ServiceHost = New ServiceHost(GetType(AllDriveServices))
        ' This instance has no inner invoker because it serves only as the service behaviour; its
        ' ApplyDispatchBehavior makes the per-operation instances that carry the real invokers.
        ServiceHost.Description.Behaviors.Add(New FormsThreadInvoker(SynchronizationContext.Current, Nothing))
        ServiceHost.Open()
    End Sub

    ''' <summary>
    ''' Sends each operation to the Windows Forms context, as WCF does on Windows. Mono's WCF leaves
    ''' that context unused and runs operations on pool threads, away from the dialog's thread.
    ''' </summary>
    Private Class FormsThreadInvoker
        Implements IServiceBehavior, IOperationInvoker

        Private ReadOnly Context As SynchronizationContext
        Private ReadOnly Inner As IOperationInvoker

        Public Sub New(ByVal Context As SynchronizationContext, ByVal Inner As IOperationInvoker)
            Me.Context = Context
            Me.Inner = Inner
        End Sub

        Public Sub ApplyDispatchBehavior(ByVal Description As ServiceDescription, ByVal Host As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
            For Each Dispatcher As ChannelDispatcher In Host.ChannelDispatchers
                For Each Endpoint As EndpointDispatcher In Dispatcher.Endpoints
                    For Each Operation As DispatchOperation In Endpoint.DispatchRuntime.Operations
                        ' Every operation of every endpoint gets its own wrapper, keeping the
                        ' invoker it replaces as Inner, so each call still ends up in the original
                        ' WCF invoker.
                        Operation.Invoker = New FormsThreadInvoker(Context, Operation.Invoker)
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Called on a WCF pool thread; Context.Send blocks that thread until the delegate has run
        ''' on the Forms thread, so operations run one at a time on that thread, and the result and
        ''' out values are carried back through the locals.
        ''' </summary>
        Public Function Invoke(ByVal Instance As Object, ByVal Inputs() As Object, ByRef Outputs() As Object) As Object Implements IOperationInvoker.Invoke
            Dim Result As Object = Nothing, Results() As Object = Nothing
            Dim Caller As OperationContext = OperationContext.Current
            Context.Send(Sub(State)
                             ' OperationContext.Current is per thread, so the caller's context is
                             ' reinstated on the Forms thread; operations that read it there would
                             ' otherwise find none.
                             Using New OperationContextScope(Caller)
                                 Result = Inner.Invoke(Instance, Inputs, Results)
                             End Using
                         End Sub, Nothing)
            Outputs = Results
            Return Result
        End Function

        Public Function AllocateInputs() As Object() Implements IOperationInvoker.AllocateInputs
            Return Inner.AllocateInputs()
        End Function

        ''' <summary>
        ''' True makes the dispatcher call Invoke only, so InvokeBegin and InvokeEnd are never
        ''' reached.
        ''' </summary>
        Public ReadOnly Property IsSynchronous As Boolean Implements IOperationInvoker.IsSynchronous
            Get
                Return True
            End Get
        End Property

        Public Function InvokeBegin(ByVal Instance As Object, ByVal Inputs() As Object, ByVal Callback As AsyncCallback, ByVal State As Object) As IAsyncResult Implements IOperationInvoker.InvokeBegin
            Throw New NotSupportedException()
        End Function

        Public Function InvokeEnd(ByVal Instance As Object, ByRef Outputs() As Object, ByVal Result As IAsyncResult) As Object Implements IOperationInvoker.InvokeEnd
            Throw New NotSupportedException()
        End Function

        Public Sub AddBindingParameters(ByVal Description As ServiceDescription, ByVal Host As ServiceHostBase, ByVal Endpoints As ObjectModel.Collection(Of ServiceEndpoint), ByVal Parameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
        End Sub

        Public Sub Validate(ByVal Description As ServiceDescription, ByVal Host As ServiceHostBase) Implements IServiceBehavior.Validate
        End Sub
    End Class

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for the thread that owns the dialog.
    ''' </summary>
    <STAThread()>
    Public Sub Main()
        Application.EnableVisualStyles()
        OpenServiceHost()
        ' The host is closed when the message loop ends.
        AddHandler Application.ApplicationExit, Sub() ServiceHost.Close()
        ' Run without a form pumps messages on this thread until the application exits; every
        ' Context.Send from Invoke waits for this loop, so no operation runs before it starts.
        Application.Run()
    End Sub

End Module

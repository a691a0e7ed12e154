<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's start as Sub Main does: the WCF host opened on a Windows Forms thread whose
''' message loop then runs. UiContext posts work to that thread.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public Shared UiContext As SynchronizationContext

    Public Sub New()
        Dim Ready As New ManualResetEvent(False)
        Dim Failure As Exception = Nothing
        ' the data folder an installer leaves beside the program
        Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DriveStudio", "DriveServer"))
        Dim UiThread As New Thread(Sub()
                                       Try
                                           OpenServiceHost()
                                           UiContext = SynchronizationContext.Current
                                           ' the dialog belongs to this thread, as in the program
                                           FenetreComConfig.Text = FenetreComConfig.Text
                                       Catch Ex As Exception
                                           Failure = Ex
                                       End Try
                                       Ready.Set()
                                       If Failure Is Nothing Then Application.Run()
                                   End Sub)
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.IsBackground = True
        UiThread.Start()
        Ready.WaitOne()
        If Failure IsNot Nothing Then Throw New InvalidOperationException("The service did not start", Failure)
    End Sub

    Public Shared Function OnUi(Of T)(ByVal Work As Func(Of T)) As T
        Dim Result As T
        UiContext.Send(Sub(State) Result = Work(), Nothing)
        Return Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ServiceHost.Abort()
    End Sub
End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class

''' <summary>
''' A WCF client of the running service, recording its callbacks.
''' </summary>
Public Class Client
    Implements IDriveCallbackService, IDisposable

    Public ReadOnly Notifications As New List(Of String)
    Public ReadOnly Progress As New List(Of Integer())
    Public Factory As DuplexChannelFactory(Of IDriveService)
    Public Service As IDriveService
    Public Number As Short

    Public Sub New(Optional ByVal WithNotification As Boolean = False, Optional ByVal Register As Boolean = True)
        ' Mono's net.tcp now and then never answers a session's opening: open again
        For Attempt = 1 To 3
            Factory = New DuplexChannelFactory(Of IDriveService)(New InstanceContext(Me), New NetTcpBinding(SecurityMode.None),
                                                               ServiceHost.Description.Endpoints(0).Address)
            Service = Factory.CreateChannel()
            If Tasks.Task.Run(Sub() CType(Service, ICommunicationObject).Open()).Wait(5000) Then Exit For
            Factory.Abort()
        Next
        If Register Then Number = Service.Fct_AddClientReference(WithNotification)
    End Sub

    Public Sub Sub_ServerNotification(ByVal NotificationType As Short, ByVal Param1 As String, ByVal Param2 As String) Implements IDriveCallbackService.Sub_ServerNotification
        SyncLock Notifications
            Notifications.Add(NotificationType & " " & Param1 & " " & Param2)
        End SyncLock
    End Sub

    Public Sub Sub_ServerCommandProgress(ByVal TotalBytes As Integer, ByVal BytesRemaining As Integer) Implements IDriveCallbackService.Sub_ServerCommandProgress
        SyncLock Progress
            Progress.Add({TotalBytes, BytesRemaining})
        End SyncLock
    End Sub

    ''' <summary>Waits for one-way callbacks to arrive.</summary>
    Public Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim Limit As DateTime = DateTime.Now.AddSeconds(10)
        While Not Condition() And DateTime.Now < Limit
            Thread.Sleep(20)
        End While
    End Sub

    Public Function Read(ByVal NodeID As Short, ByVal Index As String, ByVal SubIndex As String, ByRef Data() As Byte) As Integer
        Return Service.Fct_ReadPort(Number, NodeID, Index, SubIndex, Data, 1)
    End Function

    Public Function Write(ByVal NodeID As Short, ByVal Index As String, ByVal SubIndex As String, ByVal Data() As Byte) As Integer
        Return Service.Fct_WritePort(Number, NodeID, Index, SubIndex, Data, 1)
    End Function

    ''' <summary>Writes 6040 and reads it back, then reads the segmented 1008 with its progress.</summary>
    Public Sub ReadsBackExpeditedAndSegmented(ByVal ControlWord() As Byte)
        Dim Data() As Byte = Nothing
        Assert.Equal(1, Write(1, "6040", "0", ControlWord))
        Assert.Equal(1, Read(1, "6040", "0", Data))
        Assert.Equal(ControlWord, Data)

        Assert.Equal(1, Read(1, "1008", "0", Data))
        Dim Name As String = Text.Encoding.ASCII.GetString(Data)
        Assert.StartsWith("Stand-in drive", Name)
        WaitFor(Function() Progress.Count >= 2)
        Assert.Equal({Name.Length, Name.Length - 7}, Progress(0))
        Assert.Equal({Name.Length, 0}, Progress(Progress.Count - 1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' a dialog left open by a failed test would hold its caller's session
        ServiceFixture.UiContext.Send(Sub(State) If FenetreComConfig.Visible Then FenetreComConfig.Close(), Nothing)
        If Number > 0 Then Service.Fct_RemoveClientReference(Number)
        Factory.Abort()
    End Sub
End Class

Imports System.Text

<Collection("Service")>
Public Class ServiceTests

    ''' <summary>
    ''' The connect call goes through OnUi so that it runs on the fixture's message-loop thread,
    ''' which owns the configuration dialog; its Boolean result tells whether the peripheral came
    ''' up.
    ''' </summary>
    Public Shared Function ConnectCan() As Boolean
        Return ServiceFixture.OnUi(Function() CAN_IXXAT_Connect())
    End Function

    <Fact>
    Public Sub RegistersTenClientsAndTheLastOutResetsTheServer()
        Dim Clients As New List(Of Client)
        For i = 1 To 10
            Clients.Add(New Client())
            Assert.Equal(CShort(i), Clients(i - 1).Number)
        Next
        Assert.True(InitializedServer)
        Using Eleventh As New Client()
            Assert.Equal(0S, Eleventh.Number)
        End Using
        ' A simulated device on node 5 and a connected CAN peripheral give the server state that
        ' the last client's departure must clear; the asserts after the loop check it.
        Clients(0).Service.Sub_StartDeviceSimul(5, "sim")
        Assert.True(ConnectCan())

        ' Each Dispose removes one reference; only after the tenth do InitializedServer,
        ' NbClients, the peripheral state and the first simulated slot go back to their reset
        ' values.
        For Each Registered In Clients
            Registered.Dispose()
        Next
        Assert.False(InitializedServer)
        Assert.Equal(0, NbClients)
        Assert.Equal(IDriveService.PeripheralState.NotConnected, CType(CommunicationConfig.PeripheralState, IDriveService.PeripheralState))
        Assert.Equal(0S, SimulDeviceList(0).NodeID)
    End Sub

    <Fact>
    Public Sub ReadsServerFeatures()
        Using Reader As New Client()
            Assert.Equal(1UI, Reader.Service.Fct_ReadServerFeatures())
        End Using
    End Sub

    <Fact>
    Public Sub NotifiesOnlyClientsThatAskedEvenPastAFailingOne()
        ' Gone asks for notifications and then its channel is aborted, so the broadcast includes a
        ' dead callback; Listener still receiving shows that failure does not stop delivery to the
        ' others.
        Dim Gone As New Client(True)
        Gone.Factory.Abort()
        Using Silent As New Client(False), Listener As New Client(True)
            ' Silent registered with WithNotification False, so it sends the broadcast but gets
            ' nothing back.
            Silent.Service.Sub_NotifyAllClients(7, "drive", "ready")
            ' Notifications arrive as one-way callbacks, so the test polls for up to ten seconds
            ' before asserting.
            Client.WaitFor(Function() Listener.Notifications.Count > 0)
            Assert.Equal({"7 drive ready"}, Listener.Notifications)
            Assert.Empty(Silent.Notifications)
            ' Gone is never disposed and its factory is already aborted, so its reference is
            ' removed through another client.
            Silent.Service.Fct_RemoveClientReference(Gone.Number)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTheConfigurationOfTheConnectedPeripheral()
        Using Reader As New Client()
            Assert.True(ConnectCan())
            Dim ComType As SByte, ComInfos As String = Nothing, ComState As SByte
            Reader.Service.Sub_ReadCommConfig(ComType, ComInfos, ComState)
            Assert.Equal(IDriveService.PeripheralTypes.IXXAT_CAN, CType(ComType, IDriveService.PeripheralTypes))
            Assert.Equal("USB-to-CAN stand-in, 500 kBit/s", ComInfos)
            Assert.Equal(IDriveService.PeripheralState.Connected, CType(ComState, IDriveService.PeripheralState))
            ' Tests in the collection share one server and run one at a time, so the peripheral is
            ' stopped to leave the next test disconnected.
            Reader.Service.Sub_StopPeripheral()
        End Using
    End Sub

    <Fact>
    Public Sub StopPeripheralDisconnects()
        Using Stopper As New Client()
            Assert.True(ConnectCan())
            Stopper.Service.Sub_StopPeripheral()
            Assert.Equal(IDriveService.PeripheralState.NotConnected, CType(CommunicationConfig.PeripheralState, IDriveService.PeripheralState))
            Assert.Equal("", CommunicationConfig.PeripheralInfos)
            Dim Data() As Byte = Nothing
            Assert.Equal(AllDriveServices.ServerReturnCode.ServerError, CType(Stopper.Read(1, "6040", "0", Data), AllDriveServices.ServerReturnCode))
        End Using
    End Sub

    <Fact>
    Public Sub SimulatedDeviceReadsItsParameterFiles()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "simul" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "USER_PAR.TXT"), "0x6040,0=0x1234 ; user value" & vbCrLf & "; 0x2001,0=0x07" & vbCrLf)
        File.WriteAllText(Path.Combine(Folder, "TEMPLATE.TXT"), "0x6040,0=0x9999" & vbCrLf & "24698,0=1000" & vbCrLf & "0x1008,0=""ABC""" & vbCrLf)
        File.WriteAllText(Path.Combine(Folder, "DRIVEPAR.TXT"), "0x607A,0=0x55 ; 0x2000,1=0x05" & vbCrLf)
        Dim Data() As Byte = Nothing
        Using Simul As New Client()
            Simul.Service.Sub_StartDeviceSimul(5, Folder)
            ' USER_PAR's 0x1234 wins over TEMPLATE's 0x9999 for 6040, and the value comes back low
            ' byte first: 34 12.
            Assert.Equal(1, Simul.Read(5, "6040", "0", Data))
            Assert.Equal(New Byte() {&H34, &H12}, Data)
            ' 24698 decimal is 0x607A, so TEMPLATE's 1000 (0x03E8, read as E8 03) wins over
            ' DRIVEPAR's 0x55.
            Simul.Read(5, "607A", "0", Data)
            Assert.Equal(New Byte() {&HE8, &H3}, Data)
            Simul.Read(5, "1008", "0", Data)
            Assert.Equal(Encoding.ASCII.GetBytes("ABC"), Data)
            ' The 2000,1 entry written after the semicolon on the DRIVEPAR line is still read,
            ' giving one byte 5.
            Simul.Read(5, "2000", "1", Data)
            Assert.Equal(New Byte() {5}, Data)
            ' The 0x2001 line in USER_PAR starts with a semicolon, and the read returns one zero
            ' byte.
            Simul.Read(5, "2001", "0", Data)
            Assert.Equal(New Byte() {0}, Data)
            Assert.Equal(1, Simul.Write(5, "6040", "0", New Byte() {1, 2}))

            Simul.Service.Sub_StopDeviceSimul(5)
            ' Stopping node 5 frees the first simulated slot, and reads of that node then return
            ' ServerError.
            Assert.Equal(0S, SimulDeviceList(0).NodeID)
            Assert.Equal(AllDriveServices.ServerReturnCode.ServerError, CType(Simul.Read(5, "6040", "0", Data), AllDriveServices.ServerReturnCode))
        End Using
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub BusyServerRefusesCommands()
        Using Busy As New Client()
            ' The shared busy flag makes both calls answer 2; Finally clears it so later tests in
            ' the collection are not refused.
            CommandeEnCours = True
            Try
                Dim Data() As Byte = {1}
                Assert.Equal(2, Busy.Read(5, "6040", "0", Data))
                Assert.Equal(2, Busy.Write(5, "6040", "0", Data))
            Finally
                CommandeEnCours = False
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CanReadsAndWritesExpeditedAndSegmentedWithProgress()
        Using Can As New Client(True)
            Assert.True(ConnectCan())
            Can.ReadsBackExpeditedAndSegmented(New Byte() {&HF, 0})
            Dim Data() As Byte = Nothing

            ' Sixty bytes holding 0 to 59 exceed what an expedited transfer carries, so the round
            ' trip on 2000,1 is segmented and must keep every byte in order.
            Dim Long60(59) As Byte
            For i = 0 To 59
                Long60(i) = i
            Next
            Assert.Equal(1, Can.Write(1, "2000", "1", Long60))
            Can.Read(1, "2000", "1", Data)
            Assert.Equal(Long60, Data)
            Can.Service.Sub_StopPeripheral()
        End Using
    End Sub

    <Fact>
    Public Sub CanAbortReturnsTheDeviceCode()
        Using Can As New Client()
            Assert.True(ConnectCan())
            Dim Data() As Byte = Nothing
            ' Object 1234 makes the device abort, and both the read and the write return that
            ' abort code itself rather than 1 or 2.
            Assert.Equal(&H6020000, Can.Read(1, "1234", "0", Data))
            Assert.Equal(&H6020000, Can.Write(1, "1234", "0", New Byte() {1}))
            Can.Service.Sub_StopPeripheral()
        End Using
    End Sub

End Class

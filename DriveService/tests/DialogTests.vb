Imports System.Threading.Tasks

''' <summary>
''' The xUnit collection keeps these tests from running in parallel with the other Service tests,
''' since they share one service and one dialog form.
''' </summary>
<Collection("Service")>
Public Class DialogTests

    Private Shared Function OnUi(Of T)(ByVal Work As Func(Of T)) As T
        Return ServiceFixture.OnUi(Work)
    End Function

    Friend Shared Sub Ui(ByVal Work As Action)
        ' Send runs the work on the Forms thread and returns only when it has finished, so
        ' assertions made after Ui see its effects.
        ServiceFixture.UiContext.Send(Sub(State) Work(), Nothing)
    End Sub

    Friend Shared Sub Click(ByVal Button As Object)
        ' Button is an Object, so PerformClick is bound late and the same helper clicks radio
        ' buttons and push buttons alike.
        Ui(Sub() Button.PerformClick())
    End Sub

    ''' <summary>A client's Fct_CommConfig, running until the dialog closes: {state, type, description}.</summary>
    Friend Shared Function ShowDialog(ByVal Caller As Client) As Task(Of Object())
        ' shown once the dialog has loaded and become visible
        Dim Opened As New ManualResetEvent(False)
        ' VisibleChanged also fires on hiding, so Opened is set only when the form has become
        ' visible; the handler is added before the call starts so the showing cannot be missed.
        Dim Handler As EventHandler = Sub(Sender, E) If FenetreComConfig.Visible Then Opened.Set()
        Ui(Sub() AddHandler FenetreComConfig.VisibleChanged, Handler)
        ' Fct_CommConfig returns only when the dialog closes, so it runs on a pool thread while
        ' the test drives the dialog from here.
        Dim Shown = Task.Run(Function()
                                 Dim ComType As SByte, ComInfos As String = Nothing
                                 Dim State As SByte = Caller.Service.Fct_CommConfig(Caller.Number, ComType, ComInfos, 3)
                                 Return New Object() {State, ComType, ComInfos}
                             End Function)
        Assert.True(Opened.WaitOne(10000))
        ' Removed so that a later ShowDialog is not signalled by this handler.
        Ui(Sub() RemoveHandler FenetreComConfig.VisibleChanged, Handler)
        Return Shown
    End Function

    Private Shared Sub CloseDialog(ByVal Shown As Task(Of Object()))
        ' A successful Start already hides the dialog, so Close is clicked only if it is still
        ' showing; then the client's call must return within five seconds.
        Ui(Sub() If FenetreComConfig.Visible Then FenetreComConfig.Btn_Close.PerformClick())
        Assert.True(Shown.Wait(5000))
    End Sub

    Private Shared Function SavedFile() As String
        Return Path.Combine(AllUsersDataPath, "DriveStudio", "DriveServer", "LastPeripheral.xml")
    End Function

    <Fact>
    Public Sub OpensWithSerialAndNoEthercatAndRefusesASecondCaller()
        Using First As New Client(), Second As New Client()
            ' Without a saved setup the dialog opens with its serial defaults.
            File.Delete(SavedFile())
            Dim Shown = ShowDialog(First)
            ' shown by the Forms thread, whatever thread the call came in on
            Assert.False(OnUi(Function() FenetreComConfig.InvokeRequired))
            Assert.True(OnUi(Function() FenetreComConfig.Opt_Serial.Checked And FenetreComConfig.GB_Serial.Visible))
            Assert.False(OnUi(Function() FenetreComConfig.Opt_Ethercat.Visible))
            ' the row of the hidden option is taken out of the frame
            Assert.True(OnUi(Function() FenetreComConfig.GB_CommunicationType.Height < FenetreComConfig.Opt_Ethercat.Bottom))

            Dim ComType As SByte, ComInfos As String = Nothing
            ' While the first client's dialog is open, a second Fct_CommConfig returns -1 straight
            ' away.
            Assert.Equal(-1, Second.Service.Fct_CommConfig(Second.Number, ComType, ComInfos, 3))
            CloseDialog(Shown)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingCanShowsItsGroupAndRefreshFillsItsLists()
        Using Chooser As New Client()
            Dim Shown = ShowDialog(Chooser)
            Click(FenetreComConfig.Opt_CanIxxat)
            Assert.True(OnUi(Function() FenetreComConfig.GB_CanIXXAT.Visible And Not FenetreComConfig.GB_Serial.Visible))
            Ui(Sub()
                   ' Emptying both lists means the assertions below can pass only if Refresh fills
                   ' them again.
                   FenetreComConfig.CboSelectIXXATInterface.Items.Clear()
                   FenetreComConfig.CboSelectIXXATSpeed.Items.Clear()
               End Sub)
            Click(FenetreComConfig.Btn_RefreshIXXAT)
            Assert.Equal("USB-to-CAN stand-in", OnUi(Function() FenetreComConfig.CboSelectIXXATInterface.Text))
            ' Eight rates, the same count as CanSpeeds in the IXXAT module.
            Assert.Equal(8, OnUi(Function() FenetreComConfig.CboSelectIXXATSpeed.Items.Count))
            Click(FenetreComConfig.Opt_Serial)
            Assert.True(OnUi(Function() FenetreComConfig.GB_Serial.Visible And Not FenetreComConfig.GB_CanIXXAT.Visible))
            CloseDialog(Shown)
        End Using
    End Sub

    <Fact>
    Public Sub CanStartConnectsSavesAndIsRestoredThenStops()
        Using User As New Client()
            Dim Shown = ShowDialog(User)
            Click(FenetreComConfig.Opt_CanIxxat)
            ' Start connects and hides the dialog, which completes the pending call.
            Ui(Sub() FenetreComConfig.CboSelectIXXATSpeed.Text = "250")
            Click(FenetreComConfig.Btn_StartStopCOM)
            Assert.Equal("USB-to-CAN stand-in, 250 kBit/s", CommunicationConfig.PeripheralInfos)
            Assert.True(Shown.Wait(5000))
            ' State 1 is Connected and type 1 is IXXAT_CAN in the contract's enums.
            Assert.Equal(1S, CShort(Shown.Result(0)))
            Assert.Equal(1S, CShort(Shown.Result(1)))
            Assert.Equal("USB-to-CAN stand-in, 250 kBit/s", Shown.Result(2))
            Assert.True(File.Exists(SavedFile()))

            ' shown again: the saved setup comes back, and Stop communication disconnects
            Ui(Sub() FenetreComConfig.CboSelectIXXATSpeed.Text = "1000")
            Shown = ShowDialog(User)
            Assert.True(OnUi(Function() FenetreComConfig.Opt_CanIxxat.Checked))
            Assert.Equal("USB-to-CAN stand-in", OnUi(Function() FenetreComConfig.CboSelectIXXATInterface.Text))
            Assert.Equal("250", OnUi(Function() FenetreComConfig.CboSelectIXXATSpeed.Text))
            ' The CAN group stays locked while connected; clicking Start/Stop now disconnects,
            ' unlocks the group and restores the Start caption.
            Assert.False(OnUi(Function() FenetreComConfig.GB_CanIXXAT.Enabled))
            Click(FenetreComConfig.Btn_StartStopCOM)
            Assert.True(OnUi(Function() FenetreComConfig.GB_CanIXXAT.Enabled))
            Assert.Equal("Start the peripheral", OnUi(Function() FenetreComConfig.Btn_StartStopCOM.Text))
            CloseDialog(Shown)
            ' 0 is NotConnected, the state after the stop.
            Assert.Equal(0S, CShort(Shown.Result(0)))
        End Using
    End Sub

    <Fact>
    Public Sub FailedStartLeavesTheDialogOpenAndUnlocked()
        Using User As New Client()
            Dim Shown = ShowDialog(User)
            Click(FenetreComConfig.Opt_CanIxxat)
            ' With no card selected, reading the Tag array at index -1 throws inside
            ' CAN_IXXAT_Connect, which resets the configuration and returns False, so the dialog
            ' stays open.
            Ui(Sub() FenetreComConfig.CboSelectIXXATInterface.SelectedIndex = -1)
            Click(FenetreComConfig.Btn_StartStopCOM)
            Assert.True(OnUi(Function() FenetreComConfig.Visible And FenetreComConfig.GB_CanIXXAT.Enabled))
            CloseDialog(Shown)
            ' -1 is the Unknown state that the failed connect leaves behind.
            Assert.Equal(-1S, CShort(Shown.Result(0)))
        End Using
    End Sub

End Class

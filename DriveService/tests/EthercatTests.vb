Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' The dialog never offers EtherCAT (IsthercatAutorized is False), so these start behind that
''' check: EthercatManagement's own functions in the service, then the service as a client uses it.
''' </summary>
<Collection("Service")>
Public Class EthercatTests
    Implements IDisposable

    Private Const ShellFolders As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"
    ''' <summary>
    ''' Records whether the key existed, so Dispose removes only a key this constructor created.
    ''' </summary>
    Private ReadOnly HadShellFolders As Boolean

    Public Sub New()
        ' the shared data folder Windows keeps in the registry, which the adapter listing checks
        Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey(ShellFolders)
            HadShellFolders = Key IsNot Nothing
        End Using
        ' CreateSubKey opens the key or makes it; an existing Common AppData value is kept, and a
        ' missing one is pointed at the test binaries' folder.
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(ShellFolders)
            If Key.GetValue("Common AppData") Is Nothing Then Key.SetValue("Common AppData", AppDomain.CurrentDomain.BaseDirectory)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The False argument makes deleting a key that is already gone raise no error.
        If Not HadShellFolders Then Registry.LocalMachine.DeleteSubKeyTree(ShellFolders, False)
    End Sub

    Private Shared Function Connect() As Boolean
        ' Both steps run on the Forms thread because InitComConfigInterface fills the dialog's
        ' controls.
        Return ServiceFixture.OnUi(Function()
                                       EthercatManagement.InitComConfigInterface()
                                       Return Ethercat_Connect()
                                   End Function)
    End Function

    <Fact>
    Public Sub ListsTheAdapterOrTheFailureLine()
        Using Lister As New Client()
            Assert.Equal({"EtherCAT stand-in adapter (simulated slave)"}, ServiceFixture.OnUi(Function()
                                                                                                EthercatManagement.InitComConfigInterface()
                                                                                                Return FenetreComConfig.CboSelectEthercatInterface.Items.Cast(Of String)().ToArray()
                                                                                            End Function))
            ' The EtherCAT type list holds two entries.
            Assert.Equal(2, ServiceFixture.OnUi(Function() FenetreComConfig.CboSelectEthercatType.Items.Count))

            Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(ShellFolders)
                ' Removing the value makes the adapter listing fail, and the combo then holds only
                ' the failure line with its code.
                Key.DeleteValue("Common AppData")
            End Using
            Assert.Equal({"Fail getting NICs name, code -6"}, ServiceFixture.OnUi(Function()
                                                                                    EthercatManagement.InitComConfigInterface()
                                                                                    Return FenetreComConfig.CboSelectEthercatInterface.Items.Cast(Of String)().ToArray()
                                                                                End Function))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectSetsTheConfiguration()
        Using User As New Client()
            Assert.True(Connect())
            Assert.Equal(IDriveService.PeripheralTypes.Ethercat, CType(CommunicationConfig.PeripheralType, IDriveService.PeripheralTypes))
            Assert.Equal(IDriveService.PeripheralState.Connected, CType(CommunicationConfig.PeripheralState, IDriveService.PeripheralState))
            Assert.Equal("EtherCAT stand-in adapter (simulated slave)", CommunicationConfig.PeripheralInfos)
            User.Service.Sub_StopPeripheral()
        End Using
    End Sub

    <Fact>
    Public Sub ReadsAndWritesWithProgressForThoseWhoAskedAndAbortCodes()
        ' Two clients connect at once; only the first asked for progress callbacks.
        Using Notified As New Client(True), Silent As New Client(False)
            Assert.True(Connect())
            Dim Data() As Byte = Nothing
            ' A four-byte write returns 1 for success, and the value read back with a 300 timeout
            ' must match it.
            Assert.Equal(1, Notified.Write(1, "607A", "0", BitConverter.GetBytes(654321)))
            Assert.Equal(1, Notified.Service.Fct_ReadPort(Notified.Number, 1, "607A", "0", Data, 300))
            Assert.Equal(654321, BitConverter.ToInt32(Data, 0))

            ' The 52-character string exceeds the 50-byte progress threshold; after the first
            ' seven-byte segment, 52 - 7 = 45 bytes remain, and the last report gives 0.
            Assert.Equal(1, Notified.Read(1, "1008", "0", Data))
            Assert.Equal("EtherCAT stand-in slave, read in seven-byte segments", Encoding.ASCII.GetString(Data))
            Client.WaitFor(Function() Notified.Progress.Count >= 2)
            Assert.Equal({52, 45}, Notified.Progress(0))
            Assert.Equal({52, 0}, Notified.Progress(Notified.Progress.Count - 1))
            Silent.Read(1, "1008", "0", Data)
            ' The pause gives any stray callback time to reach the client that did not ask for
            ' progress.
            Thread.Sleep(300)
            Assert.Empty(Silent.Progress)

            ' A read of an object the slave lacks returns the abort code itself instead of 1.
            Assert.Equal(&H6020000, Silent.Read(1, "1234", "0", Data))
            Silent.Service.Sub_StopPeripheral()
        End Using
    End Sub

    <Fact>
    Public Sub StopAndTheLastClientOutCloseTheAdapter()
        Dim Data() As Byte = Nothing
        Using User As New Client()
            Assert.True(Connect())
            User.Service.Sub_StopPeripheral()
            ' After Sub_StopPeripheral, an SDO fails, yet connecting again still works.
            Assert.False(Send_Ethercat_SDO(0, 1, &H1000, 0, 0, Data, 1))
            Assert.True(Connect())
        End Using
        ' Once the only client is disposed without a stop, an SDO fails again, so the adapter was
        ' closed when the last client left.
        Assert.False(Send_Ethercat_SDO(0, 1, &H1000, 0, 0, Data, 1))
    End Sub

End Class

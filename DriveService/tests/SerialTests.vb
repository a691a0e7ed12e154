''' <summary>
''' The serial link against the stand-in drive (stubs/SerialDrive) on a pty pair made by socat,
''' whose service end is COM&lt;n&gt; in the working directory. Needs stubs/ptyshim in LD_PRELOAD.
''' </summary>
<Collection("Service")>
Public Class SerialTests

    Private Class DriveOnPty
        Implements IDisposable

        Public ReadOnly Output As New List(Of String)
        Private ReadOnly Socat As Process
        Private ReadOnly Drive As Process

        Public Sub New(ByVal Port As Integer, Optional ByVal DriveArguments As String = "")
            Dim Folder As String = Environment.CurrentDirectory
            ' the links of the last pair stay when its socat is killed: gone, they are not taken
            ' for the new ones
            File.Delete(Folder & "/COM" & Port)
            File.Delete(Folder & "/drive" & Port)
            Socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Folder & "/COM" & Port & " pty,raw,echo=0,link=" & Folder & "/drive" & Port) With {.UseShellExecute = False})
            Client.WaitFor(Function() File.Exists(Folder & "/drive" & Port))
            Drive = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SerialDrive.exe") & """ " & Folder & "/drive" & Port & " " & DriveArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
            AddHandler Drive.OutputDataReceived, Sub(Sender, Line) If Line.Data IsNot Nothing Then SyncLock Output : Output.Add(Line.Data) : End SyncLock
            Drive.Start()
            Drive.BeginOutputReadLine()
            Client.WaitFor(Function() Output.Contains("ready"))
        End Sub

        Public Sub StopDrive()
            Drive.Kill()
            Drive.WaitForExit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Drive.HasExited Then StopDrive()
            Socat.Kill()
            Socat.WaitForExit()
        End Sub
    End Class

    ''' <summary>The dialog's Start on serial, with the port listed as Windows lists it.</summary>
    Private Shared Function Connect(ByVal User As Client, ByVal Port As Byte) As Object()
        Dim Shown = DialogTests.ShowDialog(User)
        DialogTests.Click(FenetreComConfig.Opt_Serial)
        DialogTests.Ui(Sub()
                           FenetreComConfig.CboSelectComPort.Items.Clear()
                           FenetreComConfig.CboSelectComPort.Items.Add("COM" & Port)
                           FenetreComConfig.CboSelectComPort.Tag = New Object() {Port, Nothing}
                           FenetreComConfig.CboSelectComPort.SelectedIndex = 0
                           FenetreComConfig.CboSelectComSpeed.Items.Clear()
                           FenetreComConfig.CboSelectComSpeed.Items.AddRange({"9600", "19200", "57600", "115200"})
                           FenetreComConfig.CboSelectComSpeed.SelectedIndex = 1
                       End Sub)
        DialogTests.Click(FenetreComConfig.Btn_StartStopCOM)
        Assert.True(Shown.Wait(10000))
        Return Shown.Result
    End Function

    <Fact>
    Public Sub DialogStartFindsTheDriveAndConnects()
        Using Drive As New DriveOnPty(7), User As New Client()
            Dim Result = Connect(User, 7)
            Assert.Equal(1S, CShort(Result(0)))
            Assert.Equal(0S, CShort(Result(1)))
            Assert.Equal("COM7, 19200 baud", Result(2))
            Dim Data() As Byte = Nothing
            Assert.Equal(1, User.Read(1, "2300", "1", Data))
            Assert.Equal(19200, BitConverter.ToInt32(Data, 0))
            User.Service.Sub_StopPeripheral()
        End Using
    End Sub

    <Fact>
    Public Sub ReadsAndWritesExpeditedAndSegmentedWithProgressAndAbortCodes()
        Using Drive As New DriveOnPty(7), User As New Client(True)
            Connect(User, 7)
            User.ReadsBackExpeditedAndSegmented(New Byte() {6, 0})
            Dim Data() As Byte = Nothing

            User.Progress.Clear()
            Dim Long60(59) As Byte
            For i = 0 To 59
                Long60(i) = 100 + i
            Next
            Assert.Equal(1, User.Write(1, "2000", "1", Long60))
            Client.WaitFor(Function() User.Progress.Count >= 2)
            Assert.Equal({60, 53}, User.Progress(0))
            Assert.Equal({60, 0}, User.Progress(User.Progress.Count - 1))
            User.Read(1, "2000", "1", Data)
            Assert.Equal(Long60, Data)

            Assert.Equal(&H6020000, User.Read(1, "1234", "0", Data))
            Assert.Equal(&H6020000, User.Write(1, "1234", "0", New Byte() {1, 2, 3, 4, 5, 6, 7, 8}))
            User.Service.Sub_StopPeripheral()
        End Using
    End Sub

    <Fact>
    Public Sub BadChecksumIsAnsweredWithAnErrorFrameAndTheReadCompletes()
        ' replies 1 and 2 are the speed probe and the speed write of the connect; 5 is the first
        ' segment of 1008, after its initiate (4)
        Using Drive As New DriveOnPty(7, "--corrupt 3,5"), User As New Client()
            Connect(User, 7)
            Dim Data() As Byte = Nothing
            Assert.Equal(1, User.Read(1, "1000", "0", Data))
            Assert.Equal(&H20192, BitConverter.ToInt32(Data, 0))
            ' the drive's output arrives on its own; it takes only an error frame with its check byte
            Client.WaitFor(Function() Drive.Output.Contains("error frame"))
            Assert.Contains("error frame", Drive.Output)
            ' the segment requests after an error frame go out as they were
            Assert.Equal(1, User.Read(1, "1008", "0", Data))
            Assert.StartsWith("Stand-in drive", Text.Encoding.ASCII.GetString(Data))
            User.Service.Sub_StopPeripheral()
        End Using
    End Sub

    <Fact>
    Public Sub NoDriveAnsweringGivesServerErrorAfterTheRetries()
        Using Drive As New DriveOnPty(7), User As New Client()
            Connect(User, 7)
            Drive.StopDrive()
            Dim Data() As Byte = Nothing
            Assert.Equal(AllDriveServices.ServerReturnCode.ServerError, CType(User.Service.Fct_ReadPort(User.Number, 1, "6040", "0", Data, 0), AllDriveServices.ServerReturnCode))
            User.Service.Sub_StopPeripheral()
        End Using
    End Sub

End Class

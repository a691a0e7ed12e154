''' <summary>
''' Drives an EtherCAT master object for the service. It fills the configuration window's interface
''' and type lists, opens or closes the chosen interface, runs SDO reads and writes, and forwards
''' the master's transfer progress to the requesting client. InitComConfigInterface must run before
''' Ethercat_Connect, which reads the selections it sets and records the outcome in
''' CommunicationConfig. Send_Ethercat_SDO stores the client number in SdoProgressIdClient so the
''' progress handler knows whose callback to call, so only one transfer can be reported at a time.
''' </summary>
Module EthercatManagement

    Private WithEvents EcMaster As EthercatCom.EthercatMaster = New EthercatCom.EthercatMaster

    Dim SdoProgressIdClient As Short = 0

    Public Sub InitComConfigInterface()
        FillComboBoxWithInterFaces()
        If FenetreComConfig.CboSelectEthercatInterface.Items.Count >= 1 Then
            FenetreComConfig.CboSelectEthercatInterface.SelectedIndex = 0
        End If

        FenetreComConfig.CboSelectEthercatType.Items.Clear()
        FenetreComConfig.CboSelectEthercatType.Items.Add("Type1")
        FenetreComConfig.CboSelectEthercatType.Items.Add("Type2")
        ' Ethercat_Connect passes the position, not the text, to OpenInterface: "Type1" becomes
        ' "0" and "Type2" becomes "1".
        FenetreComConfig.CboSelectEthercatType.SelectedIndex = 0
    End Sub

    Private Sub FillComboBoxWithInterFaces()
        Try
            Dim Interfaces_Name_List As List(Of String) = New List(Of String)
            Dim retInt As Short
            Try
                retInt = EcMaster.GetInterfacesName(Interfaces_Name_List)
            Catch ex As Exception
                retInt = -10000
            End Try

            ' Counts below 1 are errors, and the list is replaced by a single message line. An
            ' exception from the call shows as code -10000.
            If retInt < 1 Then
                Interfaces_Name_List.Clear()
                If retInt = -2 Then
                    Interfaces_Name_List.Add("Make sure WinPcap is installed")
                ElseIf retInt = -3 Then
                    Interfaces_Name_List.Add("Fail reading ethercat Cfg")
                Else
                    Interfaces_Name_List.Add("Fail getting NICs name, code " & retInt.ToString)
                End If
            End If

            FenetreComConfig.CboSelectEthercatInterface.Items.Clear()
            ' The Tag array has two more slots than there are entries, and slot i holds i for each
            ' listed entry.
            Dim InterfaceNumbers(Interfaces_Name_List.Count + 1) As Object
            FenetreComConfig.CboSelectEthercatInterface.Tag = InterfaceNumbers
            Dim i As Byte = 0
            For Each strInterface As String In Interfaces_Name_List
                FenetreComConfig.CboSelectEthercatInterface.Items.Add(strInterface)
                FenetreComConfig.CboSelectEthercatInterface.Tag(i) = i
                i += 1
            Next

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Opens the interface at the selected list position. On a result of 1 or more, it marks the
    ''' Ethercat peripheral as connected, with the interface name as its info. A failed open or an
    ''' empty selection resets CommunicationConfig to not configured.
    ''' </summary>
    Public Function Ethercat_Connect() As Boolean

        If FenetreComConfig.CboSelectEthercatInterface.SelectedIndex >= 0 Then
            Dim intSelectedInterface As Byte = FenetreComConfig.CboSelectEthercatInterface.SelectedIndex

            Dim retInt As Integer
            Try
                retInt = EcMaster.OpenInterface(intSelectedInterface, FenetreComConfig.CboSelectEthercatType.SelectedIndex.ToString)
            Catch ex As Exception
                retInt = -10000
            End Try

            If retInt >= 1 Then
                CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.Ethercat
                CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Connected
                CommunicationConfig.PeripheralInfos = FenetreComConfig.CboSelectEthercatInterface.Text
                Return True
            Else
                CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.NotConfigured
                CommunicationConfig.PeripheralInfos = ""
                CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Unknown
                Return (False)
            End If
        Else
            CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.NotConfigured
            CommunicationConfig.PeripheralInfos = ""
            CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Unknown
            Return (False)
        End If

    End Function

    Public Sub Ethercat_Disconnect()
        Try
            EcMaster.CloseInterface()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' A zero NbOctets means a read (SDOr), and any other count means a write of that many bytes. A
    ''' positive result is success, and an exception counts as failure.
    ''' </summary>
    Public Function Send_Ethercat_SDO(ByVal ClientNumber As Short, ByVal NodeID As Short, ByVal Index As Short, ByVal SousIndex As Short, ByVal NbOctets As Integer, ByRef Donnees As Byte(), ByVal TimeOut_s As Byte) As Boolean
        Dim sdoerr As UInteger
        Dim errcode As UInteger

        SdoProgressIdClient = ClientNumber
        EcMaster.ReportSdoProgress = IdentClient(ClientNumber).WithNotification

        Dim result As Integer
        Try
            If NbOctets = 0 Then
                result = EcMaster.SDOr(NodeID, Index, SousIndex, NbOctets, Donnees, errcode, TimeOut_s, sdoerr)
            Else
                result = EcMaster.SDOw(NodeID, Index, SousIndex, NbOctets, Donnees, errcode, TimeOut_s, sdoerr)
            End If
        Catch ex As Exception
            result = -10000
        End Try

        If result > 0 Then
            Return (True)
        Else
            ' For result -500, errcode is copied to AbortCode only when bit 31 is clear, which
            ' keeps the UInteger within Integer range. Otherwise AbortCode keeps its previous
            ' value.
            If result = -500 Then
                If (errcode And &H80000000UI) <> &H80000000UI Then
                    AbortCode = errcode
                End If
            End If
            Return (False)
        End If

    End Function

    Private Sub ReportSdoProgress(ByVal TotalBytes As UInteger, ByVal BytesRemaining As UInteger, ByVal FirstSeg As Boolean, ByVal LastSeg As Boolean) Handles EcMaster.OnSdoProgress
        Static OldTimerTime As Double

        ' Reports the first and last segments, and in between at most once per second. Timer
        ' counts seconds since midnight, so Math.Abs also lets a report through when it wraps
        ' around. DoEvents keeps the window responsive during long transfers.
        If Math.Abs(OldTimerTime - Microsoft.VisualBasic.DateAndTime.Timer) > 1 Or LastSeg Or FirstSeg Then
            IdentClient(SdoProgressIdClient).Callback.Sub_ServerCommandProgress(TotalBytes, BytesRemaining)
            System.Windows.Forms.Application.DoEvents()
            OldTimerTime = Microsoft.VisualBasic.DateAndTime.Timer
        End If
    End Sub

    Public Function GetEventDateTime_Str() As String
        ' Returns the local time with milliseconds, used as the prefix of each log line.
        Return DateTime.Now.ToString("dd/MM/yy à HH:mm::ss,fff")
    End Function

End Module

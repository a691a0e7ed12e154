Imports System.Threading
Imports Ixxat.Vci4
Imports Ixxat.Vci4.Bal
Imports Ixxat.Vci4.Bal.Can

Module CANopenIxxatManagement

    Private CanBal As IBalObject
    Private CanControl As ICanControl
    Private CanChannel As ICanChannel
    Private CanReader As ICanMessageReader
    Private CanWriter As ICanMessageWriter
    Private CanRxEvent As New AutoResetEvent(False)

    ''' <summary>
    ''' CANopen rates in kBit/s, as listed in CboSelectIXXATSpeed.
    ''' </summary>
    Private ReadOnly CanSpeeds() As String = {"10", "20", "50", "125", "250", "500", "800", "1000"}
    Private ReadOnly CanBitrates() As CanBitrate = {CanBitrate.Cia10KBit, CanBitrate.Cia20KBit, CanBitrate.Cia50KBit, CanBitrate.Cia125KBit,
                                                    CanBitrate.Cia250KBit, CanBitrate.Cia500KBit, CanBitrate.Cia800KBit, CanBitrate.Cia1000KBit}

    ''' <summary>
    ''' Lists the IXXAT cards (Tag(i) holds the card's Int64 id) and the CAN rates.
    ''' </summary>
    Public Sub InitComConfigInterface()
        Dim Ids As New List(Of Object)

        FenetreComConfig.CboSelectIXXATInterface.Items.Clear()
        Try
            For Each Device As IVciDevice In VciServer.Instance().DeviceManager.GetDeviceList()
                FenetreComConfig.CboSelectIXXATInterface.Items.Add(Device.Description)
                Ids.Add(Device.VciObjectId.AsInt64())
            Next
        Catch
            ' no VCI driver: no card listed
        End Try
        FenetreComConfig.CboSelectIXXATInterface.Tag = Ids.ToArray()
        If FenetreComConfig.CboSelectIXXATInterface.Items.Count >= 1 Then FenetreComConfig.CboSelectIXXATInterface.SelectedIndex = 0

        FenetreComConfig.CboSelectIXXATSpeed.Items.Clear()
        FenetreComConfig.CboSelectIXXATSpeed.Items.AddRange(CanSpeeds)
        ' 500 kBit/s by default
        FenetreComConfig.CboSelectIXXATSpeed.SelectedIndex = 5
    End Sub

    ''' <summary>
    ''' Opens the selected card at the selected rate. On failure the configuration is reset and
    ''' False returned.
    ''' </summary>
    Public Function CAN_IXXAT_Connect() As Boolean
        Dim Device As IVciDevice = Nothing
        Dim CardId As Long
        Dim Speed As Integer

        CAN_IXXAT_Disconnect()
        Try
            CardId = FenetreComConfig.CboSelectIXXATInterface.Tag(FenetreComConfig.CboSelectIXXATInterface.SelectedIndex)
            Speed = Array.IndexOf(CanSpeeds, FenetreComConfig.CboSelectIXXATSpeed.Text)
            For Each Card As IVciDevice In VciServer.Instance().DeviceManager.GetDeviceList()
                If Card.VciObjectId.AsInt64() = CardId Then Device = Card
            Next

            CanBal = Device.OpenBusAccessLayer()
            CanChannel = CanBal.OpenSocket(0, GetType(ICanChannel))
            CanChannel.Initialize(1024, 128, False)
            CanReader = CanChannel.GetMessageReader()
            CanReader.Threshold = 1
            CanReader.AssignEvent(CanRxEvent)
            CanWriter = CanChannel.GetMessageWriter()
            CanChannel.Activate()

            CanControl = CanBal.OpenSocket(0, GetType(ICanControl))
            CanControl.InitLine(CanOperatingModes.Standard Or CanOperatingModes.ErrFrame, CanBitrates(Speed))
            CanControl.StartLine()

            CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.IXXAT_CAN
            CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Connected
            CommunicationConfig.PeripheralInfos = FenetreComConfig.CboSelectIXXATInterface.Text & ", " & CanSpeeds(Speed) & " kBit/s"
            Return True
        Catch
            CAN_IXXAT_Disconnect()
            CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.NotConfigured
            CommunicationConfig.PeripheralInfos = ""
            CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Unknown
            Return False
        End Try
    End Function

    Public Sub CAN_IXXAT_Disconnect()
        Try
            If CanControl IsNot Nothing Then
                CanControl.StopLine()
                CanControl.Dispose()
            End If
            If CanChannel IsNot Nothing Then
                CanChannel.Deactivate()
                CanChannel.Dispose()
            End If
            If CanBal IsNot Nothing Then CanBal.Dispose()
        Catch
        End Try
        CanControl = Nothing
        CanChannel = Nothing
        CanReader = Nothing
        CanWriter = Nothing
        CanBal = Nothing
    End Sub

    ''' <summary>
    ''' Sends one SDO request on SDO_TransmitIdentifier and waits up to Var_COM_TIMEOUT seconds
    ''' for the reply on SDO_ReceiveIdentifier. An abort reply sets AbortCode and gives False.
    ''' </summary>
    Private Function EchangeSDO(ByVal Requete() As Byte, ByRef Reponse() As Byte) As Boolean
        Dim Message As ICanMessage = Nothing
        Dim Limite As Double
        Dim i As Integer

        ' replies left over from an earlier exchange are dropped
        While CanReader.ReadMessage(Message)
        End While

        Message = VciServer.Instance().MsgFactory.CreateMsg(GetType(ICanMessage))
        Message.Identifier = SDO_TransmitIdentifier
        Message.FrameType = CanMsgFrameType.Data
        Message.DataLength = 8
        For i = 0 To 7
            Message(i) = Requete(i)
        Next
        If Not CanWriter.SendMessage(Message) Then Return False

        Limite = DateAndTime.Timer + Var_COM_TIMEOUT
        Do
            While CanReader.ReadMessage(Message)
                If Message.Identifier = SDO_ReceiveIdentifier And Message.FrameType = CanMsgFrameType.Data Then
                    For i = 0 To 7
                        Reponse(i) = Message(i)
                    Next
                    If Reponse(0) = &H80 Then
                        AbortCode = BitConverter.ToInt32(Reponse, 4)
                        Return False
                    End If
                    Return True
                End If
            End While
            CanRxEvent.WaitOne(10)
            ' Timer starts again from 0 at midnight, so the time past the deadline is taken
            ' modulo a day, as in the serial link.
        Loop While (DateAndTime.Timer - Limite + 172800) Mod 86400 >= 43200
        Return False
    End Function

    ''' <summary>
    ''' Same contract as Send_RS_SDO: reads an object when NbOctets is 0 (Donnees is replaced by the
    ''' bytes read), otherwise writes NbOctets of Donnees; up to 4 bytes go expedited, more in 7-byte
    ''' segments. Returns True on success; on an abort AbortCode holds the device's code.
    ''' </summary>
    Function Send_IXXAT_SDO(ByVal ClientNumber As Short,
                            ByVal NodeId As Short,
                            ByVal Index As Short,
                            ByVal SousIndex As Short,
                            ByVal NbOctets As Integer,
                            ByRef Donnees() As Byte) As Boolean
        Dim Requete(7) As Byte
        Dim Reponse(7) As Byte
        Dim Toggle As Byte = 0
        Dim Total As Integer
        Dim Fait As Integer = 0
        Dim Taille As Integer
        Dim Dernier As Boolean
        Dim NotifTimer As Double

        AbortCode = 0
        If CanWriter Is Nothing Then Return False

        If NbOctets = 0 Then
            Requete(0) = &H40
        ElseIf NbOctets <= 4 Then
            Requete(0) = &H23 Or ((4 - NbOctets) * &H4)
            Array.Copy(Donnees, 0, Requete, 4, NbOctets)
        Else
            Requete(0) = &H21
            BitConverter.GetBytes(NbOctets).CopyTo(Requete, 4)
        End If
        Requete(1) = Index And &HFF
        Requete(2) = (Index >> 8) And &HFF
        Requete(3) = SousIndex And &HFF

        If Not EchangeSDO(Requete, Reponse) Then Return False

        If NbOctets = 0 Then
            If (Reponse(0) And &HE0) <> &H40 Then Return False
            If (Reponse(0) And &H2) = &H2 Then
                ' expedited: with the size bit, 4 - n bytes
                If (Reponse(0) And &H1) = &H1 Then Taille = 4 - ((Reponse(0) >> 2) And &H3) Else Taille = 4
                Donnees = New Byte(Taille - 1) {}
                Array.Copy(Reponse, 4, Donnees, 0, Taille)
                Return True
            End If
            Total = BitConverter.ToInt32(Reponse, 4)
            Donnees = New Byte() {}
        ElseIf NbOctets <= 4 Then
            Return Reponse(0) = &H60
        Else
            If Reponse(0) <> &H60 Then Return False
            Total = NbOctets
        End If

        ' segments, 7 bytes at most each, toggle in bit 4
        Do
            Array.Clear(Requete, 0, 8)
            If NbOctets = 0 Then
                Requete(0) = &H60 Or Toggle
            Else
                Taille = Math.Min(7, NbOctets - Fait)
                Dernier = Fait + Taille = NbOctets
                Requete(0) = Toggle Or ((7 - Taille) * &H2) Or IIf(Dernier, 1, 0)
                Array.Copy(Donnees, Fait, Requete, 1, Taille)
            End If

            If Not EchangeSDO(Requete, Reponse) Then Return False

            If NbOctets = 0 Then
                If (Reponse(0) And &HF0) <> Toggle Then Return False
                Taille = 7 - ((Reponse(0) >> 1) And &H7)
                ReDim Preserve Donnees(Fait + Taille - 1)
                Array.Copy(Reponse, 1, Donnees, Fait, Taille)
                Dernier = (Reponse(0) And &H1) = &H1
            ElseIf Reponse(0) <> (&H20 Or Toggle) Then
                Return False
            End If
            Fait += Taille
            Toggle = Toggle Xor &H10

            ' progress to a client that asked for it, for 50 bytes or more, about once a second
            If Total >= 50 AndAlso IdentClient(ClientNumber).WithNotification Then
                If Math.Abs(NotifTimer - DateAndTime.Timer) > 1 Then
                    IdentClient(ClientNumber).Callback.Sub_ServerCommandProgress(Total, Total - Fait)
                    NotifTimer = DateAndTime.Timer
                End If
            End If
        Loop Until Dernier

        If IdentClient(ClientNumber).WithNotification Then
            IdentClient(ClientNumber).Callback.Sub_ServerCommandProgress(Total, 0)
        End If
        Return True
    End Function

End Module

' Talks to a device over a serial port. It lists the COM ports that can be opened into a
' configuration window, finds a baud rate the device answers at, and then reads and writes indexed
' objects with fixed 12-byte frames. Every frame is laid out the same way: byte 0 is the start
' mark, 1 the message type, 2 the node id, 3 the command, 4 to 10 the payload, and 11 the Xor of
' bytes 1 to 10. Send_RS_SDO builds each request in the shared RSSDOClient buffer, writes it, and
' calls LectureRSMessageQueue, which assembles the reply in RSSDOServeur and resends or sends
' error frames on faults. InitComConfigInterface must run before RS232_Connect, because the port
' number is read back from the combo box Tag array.
Imports System.IO
Imports System.IO.Ports

Module ComPortManagement
    Public ComPort As New SerialPort
    ''' <summary>
    ''' Outgoing frame with indexes 0 to 11. It is kept between calls so that RetransmitMsg and
    ''' TransmitErrFrame can reuse the last request's bytes.
    ''' </summary>
    Public RSSDOClient(11) As Byte
    ''' <summary>
    ''' Incoming frame; only indexes 0 to 11 are ever filled.
    ''' </summary>
    Public RSSDOServeur(12) As Byte
    ''' <summary>
    ''' Number of reply bytes collected so far in the current frame. Below 4 the header is still
    ''' being matched; at 12 the frame is complete.
    ''' </summary>
    Public RSRTXIndex As Short
    ''' <summary>
    ''' CommError, ReqErrCpt and RspErrCpt persist across exchanges. They are reset only at the end
    ''' of RS232_Connect, so faults accumulate over many calls.
    ''' </summary>
    Public CommError As Boolean
    Public ReqErrCpt As Short
    Public RspErrCpt As Short
    ''' <summary>
    ''' Reply timeout in seconds, since it is added to DateAndTime.Timer. RS232_Connect scales it
    ''' down by ten while probing baud rates.
    ''' </summary>
    Public Var_COM_TIMEOUT As Single
    Public Const c_COM_TIMEOUT As Short = 1
    ''' <summary>
    ''' The master mark opens every request and the slave mark opens every reply;
    ''' LectureRSMessageQueue resynchronises on the slave mark.
    ''' </summary>
    Public Const c_RS_M_START_MARK As Short = &H4D
    Public Const c_RS_S_START_MARK As Short = &H53
    Public Const c_RS_S2MMSGTYPE As Short = &H86
    Public Const c_RS_M2SMSGTYPE As Short = &H86
    Public Const c_RS_ERRMSGTYPE As Short = &HE

    ''' <summary>
    ''' Fills the port and speed combo boxes, storing each port's number in a Tag array indexed like
    ''' the combo items. Nothing is filled, not even the speed list, when ComPortAvailable returns
    ''' Nothing.
    ''' </summary>
    Public Sub InitComConfigInterface()
        Dim NumPort As Byte
        Dim index As Short
        Dim ItemIndex As Long

        ' liste les ports COM disponibles
        AvailableComPortList = ComPortAvailable()

        FenetreComConfig.CboSelectComPort.Items.Clear()
        If Not IsNothing(AvailableComPortList) Then
            ' The Tag array is sized one past the number of ports, so each combo item index
            ' returned by Items.Add has a slot.
            ReDim FenetreComConfig.CboSelectComPort.Tag(UBound(AvailableComPortList) + 1)
            For index = LBound(AvailableComPortList) To UBound(AvailableComPortList)
                ' ajoute les ports COM dans la ComboBox
                ItemIndex = FenetreComConfig.CboSelectComPort.Items.Add(UCase(AvailableComPortList(index)))
                ' Strips the prefix to keep only the number, for example "COM12" gives 12.
                ' RS232_Connect rebuilds the port name from this number.
                NumPort = Replace(UCase(AvailableComPortList(index)), "COM", "")
                ' pour chaque item on stocke le num du port
                FenetreComConfig.CboSelectComPort.Tag(ItemIndex) = NumPort
            Next index
            ' liste les vitesses de COM
            FenetreComConfig.CboSelectComSpeed.Items.Clear()
            FenetreComConfig.CboSelectComSpeed.Items.Add("9600")
            FenetreComConfig.CboSelectComSpeed.Items.Add("19200")
            FenetreComConfig.CboSelectComSpeed.Items.Add("57600")
            FenetreComConfig.CboSelectComSpeed.Items.Add("115200")
            ' Index 1 makes 19200 the default speed.
            FenetreComConfig.CboSelectComSpeed.SelectedIndex = 1
            If FenetreComConfig.CboSelectComPort.Items.Count >= 1 Then FenetreComConfig.CboSelectComPort.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Returns only the ports that can be opened and closed right now. A port held by another
    ''' program throws in Open and is skipped, and Result stays Nothing when no port qualifies.
    ''' </summary>
    Public Function ComPortAvailable() As String()
        Dim Result As String() = Nothing
        Dim TabCom() As String

        Dim CheckPort As SerialPort = New SerialPort

        TabCom = SerialPort.GetPortNames()
        Dim ind As Integer = 0
        For Each sCom As String In TabCom
            CheckPort.PortName = sCom

            Try
                CheckPort.Open()
                CheckPort.Close()
                ' Grows the result by one slot per usable port, keeping the earlier entries.
                ReDim Preserve Result(ind)
                Result(ind) = sCom
                ind += 1
            Catch
            End Try
        Next
        CheckPort = Nothing
        Return Result
    End Function

    Sub RS232_Disconnect()
        ' on ferme le port COM 
        If ComPort.IsOpen = True Then ComPort.Close()
    End Sub

    ''' <summary>
    ''' Probes the selected port at several speeds until the device answers a read, tells the device
    ''' to use the speed chosen in the window, then reopens the port at that speed. Returns True
    ''' only on that path, and on every path it restores the timeout and clears the error state.
    ''' </summary>
    Function RS232_Connect() As Boolean
        Dim ConnectDone As Boolean = False
        Dim ind As Byte
        Dim COMnb As Short
        Dim COMspd As Integer
        Dim ConnectRS232 As Boolean
        Dim SwBuff() As Byte = Nothing

        Var_COM_TIMEOUT /= 10
        ' on vérifie qu'au moins un port COM est disponible
        If FenetreComConfig.CboSelectComPort.Items.Count >= 1 Then
            ' The Tag array maps the selected combo index to the port number stored by
            ' InitComConfigInterface.
            COMnb = FenetreComConfig.CboSelectComPort.Tag(FenetreComConfig.CboSelectComPort.SelectedIndex)
            Try
                If ComPort.IsOpen = True Then ComPort.Close()
                ' on paramètre les ports COM
                ComPort.PortName = "COM" & COMnb
                ComPort.Parity = Parity.None
                ComPort.DataBits = 8
                ComPort.StopBits = StopBits.One
                ComPort.ReadBufferSize = 16

                ' The speed chosen by the user is tried first, then the four standard speeds. The
                ' chosen speed may therefore be tried twice.
                Dim COMSpeed() As Integer = New Integer(4) {}
                COMSpeed(0) = CInt(FenetreComConfig.CboSelectComSpeed.Text)
                COMSpeed(1) = 9600
                COMSpeed(2) = 19200
                COMSpeed(3) = 57600
                COMSpeed(4) = 115200
                FenetreComConfig.VerrouillerFenetre()
                ' on détecte la vitesse de communication
                For ind = 0 To 4
                    If ComPort.IsOpen = True Then ComPort.Close()
                    ComPort.BaudRate = COMSpeed(ind)
                    ComPort.Open()
                    ' A read (zero bytes to write) of index &h2300, sub-index 1 on node 0. Any
                    ' successful reply proves the device is listening at the current baud rate,
                    ' and the reply data lands in SwBuff.
                    If Send_RS_SDO(0, 0, "&h2300", "&h1", 0, SwBuff) = True Then
                        ConnectDone = True
                        Exit For
                    End If
                Next ind
                If ConnectDone = True Then
                    COMspd = CInt(FenetreComConfig.CboSelectComSpeed.Text)
                    ' Packs the chosen speed little-endian into the buffer filled by the probe
                    ' read. For example, 19200 (&H4B00) gives 00 4B 00 00.
                    SwBuff(0) = COMspd And &HFF
                    SwBuff(1) = (COMspd >> 8) And &HFF
                    SwBuff(2) = (COMspd >> 16) And &HFF
                    SwBuff(3) = (COMspd >> 24) And &HFF
                    ' This write still goes out at the speed that was detected, so the device can
                    ' receive it before the port switches.
                    Send_RS_SDO(0, 0, "&h2300", "&h1", 4, SwBuff)

                    ' The port is closed and reopened so the new BaudRate takes effect for all
                    ' later exchanges.
                    ComPort.Close()

                    COMspd = CInt(FenetreComConfig.CboSelectComSpeed.Text)
                    ComPort.BaudRate = COMspd
                    ComPort.Open()

                    CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.RS232
                    CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Connected
                    CommunicationConfig.PeripheralInfos = "COM" & COMnb & ", " &
                                                          COMspd.ToString & " baud"
                    ConnectRS232 = True
                Else
                    MsgBox("Please connect at least one device!", MsgBoxStyle.Exclamation)
                    If ComPort.IsOpen = True Then ComPort.Close()
                    CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.NotConfigured
                    CommunicationConfig.PeripheralInfos = ""
                    CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Unknown
                    ConnectRS232 = False
                    FenetreComConfig.DeverrouillerFenetre()
                End If
                FenetreComConfig.DeverrouillerFenetre()
            Catch ex As Exception
                If ComPort.IsOpen = True Then ComPort.Close()
                CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.NotConfigured
                CommunicationConfig.PeripheralInfos = ""
                CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Unknown
                ConnectRS232 = False
                FenetreComConfig.DeverrouillerFenetre()
            End Try
        Else
            If ComPort.IsOpen = True Then ComPort.Close()
            CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.NotConfigured
            CommunicationConfig.PeripheralInfos = ""
            CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Unknown
            ConnectRS232 = False
            FenetreComConfig.DeverrouillerFenetre()
        End If

        Var_COM_TIMEOUT *= 10
        ' Clears the error counters, so the faults of the probing do not count against later
        ' exchanges.
        CommError = False
        ReqErrCpt = 0
        RspErrCpt = 0
        Return ConnectRS232
    End Function

    ''' <summary>
    ''' Handles three cases: NbOctets 0 reads an object into Donnees, 1 to 4 writes it in one frame,
    ''' and more than 4 writes it in 7-byte segments. Returns True on success. It returns False when
    ''' the device aborts, on an unexpected reply, or when LectureRSMessageQueue fails; on those
    ''' Exit Function paths the result was never assigned. AbortCode is built little-endian from
    ''' reply bytes 7 to 10.
    ''' </summary>
    Function Send_RS_SDO(ByVal ClientNumber As Short, _
                         ByVal NodeId As Short, _
                         ByVal Index As Short, _
                         ByVal SousIndex As Short, _
                         ByVal NbOctets As Integer, _
                         ByRef Donnees() As Byte) As Boolean
        Dim NotifTimer As Double
        Dim ind As Integer
        Dim Cpt As Integer
        Dim Toggle As Integer
        Dim BitSet As Byte
        Dim AckBit As Byte
        Dim Size As Byte

        Dim PartialChecksum As Byte
        Dim XBus_NbOcLeft As Double

        Dim Client_X_idx As Integer

        Dim Msg_OK As Boolean

        Msg_OK = True
        ' Cleared first, so a value left by an earlier request never survives a successful one.
        AbortCode = 0

        ' on efface le message entrant
        Array.Clear(RSSDOServeur, 0, RSSDOServeur.Length)

        ' définition du start mark du message
        RSSDOClient(0) = c_RS_M_START_MARK
        ' définition du message type
        RSSDOClient(1) = c_RS_M2SMSGTYPE
        ' définition de l'id du device
        RSSDOClient(2) = NodeId

        ' on vide la file d'attente de réception
        ComPort.DiscardInBuffer()

        If NbOctets <> 0 Then
            ' on prévient le serveur qu'il reçoit des données en écriture
            If NbOctets <= 4 Then
                ' Size counts the unused payload bytes. For example, 2 bytes give Size 2 and
                ' command &H23 Or 8 = &H2B.
                Size = 4 - NbOctets
                RSSDOClient(3) = &H23 Or (Size * &H4)
                ' The index goes little-endian, so &H2300 becomes 00 then 23.
                RSSDOClient(4) = (Index And &HFF)
                RSSDOClient(5) = ((Index \ &H100) And &HFF)
                RSSDOClient(6) = (SousIndex And &HFF)
                RSSDOClient(7) = Donnees(0)
                ' Payload bytes beyond NbOctets are sent as 0 rather than left over from the
                ' previous frame.
                If NbOctets >= 2 Then RSSDOClient(8) = Donnees(1) Else RSSDOClient(8) = 0
                If NbOctets >= 3 Then RSSDOClient(9) = Donnees(2) Else RSSDOClient(9) = 0
                If NbOctets = 4 Then RSSDOClient(10) = Donnees(3) Else RSSDOClient(10) = 0
                ' ############################################################
                ' calcule du bytes checksum
                RSSDOClient(11) = RSSDOClient(1) Xor RSSDOClient(2) Xor
                                  RSSDOClient(3) Xor
                                  RSSDOClient(4) Xor RSSDOClient(5) Xor
                                  RSSDOClient(6) Xor
                                  RSSDOClient(7) Xor RSSDOClient(8) Xor
                                  RSSDOClient(9) Xor
                                  RSSDOClient(10)
                ' envoie du message
                ComPort.Write(RSSDOClient, 0, 12)

                ' ############################################################
                ' on traite le message entrant
                If LectureRSMessageQueue() = False Then
                    ' Returns False, because the function result has not been set.
                    Exit Function
                End If

                ' Only &H80 (abort) is treated as failure here; any other valid reply counts as an
                ' accepted write.
                If RSSDOServeur(3) = &H80 Then
                    AbortCode = RSSDOServeur(7) * 1.0 + RSSDOServeur(8) * 256.0 + RSSDOServeur(9) * 65536.0 + RSSDOServeur(10) * 16777216.0
                Else
                    Return Msg_OK
                End If
            Else
                ' on prévient le serveur qu'il reçoit des données en écriture
                RSSDOClient(3) = &H21
                RSSDOClient(4) = (Index And &HFF)
                RSSDOClient(5) = ((Index \ &H100) And &HFF)
                RSSDOClient(6) = (SousIndex And &HFF)
                ' The initiate frame carries only the low 16 bits of the total size, in bytes 7
                ' and 8.
                RSSDOClient(7) = (NbOctets And &HFF)
                RSSDOClient(8) = ((NbOctets \ &H100) And &HFF)
                RSSDOClient(9) = 0
                RSSDOClient(10) = 0
                ' ############################################################
                ' calcule du bytes checksum
                RSSDOClient(11) = RSSDOClient(1) Xor RSSDOClient(2) Xor
                                  RSSDOClient(3) Xor
                                  RSSDOClient(4) Xor RSSDOClient(5) Xor
                                  RSSDOClient(6) Xor
                                  RSSDOClient(7) Xor RSSDOClient(8) Xor
                                  RSSDOClient(9) Xor
                                  RSSDOClient(10)
                ' envoie du message
                ComPort.Write(RSSDOClient, 0, 12)

                ' ############################################################
                ' on traite le message entrant
                If LectureRSMessageQueue() = False Then
                    Exit Function
                End If

                If RSSDOServeur(3) = &H80 Then
                    ' abort code
                    AbortCode = RSSDOServeur(7) * 1.0 + RSSDOServeur(8) * 256.0 + RSSDOServeur(9) * 65536.0 + RSSDOServeur(10) * 16777216.0
                ElseIf RSSDOServeur(3) = &H60 Then
                    ' ok,25 octets max
                    ' envoie des données
                    Toggle = 1
                    ' Toggle starts at 1 so that the first flip below gives 0 for the first
                    ' segment.
                    AckBit = 0
                    ind = 0
                    Client_X_idx = 0
                    XBus_NbOcLeft = NbOctets
                    Do
                        Application.DoEvents()
                        ' Sizes 5 to 7 fit in one segment, which is sent with toggle 0 and marked
                        ' as the last.
                        If NbOctets <= 7 Then
                            ' envoie d'une trame en one shot
                            Toggle = 0
                            AckBit = 1
                            BitSet = 7 - NbOctets
                        Else
                            ' envoie d'une trame dans une suite de trame
                            If Toggle = 0 Then Toggle = 1 Else Toggle = 0
                            ' ind is the offset in Donnees of this segment's first byte.
                            ind = Client_X_idx
                            If NbOctets - Client_X_idx <= 7 Then
                                ' on envoie la dernière trame de données
                                AckBit = 1
                                ' BitSet is the number of unused bytes in the last segment. For
                                ' example, with 17 bytes the segments start at 0, 7 and 14, and
                                ' the third has 3 bytes, so BitSet is 4.
                                BitSet = 7 - (NbOctets - Client_X_idx)
                            Else
                                ' on envoie une trame de donnée intermédiaire
                                BitSet = 0
                            End If
                        End If
                        ' Advances by the number of bytes actually sent; for the 17-byte example
                        ' this goes 7, 14, then 17.
                        Client_X_idx = (Client_X_idx + 7) - BitSet


                        ' Bit 0 marks the last segment, bits 1 to 3 hold the unused count and bit
                        ' 4 the toggle. For the 17-byte example this gives &H00, &H10, then &H09.
                        RSSDOClient(3) = AckBit + (BitSet * &H2) + (Toggle * &H10)
                        ' Positions past the end of the data are padded with 0.
                        If ind <= NbOctets - 1 Then RSSDOClient(4) = Donnees(ind) Else RSSDOClient(4) = 0
                        If ind + 1 <= NbOctets - 1 Then RSSDOClient(5) = Donnees(ind + 1) Else RSSDOClient(5) = 0
                        If ind + 2 <= NbOctets - 1 Then RSSDOClient(6) = Donnees(ind + 2) Else RSSDOClient(6) = 0
                        If ind + 3 <= NbOctets - 1 Then RSSDOClient(7) = Donnees(ind + 3) Else RSSDOClient(7) = 0
                        If ind + 4 <= NbOctets - 1 Then RSSDOClient(8) = Donnees(ind + 4) Else RSSDOClient(8) = 0
                        If ind + 5 <= NbOctets - 1 Then RSSDOClient(9) = Donnees(ind + 5) Else RSSDOClient(9) = 0
                        If ind + 6 <= NbOctets - 1 Then RSSDOClient(10) = Donnees(ind + 6) Else RSSDOClient(10) = 0
                        ' ############################################################
                        ' calcule du bytes checksum
                        RSSDOClient(11) = RSSDOClient(1) Xor RSSDOClient(2) Xor
                                          RSSDOClient(3) Xor
                                          RSSDOClient(4) Xor RSSDOClient(5) Xor
                                          RSSDOClient(6) Xor
                                          RSSDOClient(7) Xor RSSDOClient(8) Xor
                                          RSSDOClient(9) Xor
                                          RSSDOClient(10)
                        ' envoie du message
                        ComPort.Write(RSSDOClient, 0, 12)

                        ' ############################################################
                        ' on traite le message entrant
                        If LectureRSMessageQueue() = False Then
                            Exit Function
                        End If

                        ' Only an abort stops the transfer early; other replies are not checked
                        ' before the next segment is sent.
                        If RSSDOServeur(3) = &H80 Then
                            AbortCode = RSSDOServeur(7) * 1.0 + RSSDOServeur(8) * 256.0 + RSSDOServeur(9) * 65536.0 + RSSDOServeur(10) * 16777216.0
                            Exit Function
                        End If

                        ' Progress is reported only for transfers of at least 50 bytes, and at
                        ' most about once a second, measured against NotifTimer. Cpt is the number
                        ' of bytes still to send.
                        If NbOctets >= 50 Then
                            ' pourcentage de progression de la tâche
                            Cpt = NbOctets - Client_X_idx
                            If IdentClient(ClientNumber).WithNotification Then
                                If Math.Abs(NotifTimer - DateAndTime.Timer) > 1 Then
                                    IdentClient(ClientNumber).Callback.Sub_ServerCommandProgress(NbOctets, Cpt)
                                    NotifTimer = DateAndTime.Timer
                                End If
                            End If
                        End If

                    Loop Until AckBit = 1
                    ' A final report with 0 remaining signals the end of the transfer to the
                    ' client.
                    If IdentClient(ClientNumber).WithNotification Then
                        IdentClient(ClientNumber).
                         Callback.Sub_ServerCommandProgress(NbOctets, 0)

                    End If
                    Return Msg_OK

                End If
            End If
        Else
            ' ############################################################
            ' on lit un objet ou une expédition
            ' on prévient le serveur que l'on veux lire un SDO
            RSSDOClient(3) = &H40 ' 100 0000 / 0100 0000
            ' Index and sub-index use the same little-endian layout as the writes, and the payload
            ' is all zero.
            RSSDOClient(4) = (Index And &HFF)
            RSSDOClient(5) = ((Index \ &H100) And &HFF)
            RSSDOClient(6) = (SousIndex And &HFF)
            RSSDOClient(7) = 0
            RSSDOClient(8) = 0
            RSSDOClient(9) = 0
            RSSDOClient(10) = 0

            ' ############################################################
            ' calcule du bytes checksum
            RSSDOClient(11) = RSSDOClient(1) Xor RSSDOClient(2) Xor
                              RSSDOClient(3) Xor
                              RSSDOClient(4) Xor RSSDOClient(5) Xor
                              RSSDOClient(6) Xor
                              RSSDOClient(7) Xor RSSDOClient(8) Xor
                              RSSDOClient(9) Xor
                              RSSDOClient(10)

            ' ############################################################
            ' envoie du message
            ComPort.Write(RSSDOClient, 0, 12)

            ' ############################################################
            ' on traite le message entrant
            If LectureRSMessageQueue() = False Then
                Exit Function
            End If

            If RSSDOServeur(3) = &H80 Then
                ' abort code
                AbortCode = RSSDOServeur(7) * 1.0 + RSSDOServeur(8) * 256.0 + RSSDOServeur(9) * 65536.0 + RSSDOServeur(10) * 16777216.0
            ElseIf (RSSDOServeur(3) And &HF3) = &H43 Then
                ' expédidition d'un objet en 1 seule trame
                Size = (RSSDOServeur(3) \ &H4) And &H3
                ' Donnees is replaced by a new array of 4 - Size bytes. For example, a reply of
                ' &H4B gives Size 2, so two bytes are taken from reply bytes 7 and 8.
                Donnees = New Byte(4 - Size - 1) {}
                For Cpt = 4 To 7 - Size
                    Donnees(Cpt - 4) = RSSDOServeur(Cpt + 3)
                Next Cpt
                ' IndexBufferLecture is left at the last valid index of Donnees, 3 - Size.
                IndexBufferLecture = 3 - Size
                Return Msg_OK
            ElseIf (RSSDOServeur(3) And &HF3) = &H41 Or (RSSDOServeur(3) And &HF3) = &H40 Then
                ' expédition d'un objet en plusieurs trames
                If (RSSDOServeur(3) And &HF3) = &H41 Then
                    ' Only &H41 carries the total size, little-endian in bytes 7 to 10. With &H40
                    ' the total stays 0, so no progress is reported.
                    XBus_NbOcLeft = RSSDOServeur(10) * 16777216.0 + RSSDOServeur(9) * 65536.0 + RSSDOServeur(8) * 256.0 + RSSDOServeur(7)
                Else
                    XBus_NbOcLeft = 0
                End If

                Toggle = 0
                ' Every segment request has a zero payload and differs from the others only in
                ' byte 3. The checksum of the other bytes is therefore computed once and then
                ' Xored with byte 3 on each pass.
                RSSDOClient(4) = 0
                RSSDOClient(5) = 0
                RSSDOClient(6) = 0
                RSSDOClient(7) = 0
                RSSDOClient(8) = 0
                RSSDOClient(9) = 0
                RSSDOClient(10) = 0
                PartialChecksum = RSSDOClient(1) Xor RSSDOClient(2) Xor
                                  RSSDOClient(4) Xor
                                  RSSDOClient(5) Xor RSSDOClient(6) Xor
                                  RSSDOClient(7) Xor RSSDOClient(8) Xor
                                  RSSDOClient(9) Xor RSSDOClient(10)

                ' Starts at -1 so that the first segment's bytes, written at IndexBufferLecture +
                ' 1 onward, land at index 0.
                IndexBufferLecture = -1
                Do
                    Application.DoEvents()
                    ' Sends &H60 with toggle 0 and &H70 with toggle 1; the device alternates the
                    ' toggle in its replies to match.
                    RSSDOClient(3) = &H60 + (Toggle * &H10)
                    ' ############################################################
                    ' calcule du bytes checksum
                    RSSDOClient(11) = PartialChecksum Xor RSSDOClient(3)

                    ComPort.Write(RSSDOClient, 0, 12)
                    ' ############################################################
                    ' on traite le message entrant
                    If LectureRSMessageQueue() = False Then
                        Exit Function
                    End If

                    If RSSDOServeur(3) = &H80 Then
                        AbortCode = RSSDOServeur(7) * 1.0 + RSSDOServeur(8) * 256.0 + RSSDOServeur(9) * 65536.0 + RSSDOServeur(10) * 16777216.0
                        ' The example reply &H05 has Size 2, so Donnees grows by 5 bytes copied
                        ' from reply bytes 4 to 8. After one full segment IndexBufferLecture goes
                        ' from -1 to 6.
                        Exit Function
                    ElseIf (RSSDOServeur(3) And &H10) = &H10 And Toggle = 1 Or (RSSDOServeur(3) And &H10) = 0 And Toggle = 0 Then
                        ' A segment is used only if its toggle bit is the expected one. Size is the count
                        ' of unused bytes in bits 1 to 3, so a reply of &H05 is the last segment
                        ' with 5 data bytes.
                        Size = (RSSDOServeur(3) \ &H2) And &H7
                        ReDim Preserve Donnees(IndexBufferLecture + 7 - Size)
                        For Cpt = 1 To 7 - Size
                            Donnees(IndexBufferLecture + Cpt) = RSSDOServeur(Cpt + 3)
                        Next Cpt
                        IndexBufferLecture += 7 - Size

                    End If

                    ' récepetiobipn de la trame suivante
                    If Toggle = 0 Then Toggle = 1 Else Toggle = 0

                    ' récupère le Ack bit
                    AckBit = RSSDOServeur(3) And &H1

                    ' Cpt is the total announced by the device minus the bytes received so far,
                    ' IndexBufferLecture + 1.
                    If XBus_NbOcLeft >= 50 Then
                        ' pourcentage de progression de la tâche
                        Cpt = XBus_NbOcLeft - IndexBufferLecture - 1
                        If IdentClient(ClientNumber).WithNotification Then
                            If Math.Abs(NotifTimer - DateAndTime.Timer) > 1 Then
                                IdentClient(ClientNumber).Callback.Sub_ServerCommandProgress(XBus_NbOcLeft, Cpt)
                                NotifTimer = DateAndTime.Timer
                            End If
                        End If
                    End If
                Loop Until AckBit = 1

                If IdentClient(ClientNumber).WithNotification Then
                    IdentClient(ClientNumber).
                        Callback.Sub_ServerCommandProgress(XBus_NbOcLeft, 0)
                End If
                Return Msg_OK
            Else
                ' Any other command byte is treated as a failure, and its bytes 7 to 10 are still
                ' read as an abort code.
                AbortCode = RSSDOServeur(7) * 1.0 + RSSDOServeur(8) * 256.0 + RSSDOServeur(9) * 65536.0 + RSSDOServeur(10) * 16777216.0
            End If
        End If
        Msg_OK = False
        Return Msg_OK
    End Function


    ''' <summary>
    ''' Sends the last request again unchanged; it is still in RSSDOClient. Stale input is dropped
    ''' first, so the next reply is read from a clean buffer.
    ''' </summary>
    Private Sub RetransmitMsg()
        ' on retransmet le message
        ComPort.DiscardInBuffer()
        ComPort.Write(RSSDOClient, 0, 12)
    End Sub

    Private Sub TransmitErrFrame()
        ' on transmet une trame d'erreur
        ComPort.DiscardInBuffer()
        ' Error frame: start mark, error type, node id and the check byte type Xor node, four
        ' bytes in all, in a buffer of its own so the request can still be sent again.
        Dim ErrFrame() As Byte = {RSSDOClient(0), c_RS_ERRMSGTYPE, RSSDOClient(2), c_RS_ERRMSGTYPE Xor RSSDOClient(2)}
        ComPort.Write(ErrFrame, 0, 4)
    End Sub

    ''' <summary>
    ''' Reads one byte at a time until a full frame with a valid checksum arrives, or until
    ''' CommError is set. Each header fault, checksum fault or device error frame adds 10 to its
    ''' counter, and each timeout adds 35. A good frame takes 1 off each counter. A counter reaching
    ''' 100 (200 for timeouts) ends the wait with False.
    ''' </summary>
    Private Function LectureRSMessageQueue() As Boolean
        Dim tmpBuff() As Byte
        Dim TK_timeout As Single
        Dim End_Loop As Boolean
        Dim Fini As Boolean
        ReDim tmpBuff(1)
        End_Loop = False
        ' Any exception jumps to the label at the end, so the function returns False without
        ' raising.
        On Error GoTo ErrorHandler
        RSRTXIndex = 0
        ' des corruptions peuvent apparaitre en cas d'erreur
        Fini = False
        CommError = False

        ' Deadline for the whole frame; it is pushed back each time a resend or an error frame
        ' restarts the wait.
        TK_timeout = DateAndTime.Timer + Var_COM_TIMEOUT
        Do
            If ComPort.BytesToRead > 0 Then
                ComPort.Read(tmpBuff, 0, 1)
                ' While fewer than 4 bytes are held, a start mark byte always restarts the header.
                ' Bytes received before any start mark are dropped.
                If RSRTXIndex < 4 Then
                    'attente de Start Mark  et du message du serveur type
                    If tmpBuff(0) = c_RS_S_START_MARK Then
                        RSSDOServeur(0) = c_RS_S_START_MARK
                        RSRTXIndex = 1
                    ElseIf RSRTXIndex > 0 Then
                        RSSDOServeur(RSRTXIndex) = tmpBuff(0)
                        RSRTXIndex += 1
                        ' The header is rejected if the type is neither a reply nor an error
                        ' frame, if the node id differs from the request, or if it is an error
                        ' frame whose check byte is not type Xor node.
                        If RSRTXIndex = 4 Then
                            ' on vérifie si c'est bien un message 86 destiné au Station X
                            If Not RSSDOServeur(1) = c_RS_S2MMSGTYPE And Not RSSDOServeur(1) = c_RS_ERRMSGTYPE Or
                                                                   Not RSSDOServeur(2) = RSSDOClient(2) Or
                                                                   RSSDOServeur(1) = c_RS_ERRMSGTYPE And
                                                                   Not RSSDOServeur(3) = (RSSDOServeur(1) _
                                                                                          Xor RSSDOServeur(2)
                                                                   ) Then
                                ' A bad header counts as a response fault; an error frame asks the
                                ' device to send its reply again.
                                RspErrCpt = RspErrCpt + 10
                                If RspErrCpt >= 100 Then
                                    CommError = True
                                Else
                                    TransmitErrFrame()
                                    RSRTXIndex = 0
                                    TK_timeout = DateAndTime.Timer + Var_COM_TIMEOUT
                                End If
                            End If

                            ' A well-formed error frame from the device means it rejected the
                            ' request, so the request is resent.
                            If RSSDOServeur(1) = c_RS_ERRMSGTYPE Then
                                If RSSDOServeur(2) = RSSDOClient(2) _
                                    And RSSDOServeur(3) = (RSSDOServeur(1) Xor _
                                                           RSSDOServeur(2)) Then
                                    ReqErrCpt = ReqErrCpt + 10
                                    If ReqErrCpt >= 100 Then
                                        CommError = True
                                    Else
                                        RetransmitMsg()
                                        RSRTXIndex = 0
                                        TK_timeout = DateAndTime.Timer + Var_COM_TIMEOUT
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf RSRTXIndex < 12 Then
                    ' on reconstitue la trame
                    RSSDOServeur(RSRTXIndex) = tmpBuff(0)
                    RSRTXIndex += 1
                End If
            End If

            ' on vérifie si on a lu tous les bytes du message
            If RSRTXIndex = 12 Then
                ' msg Check Sum
                If RSSDOServeur(11) = (RSSDOServeur(1) Xor RSSDOServeur(2) Xor
                                                  RSSDOServeur(3) Xor
                                                  RSSDOServeur(4) Xor
                                                  RSSDOServeur(5) Xor
                                                  RSSDOServeur(6) Xor
                                                  RSSDOServeur(7) Xor
                                                  RSSDOServeur(8) Xor
                                                  RSSDOServeur(9) Xor
                                                  RSSDOServeur(10)) Then
                    ' A good frame slowly pays back earlier faults, one point per counter, so only
                    ' repeated faults reach the limits.
                    If ReqErrCpt > 0 Then ReqErrCpt -= 1
                    If RspErrCpt > 0 Then RspErrCpt -= 1
                    Fini = True
                Else
                    ' A checksum mismatch discards the whole frame and asks the device for it
                    ' again.
                    RspErrCpt = RspErrCpt + 10
                    If RspErrCpt >= 100 Then
                        CommError = True
                    Else
                        TransmitErrFrame()
                        RSRTXIndex = 0
                        TK_timeout = DateAndTime.Timer + Var_COM_TIMEOUT
                    End If
                End If
            ElseIf (DateAndTime.Timer - TK_timeout + 172800) Mod 86400 < 43200 Then
                ' leve une erreur en cas de time out
                ' (Timer starts again from 0 at midnight, so the time past the deadline is taken
                ' modulo a day, and up to half a day past it counts as late.)
                RspErrCpt = RspErrCpt + 35
                If RspErrCpt >= 200 Then
                    CommError = True
                Else
                    RetransmitMsg()
                    RSRTXIndex = 0
                    TK_timeout = DateAndTime.Timer + Var_COM_TIMEOUT
                End If
            End If
        Loop While (Not Fini) _
            And (Not CommError)
        ' True only when a checksummed frame was received; False when CommError ended the loop.
        Return Fini
' Reached only through On Error, and it falls straight to End Function, so the result is False.
ErrorHandler:
    End Function

End Module

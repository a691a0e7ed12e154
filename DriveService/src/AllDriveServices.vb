' Implements the drive service contract that clients call over WCF to register, pick a
' communication peripheral and read or write drive parameters by index and sub-index. A client
' first calls Fct_AddClientReference, which sets up shared server state on the first call and
' returns a slot number that later read, write and remove calls pass back. Each read or write goes
' either to the simulated-device list or to the RS232, IXXAT CAN or EtherCAT send routine chosen
' by the configured peripheral type. The shared CommandeEnCours flag allows only one such request
' at a time. Removing the last client while connected closes the peripheral and resets the server,
' so the next registration initializes again.
Imports System.ServiceModel
Imports DriveInterface

Public Class AllDriveServices
    Implements IDriveService

    ''' <summary>
    ''' Registers the calling client in the first free slot of ten and returns its 1-based number,
    ''' or 0 when all ten are taken. For example, with slots 0 and 1 in use, slot 2 is taken and 3
    ''' is returned. The callback channel comes from the current operation context, so this must be
    ''' called through a duplex service call.
    ''' </summary>
    Public Function Fct_AddClientReference(Optional ByVal WithNotification As Boolean = False) As Short Implements IDriveService.Fct_AddClientReference

        Dim index As Short
        Dim IdentifierAttribue As Short

        ' Runs once per server lifetime, until Fct_RemoveClientReference clears InitializedServer
        ' after the last client leaves. The simulated-device list restarts as one placeholder slot
        ' with no devices counted.
        If Not InitializedServer Then

            ReDim SimulDeviceList(0)
            SimulDeviceListIndex = 0

            Var_COM_TIMEOUT = c_COM_TIMEOUT

            Try
                'recup du repertoire des dossiers bddrives.xml et dossier_config.xml
                Using reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders")
                    AllUsersDataPath = reg.GetValue("Common AppData")
                End Using
            Catch
                ' A missing key gives a Nothing reg, and reading from it throws, so this also
                ' covers that case by falling back to the executable's folder.
                AllUsersDataPath = My.Application.Info.DirectoryPath
            End Try

            ComPortManagement.InitComConfigInterface()
            CANopenIxxatManagement.InitComConfigInterface()

            InitializedServer = True

        End If

        For index = 0 To 9 'max 10 clients
            If IdentClient(index).Number = 0 Then
                IdentClient(index).Number = index + 1
                IdentifierAttribue = index + 1

                IdentClient(index).Callback = OperationContext.Current.GetCallbackChannel(Of IDriveCallbackService)

                IdentClient(index).WithNotification = WithNotification

                Exit For

            End If

        Next index

        ' When no free slot was found, the loop runs to completion and leaves index at 10, so this
        ' test tells a filled slot from a full table.
        If index <= 9 Then
            NbClients += 1
        Else
            IdentifierAttribue = 0
        End If

        Return IdentifierAttribue

    End Function

    ''' <summary>
    ''' Returns -1 without showing the dialog if another configuration dialog is already open.
    ''' Otherwise it returns the peripheral state left by the dialog and passes back its type and
    ''' info string.
    ''' </summary>
    Public Function Fct_CommConfig(ByVal ClientNumber As Short, ByRef ComType As SByte, ByRef ComInfos As String, Optional ByVal Langue As Integer = 3) As SByte Implements IDriveService.Fct_CommConfig

        'Mise en place de la configuration de communication

        If ComConfigEnCours Then
            Return -1
        End If

        ComConfigEnCours = True

        LangueCourante = Langue

        Try

            'Affichage de la fenetre de com config
            FenetreComConfig.ShowDialog()

            ComType = CommunicationConfig.PeripheralType
            ComInfos = CommunicationConfig.PeripheralInfos

            'retourne l'état de connexion du peripheral de com
            Return CommunicationConfig.PeripheralState ' -1 : erreur ,0 : not connected, 1 connected
        Catch

            Return -1
        Finally

            ' Runs on both the return and the exception path, so a failed dialog does not block
            ' later configuration.
            ComConfigEnCours = False
        End Try

    End Function

    ''' <summary>
    ''' Only copies the saved configuration. It never opens the dialog and takes no busy flag.
    ''' </summary>
    Public Sub Sub_ReadCommConfig(ByRef ComType As SByte, ByRef ComInfos As String, ByRef ComState As SByte) Implements IDriveService.Sub_ReadCommConfig

        'Read current comm config saved
        ComType = CommunicationConfig.PeripheralType
        ComInfos = CommunicationConfig.PeripheralInfos

        ComState = CommunicationConfig.PeripheralState

    End Sub

    ''' <summary>
    ''' Reads one parameter into DonneesLues. The result is ServerOk, ServerBusy or ServerError, or
    ''' the nonzero AbortCode left by the send routine. IndexParam and SousIndexParam are hex digits
    ''' without a prefix, for example "6040" and "0".
    ''' </summary>
    Public Function Fct_ReadPort(ByVal ClientNumber As Short, ByVal NodeID As Short, ByVal IndexParam As String, ByVal SousIndexParam As String, ByRef DonneesLues() As Byte, Optional ByVal TimeOutValue As Short = 1) As Integer Implements IDriveService.Fct_ReadPort

        ' Any runtime error jumps to L0, which still clears the busy flag, so one failing request
        ' cannot lock out later ones.
        On Error GoTo L0

        'raz code de retour
        AbortCode = 0

        Dim index As Short
        Dim indexsimul As UInt16

        ' A second request arriving while one is in progress is refused at once rather than
        ' queued.
        If CommandeEnCours Then
            Return ServerReturnCode.ServerBusy
        End If

        CommandeEnCours = True

        Dim SimulDevice As Boolean
        'controle si on est en simulation le device 
        SimulDevice = False
        ' On a match, Exit For leaves indexsimul on the matching entry, which ReadSimul then uses.
        For indexsimul = 0 To UBound(SimulDeviceList) Step 1
            If NodeID = SimulDeviceList(indexsimul).NodeID Then
                SimulDevice = True
                Exit For
            End If
        Next indexsimul

        'determination de l'index du client appelant
        For index = 0 To 9
            If IdentClient(index).Number = ClientNumber Then
                Exit For
            End If
        Next index

        ' The requested timeout replaces the shared value for this and later requests until
        ' another call sets it.
        Var_COM_TIMEOUT = TimeOutValue

        ReDim DonneesLues(0)

        ' Both identifiers are offsets plus the node number. For example, NodeID 5 gives 1541 and
        ' 1413.
        SDO_TransmitIdentifier = 1536 + NodeID
        SDO_ReceiveIdentifier = 1408 + NodeID

        Dim retour As Boolean

        If SimulDevice Then
            ReadSimul(indexsimul, IndexParam, SousIndexParam, DonneesLues)
            retour = True
        Else
            Select Case CommunicationConfig.PeripheralType
                Case DriveInterface.IDriveService.PeripheralTypes.RS232
                    ' A read passes a byte count of 0 with the array to be filled, while
                    ' Fct_WritePort passes the data length.
                    retour = Send_RS_SDO(index, NodeID, "&h" & IndexParam, "&h" & SousIndexParam, 0, DonneesLues)

                Case DriveInterface.IDriveService.PeripheralTypes.IXXAT_CAN
                    retour = Send_IXXAT_SDO(index, NodeID, "&h" & IndexParam, "&h" & SousIndexParam, 0, DonneesLues)

                Case DriveInterface.IDriveService.PeripheralTypes.Ethercat

                    ' Clamps the timeout to 0..255 for the EtherCAT routine only, so 300 becomes
                    ' 255. Var_COM_TIMEOUT above keeps the unclamped value.
                    If TimeOutValue > 255 Then TimeOutValue = 255
                    If TimeOutValue < 0 Then TimeOutValue = 0

                    retour = Send_Ethercat_SDO(index, NodeID, "&h" & IndexParam, "&h" & SousIndexParam, 0, DonneesLues, TimeOutValue)

                ' This case must clear the busy flag itself because it leaves before the common
                ' exit.
                Case DriveInterface.IDriveService.PeripheralTypes.NotConfigured
                    Fct_ReadPort = ServerReturnCode.ServerError
                    CommandeEnCours = False
                    Exit Function
            End Select
        End If

        ' A peripheral type not listed above leaves retour False and so also ends here as an
        ' error.
        If retour Then
            Fct_ReadPort = ServerReturnCode.ServerOk
        Else
            ' The integer AbortCode is tested as a Boolean, so any nonzero code set during the
            ' exchange is returned in place of ServerError.
            If AbortCode Then
                Fct_ReadPort = AbortCode
            Else
                Fct_ReadPort = ServerReturnCode.ServerError
            End If
        End If

        CommandeEnCours = False

        Exit Function

L0:

        Fct_ReadPort = ServerReturnCode.ServerError

        CommandeEnCours = False

    End Function

    ''' <summary>
    ''' Writes DonneesAEcrire to one parameter and returns codes the same way as Fct_ReadPort.
    ''' </summary>
    Public Function Fct_WritePort(ByVal ClientNumber As Short, ByVal NodeID As Short, ByVal IndexParam As String, ByVal SousIndexParam As String, ByRef DonneesAEcrire() As Byte, Optional ByVal TimeOutValue As Short = 1) As Integer Implements IDriveService.Fct_WritePort

        On Error GoTo L0

        'raz code de retour
        AbortCode = 0

        Dim index As Integer
        Dim NbOctets As Integer
        Dim indexsimul As Integer

        If CommandeEnCours Then
            Return ServerReturnCode.ServerBusy
        End If

        CommandeEnCours = True

        Dim SimulDevice As Boolean
        'controle si on est en simulation le device 
        SimulDevice = False
        For indexsimul = 0 To UBound(SimulDeviceList) Step 1
            If NodeID = SimulDeviceList(indexsimul).NodeID Then
                SimulDevice = True
                Exit For
            End If
        Next indexsimul

        ' Writes to a simulated device are accepted and discarded, reporting success without
        ' touching the bus.
        If SimulDevice Then
            ' nothing
            Fct_WritePort = ServerReturnCode.ServerOk
            CommandeEnCours = False
            Exit Function

        End If

        ' Byte count taken from the array bounds: a 4-byte array has UBound 3, giving 4. A Nothing
        ' array makes UBound raise an error, which L0 turns into ServerError.
        NbOctets = UBound(DonneesAEcrire) + 1

        'determination de l'index du client
        For index = 0 To 9
            If IdentClient(index).Number = ClientNumber Then
                Exit For
            End If
        Next index

        Var_COM_TIMEOUT = TimeOutValue


        SDO_TransmitIdentifier = 1536 + NodeID
        SDO_ReceiveIdentifier = 1408 + NodeID

        Dim retour As Boolean

        Select Case CommunicationConfig.PeripheralType
            Case DriveInterface.IDriveService.PeripheralTypes.RS232
                retour = Send_RS_SDO(index, NodeID, "&h" & IndexParam, "&h" & SousIndexParam, NbOctets, DonneesAEcrire)

            Case DriveInterface.IDriveService.PeripheralTypes.IXXAT_CAN
                retour = Send_IXXAT_SDO(index, NodeID, "&h" & IndexParam, "&h" & SousIndexParam, NbOctets, DonneesAEcrire)

            Case DriveInterface.IDriveService.PeripheralTypes.Ethercat
                If TimeOutValue > 255 Then TimeOutValue = 255
                If TimeOutValue < 0 Then TimeOutValue = 0

                retour = Send_Ethercat_SDO(index, NodeID, "&h" & IndexParam, "&h" & SousIndexParam, NbOctets, DonneesAEcrire, TimeOutValue)

            Case DriveInterface.IDriveService.PeripheralTypes.NotConfigured
                Fct_WritePort = ServerReturnCode.ServerError
                CommandeEnCours = False
                Exit Function
        End Select


        If retour Then
            Fct_WritePort = ServerReturnCode.ServerOk
        Else
            If AbortCode Then
                Fct_WritePort = AbortCode
            Else
                Fct_WritePort = ServerReturnCode.ServerError
            End If
        End If

        CommandeEnCours = False
        Exit Function

L0:

        Fct_WritePort = ServerReturnCode.ServerError
        CommandeEnCours = False

    End Function

    ''' <summary>
    ''' Frees the slot holding ClientNumber and returns how many clients remain. An unknown number
    ''' frees nothing and leaves the count unchanged.
    ''' </summary>
    Public Function Fct_RemoveClientReference(ByVal ClientNumber As Short) As Byte Implements IDriveService.Fct_RemoveClientReference

        Dim index As UInt16

        For index = 0 To 9
            If IdentClient(index).Number = ClientNumber Then
                IdentClient(index).Number = 0

                IdentClient(index).WithNotification = False
                ' Clearing WithNotification and Callback keeps Sub_NotifyAllClients from calling a
                ' departed client.
                IdentClient(index).Callback = Nothing

                NbClients -= 1
                Exit For
            End If
        Next index

        ' The teardown below runs only when the last client leaves while a peripheral is
        ' connected. If none is connected, InitializedServer stays set.
        If NbClients = 0 And CommunicationConfig.PeripheralState = DriveInterface.IDriveService.PeripheralState.Connected Then
            'deconnecter seulement si pas de clients et l'interface est connecté
            Select Case CommunicationConfig.PeripheralType
                Case DriveInterface.IDriveService.PeripheralTypes.RS232
                    'deconnexion RS232
                    RS232_Disconnect()

                Case IDriveService.PeripheralTypes.IXXAT_CAN
                    'deconnexion CAN
                    CAN_IXXAT_Disconnect()

                Case DriveInterface.IDriveService.PeripheralTypes.Ethercat
                    'deconnexion Ethercat
                    Ethercat_Disconnect()

            End Select

            CommunicationConfig.PeripheralState = DriveInterface.IDriveService.PeripheralState.NotConnected
            ' Clears the busy flag in case a request was interrupted, so the next session can
            ' start commands.
            CommandeEnCours = False

            ReDim SimulDeviceList(0)
            SimulDeviceListIndex = 0
            SimulDeviceList(0).NodeID = 0
            SimulDeviceList(0).FilesPath = ""

            ' Forces Fct_AddClientReference to redo registry lookup, simulated-list reset and
            ' interface setup for the next client.
            InitializedServer = False

            FenetreComConfig.DeverrouillerInterface()

        End If

        Return NbClients

    End Function

    Public Function Fct_ReadServerFeatures() As UInteger Implements IDriveService.Fct_ReadServerFeatures

        'determine les fonctionnalités du serveur ( ex : pour le supporte ou non des notifications ...)
        Return 1

    End Function

    ''' <summary>
    ''' Sends a notification to every registered client that asked for them. A call arriving while a
    ''' broadcast is already running is dropped.
    ''' </summary>
    Public Sub Sub_NotifyAllClients(ByVal NotificationType As Short, ByVal Param1 As String, ByVal Param2 As String) Implements IDriveService.Sub_NotifyAllClients

        Dim index As Integer

        If NotificationEnCours Then Exit Sub

        NotificationEnCours = True

        For index = 0 To 9
            With IdentClient(index)
                If .WithNotification Then
                    ' A failure from one client's callback, such as a closed channel, is swallowed
                    ' so the others are still notified.
                    Try
                        .Callback.Sub_ServerNotification(NotificationType, Param1, Param2)

                    Catch

                    End Try
                End If
            End With
        Next index

        NotificationEnCours = False

    End Sub

    ''' <summary>
    ''' Adds a simulated device or updates the file path of one already listed. Reads for its NodeID
    ''' are then served by ReadSimul and writes are discarded.
    ''' </summary>
    Public Sub Sub_StartDeviceSimul(ByVal NodeID As Short, ByVal FilesPath As String) Implements IDriveService.Sub_StartDeviceSimul

        'enregistre un device en mode simulation, pas de dialogue physique sur le bus

        Dim indexDevice As Byte
        Dim deviceExisting As Boolean

        deviceExisting = False

        For indexDevice = 0 To UBound(SimulDeviceList)
            If NodeID = SimulDeviceList(indexDevice).NodeID Then
                deviceExisting = True
                Exit For
            End If
        Next indexDevice

        If deviceExisting Then
            'petits travaux : le device existe déjà
            SimulDeviceList(indexDevice).FilesPath = FilesPath

        Else
            'on ajoute le device
            'ajuste la taille du tableau de config de devices
            If SimulDeviceListIndex > 0 Then
                ReDim Preserve SimulDeviceList(UBound(SimulDeviceList) + 1)
            End If
            SimulDeviceList(SimulDeviceListIndex).NodeID = NodeID
            SimulDeviceList(SimulDeviceListIndex).FilesPath = FilesPath
            SimulDeviceListIndex += 1

        End If

    End Sub

    ''' <summary>
    ''' Removes a simulated device by NodeID. If several entries match, the last one is removed,
    ''' because the search has no early exit.
    ''' </summary>
    Public Sub Sub_StopDeviceSimul(ByVal NodeID As Short) Implements IDriveService.Sub_StopDeviceSimul

        'retire un device du mode simulation

        Dim indexDevice As Integer
        Dim deviceExisting As Boolean
        Dim deviceIndex As Integer

        deviceExisting = False

        For indexDevice = 0 To UBound(SimulDeviceList)
            If NodeID = SimulDeviceList(indexDevice).NodeID Then
                deviceExisting = True
                deviceIndex = indexDevice
            End If
        Next indexDevice

        If deviceExisting Then

            'si la place dans la liste pas a la fin de la liste on deplace
            If deviceIndex <> UBound(SimulDeviceList) Then 'on deplace les élements
                For indexDevice = deviceIndex To UBound(SimulDeviceList) - 1
                    SimulDeviceList(indexDevice) = SimulDeviceList(indexDevice + 1)
                Next indexDevice
            End If

            'on supprime la place la plus haute
            If UBound(SimulDeviceList) > 0 Then
                ReDim Preserve SimulDeviceList(UBound(SimulDeviceList) - 1)
            Else
                ' The last remaining slot is cleared rather than removed, so the list keeps one
                ' slot as Sub_StartDeviceSimul expects.
                If UBound(SimulDeviceList) = 0 Then
                    SimulDeviceList(0).NodeID = 0
                    SimulDeviceList(0).FilesPath = ""
                End If
            End If

            SimulDeviceListIndex -= 1

        End If

    End Sub

    ''' <summary>
    ''' Closes the connected peripheral but keeps registered clients and the simulated-device list.
    ''' Any exception during disconnection is swallowed.
    ''' </summary>
    Public Sub Sub_StopPeripheral() Implements IDriveService.Sub_StopPeripheral

        'ferme le périphérique (port com, can ...) sans libérer les ports

        Try

            If CommunicationConfig.PeripheralState = DriveInterface.IDriveService.PeripheralState.Connected Then
                'deconnecter seulement si l'interface est connecté
                Select Case CommunicationConfig.PeripheralType
                    Case DriveInterface.IDriveService.PeripheralTypes.RS232
                        'deconnexion RS232
                        RS232_Disconnect()

                    Case IDriveService.PeripheralTypes.IXXAT_CAN
                        'deconnexion CAN
                        CAN_IXXAT_Disconnect()

                    Case DriveInterface.IDriveService.PeripheralTypes.Ethercat
                        'deconnexion Ethercat
                        Ethercat_Disconnect()
                End Select

                CommunicationConfig.PeripheralState = DriveInterface.IDriveService.PeripheralState.NotConnected

                ' Clears the info string so Sub_ReadCommConfig reports no peripheral details after
                ' the stop.
                CommunicationConfig.PeripheralInfos = ""

                FenetreComConfig.DeverrouillerInterface()

                'le serveur peut accepter les requetes des clients
                CommandeEnCours = False

            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Numeric codes, exposed as a public nested enum, under which parameter data types are
    ''' identified.
    ''' </summary>
    Public Enum DataTypes As Integer
        Integer8 = 2
        Integer16 = 3
        Integer32 = 4
        Unsigned8 = 5
        Unsigned16 = 6
        Unsigned32 = 7
        VisibleString = 9
        OctetString = 10
    End Enum

    ''' <summary>
    ''' Results of Fct_ReadPort and Fct_WritePort. Those functions can also return a nonzero
    ''' AbortCode in the same Integer, so callers should test for these three values first.
    ''' </summary>
    Public Enum ServerReturnCode As Integer
        ServerOk = 1
        ServerBusy = 2
        ServerError = 3
    End Enum

End Class

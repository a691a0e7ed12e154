' Holds the state shared by the service modules: connected clients, the communication
' configuration, simulated devices and the last SDO abort code.
Imports DriveInterface

Module GlobalDeclarations

    ''' <summary>
    ''' Ten client slots, indexes 0 to 9. Send_Ethercat_SDO and ReportSdoProgress index them by
    ''' client number.
    ''' </summary>
    Public IdentClient(9) As TypeClient
    Public AllUsersDataPath As String

    Public FenetreComConfig As New ComConfig
    ''' <summary>
    ''' The enum values are stored as SByte, so they must fit in the range -128 to 127.
    ''' </summary>
    Public Structure CommConfigType
        ''' <summary>
        ''' Holds IDriveService.PeripheralTypes and IDriveService.PeripheralState values.
        ''' </summary>
        Dim PeripheralType As SByte
        Dim PeripheralInfos As String
        Dim PeripheralState As SByte
    End Structure
    Public CommunicationConfig As CommConfigType
    Public Structure TypeClient
        Dim Number As Short
        Dim WithNotification As Boolean
        Dim Callback As IDriveCallbackService
    End Structure

    Public CommandeEnCours As Boolean = False
    Public NotificationEnCours As Boolean = False
    Public ComConfigEnCours As Boolean = False
    Public InitializedServer As Boolean = False
    Public LangueCourante As Integer = 3
    Public NbClients As Integer

    Public Structure TypeDevice
        Dim NodeID As Short
        Dim FilesPath As String
    End Structure


    Public SDO_TransmitIdentifier As Integer
    Public SDO_ReceiveIdentifier As Integer

    Public IndexBufferLecture As Integer

    ''' <summary>
    ''' Indexed by ReadSimul. FilesPath is the folder that holds the device's parameter files.
    ''' </summary>
    Public SimulDeviceList() As TypeDevice
    Public SimulDeviceListIndex As Short


    Public AvailableComPortList() As String
    ''' <summary>
    ''' Set by Send_Ethercat_SDO on a -500 result.
    ''' </summary>
    Public AbortCode As Integer

End Module

''' <summary>
''' The service contract that client programs call. Operations run one at a time; callbacks are
''' one-way so the service can make them from inside an operation.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IDriveCallbackService), SessionMode:=SessionMode.Required)>
Public Interface IDriveService

    Enum PeripheralTypes As SByte
        NotConfigured = -1
        RS232 = 0
        IXXAT_CAN = 1
        Ethercat = 2
    End Enum

    Enum PeripheralState As SByte
        Unknown = -1
        NotConnected = 0
        Connected = 1
    End Enum

    <OperationContract()>
    Function Fct_AddClientReference(Optional ByVal WithNotification As Boolean = False) As Short

    <OperationContract()>
    Function Fct_CommConfig(ByVal ClientNumber As Short, ByRef ComType As SByte, ByRef ComInfos As String, Optional ByVal Langue As Integer = 3) As SByte

    <OperationContract()>
    Sub Sub_ReadCommConfig(ByRef ComType As SByte, ByRef ComInfos As String, ByRef ComState As SByte)

    <OperationContract()>
    Function Fct_ReadPort(ByVal ClientNumber As Short, ByVal NodeID As Short, ByVal IndexParam As String, ByVal SousIndexParam As String, ByRef DonneesLues() As Byte, Optional ByVal TimeOutValue As Short = 1) As Integer

    <OperationContract()>
    Function Fct_WritePort(ByVal ClientNumber As Short, ByVal NodeID As Short, ByVal IndexParam As String, ByVal SousIndexParam As String, ByRef DonneesAEcrire() As Byte, Optional ByVal TimeOutValue As Short = 1) As Integer

    <OperationContract()>
    Function Fct_RemoveClientReference(ByVal ClientNumber As Short) As Byte

    <OperationContract()>
    Function Fct_ReadServerFeatures() As UInteger

    <OperationContract()>
    Sub Sub_NotifyAllClients(ByVal NotificationType As Short, ByVal Param1 As String, ByVal Param2 As String)

    <OperationContract()>
    Sub Sub_StartDeviceSimul(ByVal NodeID As Short, ByVal FilesPath As String)

    <OperationContract()>
    Sub Sub_StopDeviceSimul(ByVal NodeID As Short)

    <OperationContract()>
    Sub Sub_StopPeripheral()

End Interface

''' <summary>
''' What the service calls back on a client: notifications, and the progress of a long transfer
''' (total bytes, bytes still to go).
''' </summary>
Public Interface IDriveCallbackService

    <OperationContract(IsOneWay:=True)>
    Sub Sub_ServerNotification(ByVal NotificationType As Short, ByVal Param1 As String, ByVal Param2 As String)

    <OperationContract(IsOneWay:=True)>
    Sub Sub_ServerCommandProgress(ByVal TotalBytes As Integer, ByVal BytesRemaining As Integer)

End Interface

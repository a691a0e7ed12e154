''' <summary>
''' Appends one line, stamped by GetEventDateTime_Str, to Info.log under AllUsersDataPath.
''' </summary>
Module LogFileManagement

    Public Sub MessageToLogFile(ByVal Message As String)
        My.Computer.FileSystem.WriteAllText(AllUsersDataPath & "\DriveStudio\DriveServer\Info.log", EthercatManagement.GetEventDateTime_Str & " " & Message & vbCrLf, True)
    End Sub

End Module

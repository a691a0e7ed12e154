Module LogFileManagement

    ''' <summary>
    ''' Appends one timestamped line ending in CR LF. The DriveServer folder must already exist,
    ''' because WriteAllText does not create it.
    ''' </summary>
    Public Sub MessageToLogFile(ByVal Message As String)
        Dim MessageAEcrire As String
        MessageAEcrire = EthercatManagement.GetEventDateTime_Str
        My.Computer.FileSystem.WriteAllText(AllUsersDataPath & "\DriveStudio\DriveServer\Info.log", MessageAEcrire & " " & Message & Chr(13) & Chr(10), True)
    End Sub

End Module

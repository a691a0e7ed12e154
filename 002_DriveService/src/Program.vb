Imports System.ServiceModel
Imports System.Threading

Module Program

    Public ServiceHost As ServiceHost

    ''' <summary>
    ''' Opens the WCF host (address and binding in App.config) on the calling thread, whose Windows
    ''' Forms context then runs every operation, so the ComConfig dialog shows on that thread.
    ''' </summary>
    Public Sub OpenServiceHost()
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ServiceHost = New ServiceHost(GetType(AllDriveServices))
        ServiceHost.Open()
    End Sub

    <STAThread()>
    Public Sub Main()
        Application.EnableVisualStyles()
        OpenServiceHost()
        AddHandler Application.ApplicationExit, Sub() ServiceHost.Close()
        Application.Run()
    End Sub

End Module

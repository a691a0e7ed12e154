' Lets the user pick a communication peripheral (serial RS232, IXXAT CAN or EtherCAT), start or
' stop the link, and remembers the last choice that connected in an XML file under the all-users
' data path. The start/stop handler calls the connect or disconnect routine of the checked option,
' then locks or unlocks the window's group boxes and updates the shared CommunicationConfig state,
' type and info text. A connect routine that returns True leads to MiseAJourFichierConfig writing
' LastPeripheral.xml. Each time the window's visibility changes, UpdateInterface reads that file
' back and reselects the saved option, port or interface, and speed.
Option Explicit On
Option Strict Off

Imports DriveInterface
Imports System.ServiceModel
Imports System.Runtime.InteropServices

Public NotInheritable Class ComConfig

    ''' <summary>
    ''' Works as a toggle keyed on CommunicationConfig.PeripheralState: Connected means stop,
    ''' anything else (including Unknown after an earlier failure) means start. Only the checked
    ''' option's routine is called, so the checked option must still match the link that is open.
    ''' </summary>
    Private Sub Btn_StartStopCOM_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Btn_StartStopCOM.Click

        If CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Connected Then
            Try       'le port série est en communication => on la stoppe

                If Opt_Serial.Checked Then
                    RS232_Disconnect()
                ElseIf Opt_CanIxxat.Checked Then
                    CAN_IXXAT_Disconnect()
                ElseIf Opt_Ethercat.Checked Then
                    Ethercat_Disconnect()
                End If
                ' Re-enables the group boxes and restores the start caption so a new link type can
                ' be chosen.
                DeverrouillerInterface()

                CommunicationConfig.PeripheralState = IDriveService.PeripheralState.NotConnected
                CommunicationConfig.PeripheralInfos = ""

            Catch ex As Exception
                DeverrouillerInterface()
                CommunicationConfig.PeripheralInfos = ""
                ' When the disconnect fails, the state drops to Unknown and the type to not
                ' configured, instead of NotConnected.
                CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Unknown
                CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.NotConfigured
            End Try
        Else        'le port série n'est pas en communication => on démarre la liaison

            Try
                If Opt_Serial.Checked Then

                    ' The configuration file is written only after a True result; a False result
                    ' leaves the window unlocked and the saved file untouched.
                    If RS232_Connect() Then
                        VerrouillerInterface()
                        MiseAJourFichierConfig()
                    Else
                        DeverrouillerInterface()
                    End If
                ElseIf Opt_CanIxxat.Checked Then

                    If CAN_IXXAT_Connect() Then
                        VerrouillerInterface()
                        MiseAJourFichierConfig()
                    Else
                        DeverrouillerInterface()
                    End If

                ElseIf Opt_Ethercat.Checked Then

                    If Ethercat_Connect() Then
                        VerrouillerInterface()
                        MiseAJourFichierConfig()
                    Else
                        DeverrouillerInterface()
                    End If

                Else
                    ' With no option checked nothing is attempted and the type is only marked as
                    ' not configured.
                    CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.NotConfigured
                End If

                ' The window closes itself only when the shared state reads Connected after the
                ' attempt; otherwise it stays open for another try.
                If CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Connected Then
                    Btn_Close_Click(Nothing, New System.EventArgs)
                End If

            Catch ex As Exception
                ' A failure once the link is up (saving the configuration) closes the link again.
                If CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Connected Then
                    If Opt_Serial.Checked Then RS232_Disconnect()
                    If Opt_CanIxxat.Checked Then CAN_IXXAT_Disconnect()
                    If Opt_Ethercat.Checked Then Ethercat_Disconnect()
                End If
                ' Whatever failed, the state ends as Unknown, which is not Connected, so the next
                ' click takes the start branch again.
                DeverrouillerInterface()
                CommunicationConfig.PeripheralInfos = ""
                CommunicationConfig.PeripheralState = IDriveService.PeripheralState.Unknown
                CommunicationConfig.PeripheralType = IDriveService.PeripheralTypes.NotConfigured
            End Try

        End If


    End Sub

    ''' <summary>
    ''' Scans only direct children of the form, disabling each GroupBox so port, speed and type
    ''' settings are frozen while a link is open.
    ''' </summary>
    Public Sub VerrouillerInterface()
        Dim Ctrl As Control
        For Each Ctrl In Me.Controls
            If TypeOf Ctrl Is GroupBox Then
                Ctrl.Enabled = False
            End If
        Next
        Btn_StartStopCOM.Text = "Stop communication"
    End Sub

    ''' <summary>
    ''' Counterpart of VerrouillerInterface: the same GroupBox scan re-enabled, plus the start
    ''' caption.
    ''' </summary>
    Public Sub DeverrouillerInterface()
        Dim Ctrl As Control
        For Each Ctrl In Me.Controls
            If TypeOf Ctrl Is GroupBox Then
                Ctrl.Enabled = True
            End If
        Next
        Btn_StartStopCOM.Text = "Start the peripheral"
    End Sub

    ''' <summary>
    ''' Unlike VerrouillerInterface it also disables both buttons and shows the wait cursor, and it
    ''' leaves the caption unchanged; DeverrouillerFenetre undoes exactly these changes.
    ''' </summary>
    Public Sub VerrouillerFenetre()
        Dim Ctrl As Control
        For Each Ctrl In Me.Controls
            If TypeOf Ctrl Is GroupBox Then
                Ctrl.Enabled = False
            End If
        Next
        Btn_StartStopCOM.Enabled = False
        Btn_Close.Enabled = False
        Cursor.Current = Cursors.WaitCursor
    End Sub

    Public Sub DeverrouillerFenetre()
        Dim Ctrl As Control
        For Each Ctrl In Me.Controls
            If TypeOf Ctrl Is GroupBox Then
                Ctrl.Enabled = True
            End If
        Next
        Btn_StartStopCOM.Enabled = True
        Btn_Close.Enabled = True
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' UpdateInterface indexes the combo boxes' Tag as a list running parallel to Items, so
    ''' whatever fills the lists here must keep the two in step.
    ''' </summary>
    Private Sub Btn_RefreshRS232_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_RefreshRS232.Click
        ComPortManagement.InitComConfigInterface()
    End Sub

    Private Sub Btn_RefreshIXXAT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_RefreshIXXAT.Click
        CANopenIxxatManagement.InitComConfigInterface()
    End Sub

    Private Sub Btn_RefreshEthercat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_RefreshEthercat.Click
        EthercatManagement.InitComConfigInterface()
    End Sub

    ''' <summary>
    ''' Only the checking side acts; the event raised when the previous option is unchecked does
    ''' nothing, so the chosen option's box ends up the only one visible.
    ''' </summary>
    Private Sub Opt_Serial_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Opt_Serial.CheckedChanged
        If Opt_Serial.Checked Then
            GB_Ethercat.Visible = False
            GB_CanIXXAT.Visible = False
            GB_Serial.Visible = True
        End If
    End Sub

    Private Sub Opt_CanIxxat_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Opt_CanIxxat.CheckedChanged
        If Opt_CanIxxat.Checked Then
            GB_Ethercat.Visible = False
            GB_Serial.Visible = False
            GB_CanIXXAT.Visible = True
        End If
    End Sub

    Private Sub Opt_Ethercat_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Opt_Ethercat.CheckedChanged
        If Opt_Ethercat.Checked Then
            GB_Serial.Visible = False
            GB_CanIXXAT.Visible = False
            GB_Ethercat.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reloading on every visibility change means reopening the window shows the last saved
    ''' peripheral again.
    ''' </summary>
    Private Sub ComConfig_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        UpdateInterface()
    End Sub

    ''' <summary>
    ''' A Static local in an instance method lives per form instance, so the layout shift below runs
    ''' once per instance, while Serial is checked on every load before UpdateInterface may override
    ''' it.
    ''' </summary>
    Private Sub ComConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Static FirstLoad As Boolean = True

        Opt_Serial.Checked = True

        If FirstLoad Then
            FirstLoad = False

            Try
                ' As shown, IsthercatAutorized returns False, so the option is hidden and the
                ' layout shrinks; an exception from it is swallowed and leads to the same path.
                If IsthercatAutorized() Then
                    Opt_Ethercat.Visible = True
                    ' Exit Sub skips the layout shift, keeping the designer positions when
                    ' EtherCAT is allowed.
                    Exit Sub
                End If
            Catch ex As Exception

            End Try

            Opt_Ethercat.Visible = False
            ' Takes away the 19 pixels the hidden option used and lifts the boxes by the same
            ' amount.
            GB_CommunicationType.Size = New Size(GB_CommunicationType.Size.Width, GB_CommunicationType.Size.Height - 19)
            ' The serial box takes the IXXAT box's X and its Y less 19; for example, IXXAT at
            ' Y=120 puts the serial box at Y=101.
            GB_Serial.Location = New Point(GB_CanIXXAT.Location.X, GB_CanIXXAT.Location.Y - 19)
            GB_CanIXXAT.Location = New Point(GB_CanIXXAT.Location.X, GB_CanIXXAT.Location.Y - 19)
            GB_Ethercat.Location = New Point(GB_CanIXXAT.Location.X, GB_CanIXXAT.Location.Y - 19)

        End If
    End Sub

    ''' <summary>
    ''' Declared without a return type, so under Option Strict Off it returns Object.
    ''' </summary>
    Private Function IsthercatAutorized()
        Return False
    End Function

    Private Sub Btn_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Close.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds a new document each time and replaces the file, so only one LastConfiguration is
    ''' kept. Type codes are 0 serial, 1 IXXAT and 2 EtherCAT, and all five PeripheralParam elements
    ''' are written, unused ones as empty text.
    ''' </summary>
    Private Sub MiseAJourFichierConfig()
        Dim Racine As System.Xml.XmlElement
        Dim LastPeriph As System.Xml.XmlElement
        Dim ElemNoeud As System.Xml.XmlElement
        Dim PeriphType As String = ""
        Dim PeriphParam(4) As String
        Dim i As UInt16

        For i = 0 To 4
            PeriphParam(i) = "" 'initialise les params
        Next

        If Opt_Serial.Checked Then      'série RS232
            PeriphType = "0"
            PeriphParam(0) = CboSelectComPort.Text
            PeriphParam(1) = CboSelectComSpeed.Text
        ElseIf Opt_CanIxxat.Checked Then        'serial Can IXXAT
            PeriphType = "1"
            If CboSelectIXXATInterface.SelectedIndex <> -1 Then
                ' For IXXAT the saved value is the Tag entry at the selected index rather than the
                ' display text; UpdateInterface converts it back to a number and compares it with
                ' the same Tag list.
                PeriphParam(0) = CboSelectIXXATInterface.Tag(CboSelectIXXATInterface.SelectedIndex).ToString()
            End If
            PeriphParam(1) = CboSelectIXXATSpeed.Text
        ElseIf Opt_Ethercat.Checked Then
            PeriphType = "2"        'Ethercat
            If CboSelectEthercatInterface.SelectedIndex <> -1 Then
                ' For EtherCAT the display text itself is saved, and no speed is stored.
                PeriphParam(0) = CboSelectEthercatInterface.Items(CboSelectEthercatInterface.SelectedIndex).ToString
            End If
        End If

        Dim XmlCfgFile As New System.Xml.XmlDocument()

        Dim XmlProcessing As System.Xml.XmlProcessingInstruction
        XmlProcessing = XmlCfgFile.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""ISO-8859-1""")
        XmlCfgFile.AppendChild(XmlProcessing)
        Racine = XmlCfgFile.CreateElement("ConfigurationList")
        XmlCfgFile.AppendChild(Racine)

        LastPeriph = XmlCfgFile.CreateElement("LastConfiguration")
        Racine.AppendChild(LastPeriph)

        ElemNoeud = XmlCfgFile.CreateElement("PeripheralType")
        ElemNoeud.InnerText = PeriphType
        LastPeriph.AppendChild(ElemNoeud)

        For i = 0 To 4
            ElemNoeud = XmlCfgFile.CreateElement("PeripheralParam" & (i + 1).ToString)
            ElemNoeud.InnerText = PeriphParam(i)
            LastPeriph.AppendChild(ElemNoeud)
        Next

        ' Same path that UpdateInterface reads. XmlDocument.Save does not create missing folders,
        ' so a missing folder throws into the start handler's Catch, which closes the link just
        ' opened.
        XmlCfgFile.Save(AllUsersDataPath & "\DriveStudio\DriveServer\LastPeripheral.xml")

    End Sub

    ''' <summary>
    ''' Does nothing when the file is absent. Every LastConfiguration element and child is scanned,
    ''' so if one appears twice the later value wins; a type text other than 0, 1 or 2 matches no
    ''' case and nothing is selected.
    ''' </summary>
    Public Sub UpdateInterface()
        Dim XmlCfgFile As New System.Xml.XmlDocument()
        Dim PeriphConfigs As Xml.XmlNodeList
        Dim LastPeriph As Xml.XmlNode
        Dim PeriphParams As Xml.XmlNode
        Dim PeriphParam(4) As String
        Dim PeriphType As String = ""

        If My.Computer.FileSystem.FileExists(AllUsersDataPath & "\DriveStudio\DriveServer\LastPeripheral.xml") Then

            ' With no resolver, external DTDs or entities referenced by the file are not fetched
            ' during Load.
            XmlCfgFile.XmlResolver = Nothing
            XmlCfgFile.Load(AllUsersDataPath & "\DriveStudio\DriveServer\LastPeripheral.xml")
            PeriphConfigs = XmlCfgFile.DocumentElement.GetElementsByTagName("LastConfiguration")

            For Each LastPeriph In PeriphConfigs
                For Each PeriphParams In LastPeriph.ChildNodes
                    If PeriphParams.LocalName = "PeripheralType" Then
                        PeriphType = PeriphParams.InnerText
                    ElseIf PeriphParams.LocalName = "PeripheralParam1" Then
                        PeriphParam(0) = PeriphParams.InnerText
                    ElseIf PeriphParams.LocalName = "PeripheralParam2" Then
                        PeriphParam(1) = PeriphParams.InnerText
                    ElseIf PeriphParams.LocalName = "PeripheralParam3" Then
                        PeriphParam(2) = PeriphParams.InnerText
                    ElseIf PeriphParams.LocalName = "PeripheralParam4" Then
                        PeriphParam(3) = PeriphParams.InnerText
                    ElseIf PeriphParams.LocalName = "PeripheralParam5" Then
                        PeriphParam(4) = PeriphParams.InnerText
                    End If
                Next
            Next

            Select Case PeriphType
                Case "0" 'serie
                    Opt_Serial.Checked = True
                    Opt_Serial.PerformClick()
                    Try
                        If CboSelectComPort.Items.Count > 0 Then
                            Dim PortTmp As Byte
                            Dim i As UInt16
                            ' Removes COM in any case and converts the rest to Byte; for example,
                            ' "com3" gives 3, which is then compared with the Tag entries.
                            ' Non-numeric text or a value above 255 throws before the selection is
                            ' cleared, so the Catch leaves the previous selection.
                            PortTmp = Replace(UCase(PeriphParam(0)), "COM", "")
                            ' Cleared first so a port no longer listed leaves no selection rather
                            ' than the old one.
                            CboSelectComPort.SelectedIndex = -1
                            For i = 0 To CboSelectComPort.Items.Count - 1
                                If CboSelectComPort.Tag(i) = PortTmp Then
                                    CboSelectComPort.SelectedIndex = i
                                    Exit For
                                End If
                            Next
                            ' The speed text is restored even when no port matched.
                            CboSelectComSpeed.Text = PeriphParam(1)
                        End If
                    Catch ex As Exception 'le port preferentiel n'est pas trouvé => on n'utilise rien = > useless
                    End Try
                Case "1" ' CanIxxat
                    Opt_CanIxxat.Checked = True
                    Opt_CanIxxat.PerformClick()
                    Try
                        If CboSelectIXXATInterface.Items.Count > 0 Then
                            Dim IdTmp As Int64
                            Dim i As UInt16
                            ' An empty parameter (no interface selected when saving) makes CLng
                            ' throw, so the selection stays as it was.
                            IdTmp = CLng(PeriphParam(0))
                            CboSelectIXXATInterface.SelectedIndex = -1
                            For i = 0 To CboSelectIXXATInterface.Items.Count - 1
                                If CboSelectIXXATInterface.Tag(i) = IdTmp Then
                                    CboSelectIXXATInterface.SelectedIndex = i
                                    Exit For
                                End If
                            Next
                            CboSelectIXXATSpeed.Text = PeriphParam(1)
                        End If
                    Catch ex As Exception 'l'interface préférentielle n'est pas trouvée => on n'utilise rien = > useless
                    End Try
                Case "2" 'Ethercat
                    ' A saved EtherCAT choice is ignored while the option is hidden, leaving
                    ' whichever option is already checked.
                    If Not Opt_Ethercat.Visible Then Exit Sub
                    Opt_Ethercat.Checked = True
                    Opt_Ethercat.PerformClick()
                    Try
                        If CboSelectEthercatInterface.Items.Count > 0 Then
                            Dim NameTmp As String
                            Dim i As UInt16
                            NameTmp = PeriphParam(0)
                            CboSelectEthercatInterface.SelectedIndex = -1
                            For i = 0 To CboSelectEthercatInterface.Items.Count - 1
                                ' Matched by display text, the value MiseAJourFichierConfig saved
                                ' for EtherCAT.
                                If CboSelectEthercatInterface.Items(i) = NameTmp Then
                                    CboSelectEthercatInterface.SelectedIndex = i
                                    Exit For
                                End If
                            Next
                        End If
                    Catch ex As Exception 'l'interface préférentielle n'est pas trouvée => on n'utilise rien = > useless
                    End Try
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Owner-drawn type list. While the list is open, the highlighted item is drawn white on the
    ''' selection background, and when no mouse button is held a tooltip for it is shown for 5000
    ''' ms, three combo heights above the control. Other open-list items are drawn black; the closed
    ''' box is drawn black on white. An index of -1 has no item to draw and only hides the tooltip.
    ''' </summary>
    Private Sub CboSelectEthercatType_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles CboSelectEthercatType.DrawItem

        If e.Index = -1 Then
            ttEcType.Hide(Me)
            Exit Sub
        End If

        If CboSelectEthercatType.DroppedDown Then

            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                ' Cleared before each show so only one tooltip stays active as the highlight
                ' moves.
                ttEcType.RemoveAll()

                If MouseButtons = Windows.Forms.MouseButtons.None Then
                    ttEcType.ToolTipTitle = CboSelectEthercatType.Items(e.Index).ToString
                    Dim TitleTxt As String = ""
                    Dim MainTxt As String = ""

                    ' Only indexes 0 and 1 have text; any other index shows the item title with
                    ' empty text.
                    Select Case e.Index
                        Case 0
                            TitleTxt = "The selected network interface "
                            TitleTxt += "(" & CboSelectEthercatInterface.Text & ")"
                            TitleTxt += System.Environment.NewLine
                            MainTxt = " must be the only Master connected to the EtherCat bus (see documentation for details)"
                        Case 1
                            TitleTxt = "Reserved"
                            TitleTxt += System.Environment.NewLine
                            MainTxt = "Reserved"
                    End Select

                    ttEcType.Show(TitleTxt + MainTxt, CboSelectEthercatType, New Point(e.Bounds.X, -CboSelectEthercatType.Height * 3), 5000)
                End If
                e.DrawBackground()
                e.Graphics.DrawString(CboSelectEthercatType.Items(e.Index).ToString, e.Font, Brushes.White, New Point(e.Bounds.X, e.Bounds.Y))
            Else
                e.DrawBackground()
                e.Graphics.DrawString(CboSelectEthercatType.Items(e.Index).ToString, e.Font, Brushes.Black, New Point(e.Bounds.X, e.Bounds.Y))
            End If
        Else
            e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.Bounds.Location, e.Bounds.Size))
            e.Graphics.DrawString(CboSelectEthercatType.Items(e.Index).ToString, e.Font, Brushes.Black, New Point(e.Bounds.X, e.Bounds.Y))
        End If

    End Sub

    ''' <summary>
    ''' Closing the list removes any tooltip left over from hovering.
    ''' </summary>
    Private Sub CboSelectEthercatType_Quit(ByVal sender As Object, ByVal e As System.EventArgs) Handles CboSelectEthercatType.DropDownClosed

        ttEcType.RemoveAll()
    End Sub
End Class

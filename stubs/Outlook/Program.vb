' Stand-in for Outlook itself: makes the application, loads the add-in as Outlook does and takes typed
' commands from standard input, one a line (the README lists them).
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook

Module Program

    Private m_Application As Application
    Private m_Inbox As MAPIFolder

    Sub Main(ByVal args() As String)
        Dim iVersionIndex As Integer = Array.IndexOf(args, "--version")
        m_Application = New Application(If(iVersionIndex >= 0, args(iVersionIndex + 1), "11.0.0.8303"))
        If args.Contains("--word") Then m_Application.EditorType = OlEditorType.olEditorWord
        m_Inbox = m_Application.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        If Not args.Contains("--hidden") Then m_Inbox.Display()

        Dim oAddIn As IDTExtensibility2 = CType(CreateObject("TorleVia.Connect"), IDTExtensibility2)
        Dim aCustom As Array = New Object() {}
        ' AddInInst is the add-in itself here, whereas Office passes the COMAddIn object that
        ' represents the add-in.
        oAddIn.OnConnection(m_Application, ext_ConnectMode.ext_cm_Startup, oAddIn, aCustom)
        oAddIn.OnStartupComplete(aCustom)

        Dim sLine As String = Console.ReadLine()
        Do Until sLine Is Nothing OrElse sLine.Trim = "quit"
            Dim sVerb As String = sLine.Trim.Split(" "c)(0)
            Dim sRest As String = sLine.Trim.Substring(sVerb.Length).Trim
            Try
                Select Case sVerb
                    Case "receive"
                        With m_Inbox.Items.Add()
                            .Subject = sRest
                            .Sent = True
                            .SentTime = Date.Now
                        End With
                    Case "select"
                        m_Application.ActiveExplorer.ClearSelection()
                        For Each sNumber As String In sRest.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                            m_Application.ActiveExplorer.AddToSelection(m_Inbox.Items(CInt(sNumber)))
                        Next
                    Case "new"
                        Dim oItem As New MailItem(m_Application)
                        oItem.Subject = If(sRest.Contains(" - "), sRest.Substring(0, sRest.LastIndexOf(" - ")), sRest)
                        m_Application.Inspectors.Add(oItem, sRest)
                    Case "open"
                        Dim oItem As MailItem = m_Inbox.Items(CInt(sRest))
                        m_Application.Inspectors.Add(oItem, oItem.Subject & " - Message")
                    Case "show"
                        m_Inbox.Display()
                    Case "click"
                        Click(sRest)
                    Case "bars"
                        PrintBars("explorer", m_Application.ActiveExplorer?.CommandBars)
                        PrintBars("inspector", m_Application.ActiveInspector?.CommandBars)
                    Case "folders"
                        PrintFolder("Inbox", m_Inbox)
                        PrintFolder("Sent Items", m_Application.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
                    Case "unload"
                        oAddIn.OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, aCustom)
                    Case "load"
                        oAddIn.OnConnection(m_Application, ext_ConnectMode.ext_cm_AfterStartup, oAddIn, aCustom)
                    Case Else
                        Console.WriteLine("unknown command: " & sVerb)
                End Select
            Catch e As Exception
                Console.WriteLine(e.Message)
            End Try
            sLine = Console.ReadLine()
        Loop

        oAddIn.OnBeginShutdown(aCustom)
        oAddIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, aCustom)
        ' Ends the add-in's threads with the process, as Outlook's exit does.
        Environment.Exit(0)
    End Sub

    ''' <summary>Clicks the button with that caption in the newest inspector's bars, else in the explorer's.</summary>
    Private Sub Click(ByVal sCaption As String)
        For Each oBars As CommandBars In {m_Application.ActiveInspector?.CommandBars, m_Application.ActiveExplorer?.CommandBars}
            If oBars Is Nothing Then Continue For
            For Each oBar As CommandBar In oBars
                Dim oButton As CommandBarButton = oBar.Controls(sCaption)
                If oButton IsNot Nothing Then
                    oButton.Execute()
                    Exit Sub
                End If
            Next
        Next
        Console.WriteLine("no button " & sCaption)
    End Sub

    Private Sub PrintBars(ByVal sWindow As String, ByVal oBars As CommandBars)
        If oBars Is Nothing Then Exit Sub
        For Each oBar As CommandBar In oBars
            Console.WriteLine("{0} bar {1}: row {2}, left {3}", sWindow, oBar.Name, oBar.RowIndex, oBar.Left)
            For Each oControl As CommandBarButton In oBar.Controls
                Console.WriteLine("  {0}. {1} [{2}] {3}", oControl.Index, oControl.Caption, oControl.Tag, oControl.Style)
            Next
        Next
    End Sub

    Private Sub PrintFolder(ByVal sName As String, ByVal oFolder As MAPIFolder)
        Console.WriteLine(sName & ":")
        For iItem As Integer = 1 To oFolder.Items.Count
            With oFolder.Items(iItem)
                Console.WriteLine("  {0}. {1}{2}", iItem, .Subject, If(.Sent, "", " (unsent)"))
                For Each sFile As String In .Attachments
                    Console.WriteLine("     attached: " & IO.Path.GetFileName(sFile))
                Next
            End With
        Next
    End Sub

End Module

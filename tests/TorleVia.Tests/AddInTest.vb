<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Connects the add-in to a stand-in application as Outlook does. Settings that a test sets,
''' and its document store, are removed again.</summary>
Public MustInherit Class AddInTest
    Implements IDisposable

    Protected m_Application As Application
    Protected ReadOnly m_Connect As New TorleVia.Connect
    Protected m_Custom As Array = New Object() {}
    Protected ReadOnly m_Store As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly m_Settings As New List(Of String())

    Public Sub New()
        SetSetting("Config", "DocumentFolder", m_Store)
    End Sub

    ''' <summary>Loads the add-in as Outlook does, at startup unless eMode says otherwise.</summary>
    Protected Sub Start(Optional ByVal sVersion As String = "11.0.0.8303", Optional ByVal bHidden As Boolean = False, _
                        Optional ByVal eMode As ext_ConnectMode = ext_ConnectMode.ext_cm_Startup)
        m_Application = New Application(sVersion)
        If Not bHidden Then Inbox.Display()
        m_Connect.OnConnection(m_Application, eMode, m_Connect, m_Custom)
        If eMode = ext_ConnectMode.ext_cm_Startup Then m_Connect.OnStartupComplete(m_Custom)
    End Sub

    Protected ReadOnly Property Inbox As MAPIFolder
        Get
            Return m_Application.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        End Get
    End Property

    Protected ReadOnly Property Bar As CommandBar
        Get
            Return m_Application.ActiveExplorer.CommandBars("Dorneno")
        End Get
    End Property

    Protected ReadOnly Property SaveButton As CommandBarButton
        Get
            Return Bar?.Controls("Save with JOIN Now")
        End Get
    End Property

    Protected Function Receive(ByVal sSubject As String) As MailItem
        Dim oItem As MailItem = Inbox.Items.Add()
        oItem.Subject = sSubject
        oItem.Sent = True
        oItem.SentTime = Date.Now
        Return oItem
    End Function

    ''' <summary>Opens an inspector on a new unsent message.</summary>
    Protected Function OpenNew(ByVal sCaption As String) As Inspector
        Return m_Application.Inspectors.Add(New MailItem(m_Application) With {.Subject = sCaption}, sCaption)
    End Function

    Protected Shared Function Captions(ByVal oInspector As Inspector) As String()
        Return oInspector.CommandBars("Standard").Controls.Cast(Of CommandBarButton).Select(Function(o) o.Caption).ToArray
    End Function

    Protected Shared Sub Click(ByVal oInspector As Inspector, ByVal sCaption As String)
        oInspector.CommandBars("Standard").Controls(sCaption).Execute()
    End Sub

    ''' <summary>The texts of the documents in the store.</summary>
    Protected Function Documents() As String()
        If Not IO.Directory.Exists(m_Store) Then Return {}
        Return IO.Directory.GetFiles(m_Store).Select(AddressOf IO.File.ReadAllText).ToArray
    End Function

    ''' <summary>True as soon as the condition holds, False when it still does not after ten seconds.</summary>
    Protected Shared Function WaitFor(ByVal fCondition As Func(Of Boolean)) As Boolean
        For iTry As Integer = 1 To 100
            If fCondition() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>Sets a value under the key DornenoDirect, in its subkey sKey unless that is "".</summary>
    Protected Sub SetSetting(ByVal sKey As String, ByVal sName As String, ByVal sValue As String)
        Dim sPath As String = ("Software\VB and VBA Program Settings\DornenoDirect\" & sKey).TrimEnd("\"c)
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sPath).SetValue(sName, sValue)
        m_Settings.Add({sPath, sName})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each aSetting As String() In m_Settings
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(aSetting(0)).DeleteValue(aSetting(1), False)
        Next
        If IO.Directory.Exists(m_Store) Then IO.Directory.Delete(m_Store, True)
    End Sub

End Class

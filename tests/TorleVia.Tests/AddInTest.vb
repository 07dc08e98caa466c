''' <summary>Connects the add-in to a stand-in application as Outlook does. Settings that a test sets,
''' and its document store, are removed again.</summary>
Public MustInherit Class AddInTest
    Implements IDisposable

    Protected m_Application As Application
    Protected ReadOnly m_Connect As New TorleVia.Connect
    Protected m_Custom As Array = New Object() {}
    Protected ReadOnly m_Store As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())

    Public Sub New()
        SetSetting("Config", "DocumentFolder", m_Store)
    End Sub

    Protected Sub Start(Optional ByVal sVersion As String = "11.0.0.8303", Optional ByVal bHidden As Boolean = False)
        m_Application = New Application(sVersion)
        If Not bHidden Then m_Application.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Display()
        m_Connect.OnConnection(m_Application, ext_ConnectMode.ext_cm_Startup, m_Connect, m_Custom)
        m_Connect.OnStartupComplete(m_Custom)
    End Sub

    Protected ReadOnly Property Bar As CommandBar
        Get
            Return m_Application.ActiveExplorer.CommandBars("Dorneno")
        End Get
    End Property

    Protected ReadOnly Property SaveButton As CommandBarButton
        Get
            Return Bar.Controls("Save with JOIN Now")
        End Get
    End Property

    Private ReadOnly m_Settings As New List(Of String())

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

' Connects an Outlook add-in object to the host's add-in lifecycle events. OnConnection builds the
' OutlookAddIn from the host application object, OnStartupComplete initializes it, and
' OnBeginShutdown or OnDisconnection tears it down. Every handler catches its exceptions and
' writes them to Trace instead of passing them to the host.
Imports EXTENSIBILITY 'Early Bind

<System.Runtime.InteropServices.ProgId("TorleVia.Connect"), System.Runtime.InteropServices.Guid("647AEA39-EF55-4665-8708-DE29B1B96C46")> _
Public Class Connect
    Implements IDTExtensibility2

    ''' <summary>
    ''' Set only in OnConnection and cleared in OnDisconnection; each other handler checks it for
    ''' Nothing, so they do nothing if construction failed.
    ''' </summary>
    Dim m_AddIn As OutlookAddIn

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements EXTENSIBILITY.IDTExtensibility2.OnBeginShutdown
        Try
            If m_AddIn IsNot Nothing Then
                Call m_AddIn.TearDown()
            End If
        Catch e As Exception
            Trace.Write(e)
        End Try
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements EXTENSIBILITY.IDTExtensibility2.OnAddInsUpdate

    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements EXTENSIBILITY.IDTExtensibility2.OnStartupComplete
        Try
            If m_AddIn IsNot Nothing Then
                Call m_AddIn.Initialize()
            End If
        Catch e As Exception
            Trace.Write(e)
        End Try
    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As EXTENSIBILITY.ext_DisconnectMode, ByRef custom As System.Array) Implements EXTENSIBILITY.IDTExtensibility2.OnDisconnection
        Try
            ' When the add-in is unloaded while the host keeps running, the shutdown path is run
            ' here before the field is cleared.
            If RemoveMode <> ext_DisconnectMode.ext_dm_HostShutdown Then
                Call OnBeginShutdown(custom)
            End If
            If m_AddIn IsNot Nothing Then
                Call m_AddIn.TearDown()
            End If
            m_AddIn = Nothing
        Catch e As Exception
            Trace.Write(e)
        End Try
    End Sub

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As EXTENSIBILITY.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements EXTENSIBILITY.IDTExtensibility2.OnConnection
        Try
            m_AddIn = New OutlookAddIn(application)

            ' An add-in loaded after host startup gets no later startup-complete event, so
            ' initialization is run immediately.
            If connectMode <> ext_ConnectMode.ext_cm_Startup Then
                Call OnStartupComplete(custom)
            End If
        Catch e As Exception
            Trace.Write(e)
        End Try
    End Sub

End Class

Partial Public Class OutlookAddIn

    '----------------------------------------------------------------------------------------------
    Private Function LoadString(ByVal sName As String) As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If m_oResourceManager Is Nothing Then
            ' The manager is made on the first call and kept in m_oResourceManager, so later
            ' lookups reuse it; it reads the resources named TorleVia.Strings from the assembly of
            ' this object's runtime type.
            m_oResourceManager = New System.Resources.ResourceManager("TorleVia.Strings", Me.GetType.Assembly)
        End If
        ' GetString gives Nothing for a name that is not among the resources.
        Return m_oResourceManager.GetString(sName)

    End Function

    '----------------------------------------------------------------------------------------------
    Private Sub AddInspectorEvent()
        '''''''''''''''''''''''''''''''

        ' Assigning the WithEvents field connects NewInspector; the flag keeps it to once.
        If m_bInspectorEventAttached Then Exit Sub
        m_Inspectors = m_Application.Inspectors
        m_bInspectorEventAttached = True

    End Sub

End Class

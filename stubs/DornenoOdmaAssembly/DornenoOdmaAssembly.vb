' Stand-in for the maker's document-system library and the document system behind it: the document
' store is a folder of numbered text documents.

Public Class DornenoTraceListener

    Private Shared s_bAdded As Boolean

    ''' <summary>Adds, once per process, a listener that writes the trace to DornenoDirect.log in the
    ''' temporary folder.</summary>
    Public Shared Sub AddTraceListener()
        SyncLock GetType(DornenoTraceListener)
            If s_bAdded Then Exit Sub
            Trace.Listeners.Add(New TextWriterTraceListener(Path.Combine(Path.GetTempPath(), "DornenoDirect.log")))
            Trace.AutoFlush = True
            s_bAdded = True
        End SyncLock
    End Sub

End Class

Public Module mdlIsDisabled

    ''' <summary>True when the per-user setting DornenoDirect/Config/Disabled is "1".</summary>
    Public Function IsDisabled() As Boolean
        Return GetSetting("DornenoDirect", "Config", "Disabled", "0") = "1"
    End Function

End Module

Public Class DornenoOfficeImages

    Public Shared Function BitmapToIPictureDisp(ByVal oBitmap As System.Drawing.Bitmap) As stdole.IPictureDisp
        Return New Picture With {.Bitmap = New System.Drawing.Bitmap(oBitmap)}
    End Function

    ''' <summary>A picture that holds its own copy of the bitmap, as an OLE picture does.</summary>
    Private Class Picture
        Implements stdole.IPictureDisp
        Public Bitmap As System.Drawing.Bitmap
    End Class

End Class

''' <summary>An Outlook item as the document system stores it.</summary>
Public Class OutlookItem

    Private ReadOnly m_Item As MailItem
    Private ReadOnly m_sFolder As String = StoreFolder()

    Public Sub New(ByVal oItem As Object, ByVal oApplication As Object)
        m_Item = CType(oItem, MailItem)
    End Sub

    ''' <summary>The setting DornenoDirect/Config/DocumentFolder, by default DornenoDocuments in the
    ''' home folder.</summary>
    Private Shared Function StoreFolder() As String
        Dim sFolder As String = GetSetting("DornenoDirect", "Config", "DocumentFolder", _
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DornenoDocuments"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>The numbers of the documents in the store.</summary>
    Private Function DocumentNumbers() As List(Of Integer)
        Dim oNumbers As New List(Of Integer)
        Dim iNumber As Integer
        For Each sFile As String In Directory.GetFiles(m_sFolder, "*.txt")
            If Integer.TryParse(Path.GetFileNameWithoutExtension(sFile), iNumber) Then oNumbers.Add(iNumber)
        Next
        Return oNumbers
    End Function

    Private Function DocumentPath(ByVal iNumber As Integer) As String
        Return Path.Combine(m_sFolder, iNumber & ".txt")
    End Function

    ''' <summary>Adds the item to the store as a new document; bSent marks it as a sent message.</summary>
    Public Sub Save(Optional ByVal bSent As Boolean = False)
        Dim oNumbers As List(Of Integer) = DocumentNumbers()
        Dim sPath As String = DocumentPath(If(oNumbers.Count = 0, 1, oNumbers.Max + 1))
        m_Item.SaveAs(sPath)
        If bSent Then File.AppendAllText(sPath, "Stored as: sent message" & vbCrLf)
        Trace.WriteLine("Stored " & sPath)
    End Sub

    ''' <summary>Stands in for the document system's picker: attaches the store's newest document.</summary>
    Public Sub AddAttachment()
        Dim oNumbers As List(Of Integer) = DocumentNumbers()
        If oNumbers.Count = 0 Then
            Trace.WriteLine("Nothing attached: the document store " & m_sFolder & " is empty")
        Else
            m_Item.Attachments.Add(DocumentPath(oNumbers.Max))
        End If
    End Sub

End Class

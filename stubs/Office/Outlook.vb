' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): an application with an Inbox
' and Sent Items, one explorer, and inspectors that all share one set of command bars.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderSentMail = 5
        olFolderInbox = 6
    End Enum

    Public Enum OlEditorType
        olEditorHTML = 2
        olEditorWord = 4
    End Enum

    Public Class Application

        Public ReadOnly Property Version As String
        Public ReadOnly Property Session As [NameSpace]
        Public ReadOnly Property Inspectors As Inspectors
        ''' <summary>Nothing until a folder is displayed.</summary>
        Public Property ActiveExplorer As Explorer
        ''' <summary>The editor of new inspectors.</summary>
        Public Property EditorType As OlEditorType = OlEditorType.olEditorHTML
        ''' <summary>Office keeps the buttons added with Temporary False here for every later window.</summary>
        Friend ReadOnly InspectorBars As New CommandBars

        Public Sub New(Optional ByVal sVersion As String = "11.0.0.8303")
            Version = sVersion
            Session = New [NameSpace](Me)
            Inspectors = New Inspectors(Me)
            With InspectorBars.Add("Standard").Controls
                .Add(MsoControlType.msoControlButton, 2617).Caption = "Send"
                .Add(MsoControlType.msoControlButton, 1079).Caption = "Insert File"
            End With
        End Sub

        ''' <summary>The newest inspector, or Nothing.</summary>
        Public ReadOnly Property ActiveInspector As Inspector
            Get
                ' Returns the last inspector opened, because this stub never closes one; Outlook
                ' returns the window in front.
                Return Inspectors.List.LastOrDefault
            End Get
        End Property

    End Class

    Public Class [NameSpace]

        Private ReadOnly m_Inbox, m_SentMail As MAPIFolder

        Friend Sub New(ByVal oApplication As Application)
            m_Inbox = New MAPIFolder(oApplication)
            m_SentMail = New MAPIFolder(oApplication)
        End Sub

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            ' In this stub any folder type other than Inbox gives Sent Items, unlike Outlook,
            ' which returns the folder asked for.
            Return If(FolderType = OlDefaultFolders.olFolderInbox, m_Inbox, m_SentMail)
        End Function

    End Class

    Public Class MAPIFolder

        Private ReadOnly m_Application As Application
        Public ReadOnly Property Items As Items

        Friend Sub New(ByVal oApplication As Application)
            m_Application = oApplication
            Items = New Items(oApplication)
        End Sub

        ''' <summary>Opens the explorer.</summary>
        Public Sub Display()
            If m_Application.ActiveExplorer Is Nothing Then m_Application.ActiveExplorer = New Explorer
        End Sub

    End Class

    Public Class Items

        Private ReadOnly m_Application As Application
        Friend ReadOnly List As New List(Of MailItem)

        Friend Sub New(ByVal oApplication As Application)
            m_Application = oApplication
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>The item at that position, from 1.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As MailItem
            Get
                Return List(Index - 1)
            End Get
        End Property

        Public Function GetFirst() As Object
            Return List.FirstOrDefault
        End Function

        Public Function GetLast() As Object
            Return List.LastOrDefault
        End Function

        ''' <summary>A new unsent message in this folder.</summary>
        Public Function Add() As MailItem
            Dim oItem As New MailItem(m_Application) With {.Folder = Me}
            List.Add(oItem)
            Return oItem
        End Function

    End Class

    Public Class MailItem

        Private ReadOnly m_Application As Application
        Friend Folder As Items
        Public Property Subject As String = ""
        Public Property Sent As Boolean
        Public Property SentTime As Date
        Public Property LastModificationTime As Date = Date.Now
        Public ReadOnly Property Attachments As New Attachments

        Public Sub New(ByVal oApplication As Application)
            m_Application = oApplication
        End Sub

        Public Sub Save()
            ' Here Save only stamps the time; Outlook also writes the item to the store, and it
            ' puts a new message in Drafts.
            LastModificationTime = Date.Now
        End Sub

        ''' <summary>Marks the message sent now and moves it into Sent Items.</summary>
        Public Sub Send()
            Sent = True
            SentTime = Date.Now
            LastModificationTime = SentTime
            If Folder IsNot Nothing Then Folder.List.Remove(Me)
            Folder = m_Application.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Items
            Folder.List.Add(Me)
        End Sub

        ''' <summary>Writes the message as text.</summary>
        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
            ' Type is ignored and the file is always plain text, whereas Outlook writes the format
            ' that Type names, and .msg when Type is left out.
            System.IO.File.WriteAllText(Path, "Subject: " & Subject & vbCrLf & "Sent: " & If(Sent, SentTime.ToString("yyyy-MM-dd HH:mm:ss"), "no") & vbCrLf & _
                "Attachments: " & String.Join(", ", Attachments.Select(AddressOf System.IO.Path.GetFileName)) & vbCrLf)
        End Sub

    End Class

    ''' <summary>The paths of the files attached.</summary>
    Public Class Attachments
        Inherits List(Of String)
    End Class

    Public Class Explorer

        Public ReadOnly Property CommandBars As New CommandBars
        Public ReadOnly Property Selection As New Selection

        Friend Sub New()
            With CommandBars.Add("Standard")
                .RowIndex = 2
                .Controls.Add(MsoControlType.msoControlButton).Caption = "New"
                .Controls.Add(MsoControlType.msoControlButton).Caption = "Reply"
            End With
        End Sub

        Public Sub AddToSelection(ByVal Item As Object)
            Selection.List.Add(Item)
        End Sub

        Public Sub ClearSelection()
            Selection.List.Clear()
        End Sub

    End Class

    Public Class Selection

        Friend ReadOnly List As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>The selected item at that position, from 1.</summary>
        Public Function Item(ByVal Index As Object) As Object
            Return List(CInt(Index) - 1)
        End Function

    End Class

    Public Class Inspectors

        Private ReadOnly m_Application As Application
        Friend ReadOnly List As New List(Of Inspector)
        Public Event NewInspector(ByVal Inspector As Inspector)

        Friend Sub New(ByVal oApplication As Application)
            m_Application = oApplication
        End Sub

        ''' <summary>Opens an inspector with that caption on the item and raises NewInspector.</summary>
        Public Function Add(ByVal Item As Object, ByVal Caption As String) As Inspector
            Dim oInspector As New Inspector(m_Application.InspectorBars, Caption, m_Application.EditorType, Item)
            List.Add(oInspector)
            RaiseEvent NewInspector(oInspector)
            Return oInspector
        End Function

    End Class

    Public Class Inspector

        Public ReadOnly Property CommandBars As CommandBars
        Public ReadOnly Property Caption As String
        Public ReadOnly Property EditorType As OlEditorType
        Public ReadOnly Property CurrentItem As Object

        Friend Sub New(ByVal oCommandBars As CommandBars, ByVal sCaption As String, ByVal eEditorType As OlEditorType, ByVal oItem As Object)
            CommandBars = oCommandBars
            Caption = sCaption
            EditorType = eEditorType
            CurrentItem = oItem
        End Sub

    End Class

End Namespace

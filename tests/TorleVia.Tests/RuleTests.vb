''' <summary>The rules and branches that the jobs rest on.</summary>
Public Class RuleTests
    Inherits AddInTest

    <Fact>
    Public Sub CaptionsNeitherAllowedNorANoteLoseTheButtons()
        ' Pipe-separated captions. Every assertion reads the first inspector, so each one shows
        ' what the window opened just before it did to the buttons.
        SetSetting("", "AllowedInspectorItems", "Message|Bericht|Nachricht")
        Start()
        Dim oInspector As Inspector = OpenNew("Offer - Nachricht")
        Assert.Contains("Send and Save", Captions(oInspector))
        ' A note neither adds nor removes the buttons, so they stay from the allowed window
        ' before.
        OpenNew("Groceries - Note")
        Assert.Contains("Send and Save", Captions(oInspector))
        ' Appointment is in neither list, so opening it takes the buttons away.
        OpenNew("Meeting - Appointment")
        Assert.DoesNotContain("Send and Save", Captions(oInspector))
        ' The settings replace the built-in lists; an empty NoteCaption makes no caption a note.
        SetSetting("", "AllowedInspectorItems", "Appointment")
        SetSetting("", "NoteCaption", "")
        OpenNew("Meeting - Appointment")
        Assert.Contains("Send and Save", Captions(oInspector))
        OpenNew("Groceries - Note")
        Assert.DoesNotContain("Send and Save", Captions(oInspector))
    End Sub

    <Fact>
    Public Sub WordAsEditorKeepsTheButtonsAwayUpToOutlook11()
        SetSetting("Config", "WordMessageShown", "1")
        ' At version 11 the Word editor keeps the buttons away; from version 12 the same editor
        ' type shows them.
        Start("11.0.0.8303")
        m_Application.EditorType = OlEditorType.olEditorWord
        Assert.DoesNotContain("Send and Save", Captions(OpenNew("Reply - Message")))
        Start("12.0.0.6423")
        m_Application.EditorType = OlEditorType.olEditorWord
        Assert.Contains("Send and Save", Captions(OpenNew("Reply - Message")))
    End Sub

    <Fact>
    Public Sub WithoutSendAndInsertFileTheButtonsComeFirst()
        SetSetting("", "AllowedInspectorItems", "Message")
        Start()
        Dim oControls As CommandBarControls = OpenNew("Groceries - Note").CommandBars("Standard").Controls
        ' With Send and Insert File gone, the expected list holds only the two added buttons, in
        ' this order.
        oControls("Send").Delete()
        oControls("Insert File").Delete()
        Assert.Equal({"Send and Save", "Attach"}, Captions(OpenNew("Reply - Message")))
    End Sub

    <Fact>
    Public Sub SendAndSaveFindsTheSentCopyBehindOlderSentItems()
        Start()
        ' The sleep gives the reply a later time than the older sent item, so Send and Save must
        ' store the reply's copy and not the older one.
        Call New MailItem(m_Application) With {.Subject = "Older"}.Send()
        Threading.Thread.Sleep(50)
        Click(OpenNew("Reply - Message"), "Send and Save")
        Assert.StartsWith("Subject: Reply", Assert.Single(Documents()))
    End Sub

    <Fact>
    Public Sub SaveWithAnEmptySelectionStoresNothing()
        Start()
        ' The received mail is never selected, so Save has nothing to store.
        Receive("Offer")
        SaveButton.Execute()
        Assert.Empty(Documents())
    End Sub

    <Fact>
    Public Sub AttachWithAnEmptyStoreAttachesNothing()
        Start()
        Dim oInspector As Inspector = OpenNew("Reply - Message")
        ' Nothing has been saved, so the store is empty.
        Click(oInspector, "Attach")
        Assert.Empty(CType(oInspector.CurrentItem, MailItem).Attachments)
    End Sub

    <Fact>
    Public Sub PalmPresentStartsNoWaitingThread()
        SetSetting("Config", "PalmPresent", "1")
        Start(bHidden:=True)
        Inbox.Display()
        ' This gives a waiting thread time to create the bar. Bar staying null shows that no
        ' thread was started.
        Threading.Thread.Sleep(3000)
        Assert.Null(Bar)
    End Sub

    <Fact>
    Public Sub TheWaitingThreadReusesTheButtonOfABarAlreadyThere()
        Start(bHidden:=True)
        ' Lets the thread look once and go to sleep before the window opens.
        Threading.Thread.Sleep(500)
        Inbox.Display()
        ' The bar and button exist before the thread wakes, so the thread must find this button by
        ' caption instead of adding its own.
        Dim oButton As CommandBarButton = m_Application.ActiveExplorer.CommandBars.Add("Dorneno").Controls.Add(MsoControlType.msoControlButton)
        oButton.Caption = "Save with JOIN Now"
        m_Application.ActiveExplorer.AddToSelection(Receive("Offer"))
        ' The click repeats until the thread has hooked the button and a document is saved.
        Assert.True(WaitFor(Function()
                                oButton.Execute()
                                Return Documents().Length > 0
                            End Function))
    End Sub

End Class

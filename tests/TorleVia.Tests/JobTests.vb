''' <summary>One test a job of the add-in, through Connect as Outlook calls it.</summary>
Public Class JobTests
    Inherits AddInTest

    <Fact>
    Public Sub StartupAddsTheBarBesideTheStandardBar()
        ' Start shows the Inbox before it connects, so the explorer and its bars exist when the
        ' add-in loads at startup.
        Start()
        Dim oStandard As CommandBar = m_Application.ActiveExplorer.CommandBars("Standard")
        Assert.Equal(oStandard.RowIndex, Bar.RowIndex)
        ' The stub's Standard bar holds New and Reply, so its width is 4 + 2 × 23 = 50, and the
        ' new bar is expected on the same row at Left 52.
        Assert.Equal(oStandard.Width + 2, Bar.Left)
        Assert.NotNull(SaveButton.Picture)
        Assert.Equal(MsoButtonStyle.msoButtonIconAndCaption, SaveButton.Style)
        m_Connect.OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, m_Custom)
        ' Bar is Nothing once the bar named Dorneno is gone, because the stub's CommandBars gives
        ' Nothing for an unknown name.
        Assert.Null(Bar)
    End Sub

    <Fact>
    Public Sub StartupWithoutAWindowAddsACaptionOnlyBarOnceOneOpens()
        Start(bHidden:=True)
        Assert.Null(m_Application.ActiveExplorer)
        Inbox.Display()
        ' No explorer existed at connection, so the button can only appear after Display; WaitFor
        ' polls for up to ten seconds, and the button is expected to have no picture.
        Assert.True(WaitFor(Function() SaveButton IsNot Nothing))
        Assert.Null(SaveButton.Picture)
    End Sub

    <Fact>
    Public Sub LoadAfterStartupAddsTheBarAndShutdownRemovesIt()
        Start(eMode:=ext_ConnectMode.ext_cm_AfterStartup)
        Assert.NotNull(SaveButton)
        m_Connect.OnBeginShutdown(m_Custom)
        ' OnBeginShutdown alone, before any OnDisconnection, is expected to remove the bar.
        Assert.Null(Bar)
    End Sub

    <Fact>
    Public Sub SaveStoresTheFirstSelectedItem()
        Start()
        Dim oOffer As MailItem = Receive("Offer")
        m_Application.ActiveExplorer.AddToSelection(Receive("Invoice"))
        m_Application.ActiveExplorer.AddToSelection(oOffer)
        SaveButton.Execute()
        ' Invoice was selected first, so it is Selection item 1, and the single stored document
        ' begins with its subject.
        Assert.StartsWith("Subject: Invoice" & vbCrLf, Assert.Single(Documents()))
    End Sub

    <Fact>
    Public Sub MessageWindowsGetTheButtonsAfterSendAndInsertFileAndSentItemsLoseThem()
        Start()
        Dim oInspector As Inspector = OpenNew("Reply - Message")
        Assert.Equal({"Send", "Send and Save", "Insert File", "Attach"}, Captions(oInspector))
        m_Application.Inspectors.Add(Receive("Offer"), "Offer - Message")
        ' The stub's inspectors share one set of bars, so opening a window on a received message
        ' takes the add-in's buttons out of the earlier window as well.
        Assert.Equal({"Send", "Insert File"}, Captions(oInspector))
    End Sub

    <Fact>
    Public Sub SendAndSaveSendsTheMessageAndStoresTheSentCopy()
        Start()
        Dim oInspector As Inspector = OpenNew("Reply - Message")
        Click(oInspector, "Send and Save")
        Dim oSentItems As Items = m_Application.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Items
        Assert.Same(oInspector.CurrentItem, oSentItems(1))
        Assert.True(oSentItems(1).Sent)
        ' Send moves the message to the first place in Sent Items, and the one stored document
        ' carries the marker that the store appends for a sent message.
        Assert.Contains("Stored as: sent message", Assert.Single(Documents()))
    End Sub

    <Fact>
    Public Sub AttachAddsTheStoredDocumentToTheMessage()
        Start()
        m_Application.ActiveExplorer.AddToSelection(Receive("Offer"))
        SaveButton.Execute()
        Dim oInspector As Inspector = OpenNew("Reply - Message")
        Click(oInspector, "Attach")
        ' The store was empty, so the saved Offer became document 1, and Attach takes the highest
        ' number and adds that path.
        Assert.Equal({IO.Path.Combine(m_Store, "1.txt")}, CType(oInspector.CurrentItem, MailItem).Attachments)
    End Sub

    <Fact>
    Public Sub DisabledAddsNoBarAndRemovesLeftOverButtons()
        SetSetting("Config", "Disabled", "1")
        Start()
        Assert.Null(Bar)
        With OpenNew("Groceries - Note").CommandBars("Standard").Controls
            .Add(MsoControlType.msoControlButton).Tag = "Dorneno Send"
            .Add(MsoControlType.msoControlButton).Tag = "Dorneno Attach"
        End With
        ' The tagged buttons added above have empty captions, so any that were left behind would
        ' show up here as "" entries.
        Assert.Equal({"Send", "Insert File"}, Captions(OpenNew("Reply - Message")))
    End Sub

End Class

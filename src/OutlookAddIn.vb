' Adds a toolbar button to the Outlook main window and Send and Attach buttons to mail inspectors,
' and passes the chosen mail item to the external OutlookItem type, which does the saving or
' attaching. The constructor stores the application and hooks its Inspectors collection.
' Initialize must then be called to build the main toolbar, either at once or from a background
' thread that waits for the explorer window. Each new inspector goes through NewInspector, which
' uses caption filters, per-user registry settings and the item's Sent state to add or remove its
' buttons. The Click handlers read the current selection or inspector item when they run.
Imports System
Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports System.IO
Imports System.Drawing

Partial Public Class OutlookAddIn

    Private m_Application As Outlook.Application
    ''' <summary>
    ''' Declared WithEvents, so whichever CommandBarButton is last assigned here is the one whose
    ''' Click reaches m_Button_Click; both toolbar creation and toolbar reuse reassign it.
    ''' </summary>
    Private WithEvents m_Button As CommandBarButton
    ''' <summary>
    ''' Holds the Send button of the most recently handled inspector. FindButtons and NewInspector
    ''' overwrite it, so only that inspector's button is wired to m_SendButton_Click.
    ''' </summary>
    Private WithEvents m_SendButton As CommandBarButton
    Private WithEvents m_AttachButton As CommandBarButton
    ''' <summary>
    ''' WithEvents field; assigning it in the constructor is what hooks m_Inspectors_NewInspector.
    ''' </summary>
    Private WithEvents m_Inspectors As Outlook.Inspectors
    ''' <summary>
    ''' Late-bound toolbar from the last successful AddToolbar. DeleteToolbar removes it first and
    ''' then removes any bar with the same name.
    ''' </summary>
    Private m_oAddedToolbar As Object = Nothing
    ''' <summary>
    ''' The explorer's CommandBars collection, cached by AddToolbar so DeleteToolbar and TearDown
    ''' can reach it later.
    ''' </summary>
    Private m_oCommandBarCollection As Object = Nothing
    Private m_bInspectorEventAttached As Boolean = False
    Private m_oResourceManager As System.Resources.ResourceManager

    '----------------------------------------------------------------------------------------------
    Public Sub New(ByRef Application As Object)
        ''''''''''

        Try
            ' Tracing is set up before anything else so that a failure in the cast below is still
            ' written to the trace listener.
            InstantiateTracing()
            m_Application = CType(Application, Outlook.Application)
            ' Assigning the WithEvents field subscribes to NewInspector; if the cast above throws,
            ' this never runs and no inspector buttons are ever added.
            m_Inspectors = m_Application.Inspectors
        Catch e As Exception
            System.Diagnostics.Trace.Write(e)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------------
    Public Sub Initialize()
        ''''''''''

        If m_Application.ActiveExplorer Is Nothing Then

            ' Add the buttons neatly after the load process has finished

            WriteTrace("ActiveExplorer is nothing")

            'Create the command bar with a separate thread to prevent
            'a freeze when the Active explorer is not yet started!
            If GetSetting("DornenoDirect", "Config", "PalmPresent", "0") <> "1" Then
                ' The parameterless overload is used because ThreadStart takes no arguments; it
                ' calls AddButtons(False), which polls until the explorer exists. When the
                ' PalmPresent setting is "1", no thread starts and the main toolbar is never
                ' created.
                Dim oAddButtonsThread As New System.Threading.Thread(AddressOf AddButtons)
                oAddButtonsThread.Start()
            End If

        Else
            WriteTrace("Start adding buttons directly")
            ' The explorer already exists, so the toolbar is built on this thread with its image.
            AddButtons(True)
        End If

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Sub AddButtons() ' This parameterless method is only to meet the ThreadStart
        '''''''''''''''''''''
        AddButtons(False)
    End Sub

    '----------------------------------------------------------------------------------------------
    Sub WriteTrace(ByVal sMessage As String)
        ''''''''''''''''''''''''''''''''''''''

        Trace.WriteLine(sMessage)
        ' Flushing after each line makes the message reach the listener at once, even if the
        ' process stops soon after.
        Trace.Flush()

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Sub InstantiateTracing()
        ''''''''''''''''''''''''''''''''
        DornenoOdmaAssembly.DornenoTraceListener.AddTraceListener()
    End Sub

    '----------------------------------------------------------------------------------------------
    Private Sub AddButtons(ByVal bMainThread As Boolean)
        ''''''''''''''''''''''''''''''''''''''''''''''''''

        Try

            ' Called again because this may run on the new background thread.
            InstantiateTracing()

            ' Exit Try leaves the method without adding anything when the external disabled flag
            ' is set.
            If IsDisabled() Then Exit Try

            'Start working when the outlook explorer has been activated
            If m_Application.ActiveExplorer Is Nothing And bMainThread = False Then
                'If the active explorer could not be found then wait for it in the background thread

                Do Until m_Application.ActiveExplorer IsNot Nothing
                    ' Polls every 2.5 seconds with no upper limit, so the thread lives until
                    ' Outlook has an explorer window.
                    System.Threading.Thread.Sleep(2500)
                Loop

                WriteTrace("ActiveExplorer found")

            End If

            ' Reached on the main thread without waiting, so the check guards against Initialize
            ' being called directly while no explorer exists.
            If Not m_Application.ActiveExplorer Is Nothing Then

                AddInspectorEvent()

                If bMainThread Then
                    WriteTrace("Deleting and adding buttons")
                    ' Main-thread path: any earlier bar is deleted and a fresh one is built with
                    ' its icon.
                    AddToolbar(True)
                Else
                    'Background thread without forms
                    If ToolbarExists() Then
                        ' Background path: an existing bar is reused by looking up its button by
                        ' caption and reassigning the WithEvents field, so clicks on it are
                        ' handled again. The button's icon is never loaded on this path.
                        m_Button = CType(m_Application.ActiveExplorer.CommandBars("Dorneno").Controls("Save with JOIN Now"), CommandBarButton)
                        WriteTrace("Existing button reused")
                    Else
                        ' No existing bar, so one is created without an image.
                        AddToolbar(False)
                        WriteTrace("Toolbar without image added")
                    End If

                End If

            End If

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)

        End Try

    End Sub

    Private Function IsDisabled() As Boolean
        Return DornenoOdmaAssembly.mdlIsDisabled.IsDisabled
    End Function

    ''' <summary>
    ''' Returns True only when the named bar lookup yields an object; a Nothing result or a failed
    ''' lookup both end with False.
    ''' </summary>
    Private Function ToolbarExists() As Boolean

        Try
            If Not m_Application.ActiveExplorer.CommandBars("Dorneno") Is Nothing Then Return True
        Catch ex As Exception
            System.Diagnostics.Trace.Write(ex)
            Return False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------
    Private Sub AddToolbar(ByVal bShowImage As Boolean)
        ''''''''''''''''''''''''''''''''''''''''''''''''''

        Try
            If IsDisabled() Then Exit Try
            Dim oBar As CommandBar

            WriteTrace("Creating Command bar")

            ' The collection is cached so DeleteToolbar, here and in TearDown, can work on the
            ' same object.
            m_oCommandBarCollection = m_Application.ActiveExplorer.CommandBars
            ' Cleared before deletion so a failure later in this method does not leave a reference
            ' to a bar that was already removed.
            m_oAddedToolbar = Nothing

            ' Removes any earlier bars of this name so repeated calls do not stack duplicate
            ' toolbars.
            DeleteToolbar()

            ' The last argument creates the bar as temporary rather than saved with the user's
            ' command-bar layout.
            oBar = CType(m_oCommandBarCollection.Add("Dorneno", MsoBarPosition.msoBarTop, False, True), CommandBar)

            WriteTrace("Setting left")
            ' Places the new bar just right of the Standard bar and on its row. For example, a
            ' Standard width of 300 gives Left = 302.
            oBar.Left = CType(m_oCommandBarCollection("Standard").Width + 2, Integer)
            WriteTrace("Setting rowindex")
            oBar.RowIndex = CType(m_oCommandBarCollection("Standard").RowIndex, Integer)
            WriteTrace("Setting visibility")
            oBar.Visible = True
            WriteTrace("Adding button")
            ' The Type.Missing arguments leave id, parameter and position at their defaults, so
            ' the button is appended to the new bar.
            m_Button = CType(oBar.Controls.Add(Convert.ToInt16(MsoControlType.msoControlButton), _
                                Type.Missing, Type.Missing, Type.Missing, Type.Missing), CommandBarButton)
            WriteTrace("Setting caption")
            m_Button.Caption = LoadString("save")
            WriteTrace("Setting image")
            If bShowImage Then
                SetPicture(m_Button, "TorleVia.ButtonIcon.bmp", "TorleVia.ButtonMask.bmp")
            End If
            ' Recorded only after every step succeeded; if any step throws, the bar may stay in
            ' the collection but is not tracked here, and DeleteToolbar still finds it by name.
            m_oAddedToolbar = oBar

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)

        End Try

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Sub SetPicture(ByVal oButton As CommandBarButton, ByVal sResourceName As String, ByVal sMaskResourcename As String)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Try
            ' Resource names must include the "TorleVia." prefix of the embedded resources.
            Using oPictureStream As Stream = Me.GetType.Assembly.GetManifestResourceStream(sResourceName), _
                  oMaskStream As Stream = Me.GetType.Assembly.GetManifestResourceStream(sMaskResourcename)
                ' Picture and mask are loaded and assigned separately, so a missing mask resource
                ' still leaves the picture set.
                Using oPicture As Bitmap = CType(Image.FromStream(oPictureStream), Bitmap)
                    oButton.Picture = DornenoOdmaAssembly.DornenoOfficeImages.BitmapToIPictureDisp(oPicture)
                End Using
                Using oMask As Bitmap = CType(Image.FromStream(oMaskStream), Bitmap)
                    ' Each bitmap is converted to the picture type that Office command-bar buttons
                    ' accept before assignment.
                    oButton.Mask = DornenoOdmaAssembly.DornenoOfficeImages.BitmapToIPictureDisp(oMask)
                End Using
            End Using

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)

        End Try

        ' Kept in a separate Try so the style is set even when loading the images failed: caption
        ' only without a picture, icon and caption with one.
        Try
            If oButton.Picture Is Nothing Then
                oButton.Style = MsoButtonStyle.msoButtonCaption
            Else
                oButton.Style = MsoButtonStyle.msoButtonIconAndCaption
            End If
        Catch
        End Try

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Sub DeleteToolbar()
        ''''''''''''''''''''''''''''

        Try
            ' Deletes the tracked bar first; the loop below removes any bars of the same name that
            ' were not tracked.
            If m_oAddedToolbar IsNot Nothing Then
                m_oAddedToolbar.Delete()
            End If

            If m_oCommandBarCollection IsNot Nothing Then
                Dim iCount As Integer = 0
                ' This deletes every bar named "Dorneno", not just the tracked one. The counter
                ' caps the loop at 10 deletions so it cannot spin if Delete leaves the bar in
                ' place.
                Do While m_oCommandBarCollection("Dorneno") IsNot Nothing And iCount < 10
                    'Make sure toolbars with all other names are also deleted!
                    m_oCommandBarCollection("Dorneno").Delete()
                    iCount += 1
                Loop
            End If

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------------
    Public Sub TearDown()
        ''''''''''''''''''''

        Try
            ' A second Try so that teardown never lets an exception escape to the host.
            DeleteToolbar()
        Catch

        End Try

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Sub m_Button_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_Button.Click
        ''''''''''''''''''''''''''''''''''''''''''''

        Try
            Dim oItem As Object
            Dim oMail As DornenoOdmaAssembly.OutlookItem

            ' An empty selection does nothing; with several items selected, only the first (Item
            ' is 1-based) is saved.
            If m_Application.ActiveExplorer.Selection.Count > 0 Then
                WriteTrace("Button Clicked")
                oItem = m_Application.ActiveExplorer.Selection.Item(1)

                oMail = New DornenoOdmaAssembly.OutlookItem(oItem, m_Application)
                oMail.Save()
            End If

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Sub m_Inspectors_NewInspector(ByVal Inspector As Microsoft.Office.Interop.Outlook.Inspector) Handles m_Inspectors.NewInspector
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim oStandardbar As CommandBar
        ' Set by FindButtons when a visible button tagged by this add-in is already on the
        ' Standard bar.
        Dim bFoundDecosbar As Boolean
        ' Default insertion positions used when FindButtons finds none of the reference buttons.
        Dim iSendIndex As Integer = 1
        Dim iAttachIndex As Integer = 2
        Dim iVersion As Integer
        Dim bOutlookItemExists As Boolean
        Dim oItem As Object = Nothing

        Try

            ' When disabled, buttons added earlier to this inspector are removed instead of added.
            If IsDisabled() Then
                FindButtons(Inspector.CommandBars("Standard"), iSendIndex, iAttachIndex, bFoundDecosbar)
                If bFoundDecosbar Then
                    ' Delete(True) removes the control only for the current session.
                    m_SendButton.Delete(True)
                    m_AttachButton.Delete(True)
                End If
                Exit Try
            End If

            ' The caption decides the item type. Items that match neither the allowed list nor the
            ' note list lose their buttons. Note items skip that removal, but they too leave here
            ' without buttons being added.
            If IsValidItem(Inspector.Caption) = False Then
                'Check for a note
                If IsNoteItem(Inspector.Caption) = False Then
                    'The item is not valid and not a note
                    FindButtons(Inspector.CommandBars("Standard"), iSendIndex, iAttachIndex, bFoundDecosbar)
                    If bFoundDecosbar = True Then
                        'Remove send and attach buttons from inspectors for incorrect item types
                        m_SendButton.Delete(True)
                        m_AttachButton.Delete(True)
                    End If
                End If
                ' The inspector's COM reference is released at once unless the DisableComRelease
                ' setting is 1.
                If DisableComRelease() = False Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Inspector)
                Inspector = Nothing
                Exit Sub
            End If

            FindButtons(Inspector.CommandBars("Standard"), iSendIndex, iAttachIndex, bFoundDecosbar)

            ' Takes the major version before the first dot, e.g. "12.0.6000" gives 12. A version
            ' string without a dot would make Substring throw, and the outer Catch traces it.
            iVersion = CInt(Val(m_Application.Version.Substring(0, m_Application.Version.IndexOf("."))))
            ' For major version 11 or lower with Word as the editor, no buttons are added. The
            ' message appears once and is then marked as shown.
            If iVersion <= 11 And Inspector.EditorType = OlEditorType.olEditorWord Then
                If ShouldShowMessage Then
                    MsgBox(LoadString("wordinfomessage"), MsgBoxStyle.Information, "JOIN Now")
                    ShouldShowMessage = False
                End If
                'Do not show the buttons in the new mail inspector if word is used as the message editor
                Exit Sub
            End If

            oStandardbar = Inspector.CommandBars("Standard")

            bOutlookItemExists = False
            Try
                'Cover the case that the item is not yet saved
                oItem = Inspector.CurrentItem
                ' An unsent item counts as existing. If CurrentItem or Sent cannot be read, the
                ' flag stays False and the buttons are treated as unwanted.
                bOutlookItemExists = Not oItem.Sent
            Catch
                'Item does not exist
            End Try

            ' Buttons are added only when none are present and the item is unsent, so opening the
            ' same draft again does not duplicate them.
            If bFoundDecosbar = False And bOutlookItemExists Then
                'Add the Send and Attach buttons
                m_SendButton = CType(oStandardbar.Controls.Add(Convert.ToInt16(MsoControlType.msoControlButton), _
                    Type.Missing, Type.Missing, iSendIndex, False), CommandBarButton)
                m_SendButton.Caption = LoadString("sendandsave")
                ' The Tag values set here are what FindButtons later uses to recognise these
                ' buttons.
                SetPicture(m_SendButton, "TorleVia.SendAndSaveIcon.bmp", "TorleVia.SendAndSaveMask.bmp")
                m_SendButton.Tag = "Dorneno Send"
                m_AttachButton = CType(oStandardbar.Controls.Add(Convert.ToInt16(MsoControlType.msoControlButton), _
                    Type.Missing, Type.Missing, iAttachIndex, False), CommandBarButton)
                m_AttachButton.Caption = LoadString("attach")
                SetPicture(m_AttachButton, "TorleVia.AttachIcon.bmp", "TorleVia.AttachMask.bmp")
                m_AttachButton.Tag = "Dorneno Attach"
            ElseIf bFoundDecosbar And bOutlookItemExists = False Then
                'Remove send and attach buttons from inspectors for incorrect item types
                m_SendButton.Delete(True)
                ' The buttons are present but the item is sent or unreadable, so they are removed.
                m_AttachButton.Delete(True)
            End If

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)
        End Try

        ' The item and the inspector are released after the Try, so this also happens when button
        ' handling threw. The early Exit Sub paths above skip this block.
        If Not oItem Is Nothing Then
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oItem)
                oItem = Nothing
            Catch
            End Try
        End If

        Try
            If DisableComRelease() = False Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Inspector)
            Inspector = Nothing
        Catch
        End Try

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Sub FindButtons(ByRef cmbStandard As Object, ByRef iSendIndex As Integer, ByRef iAttachIndex As Integer, ByRef bButtonsAdded As Boolean)
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Try
            Dim oControl As CommandBarControl
            ' Late-bound iteration over the bar's controls; only visible plain buttons are
            ' examined.
            For Each oControl In cmbStandard.Controls
                If oControl.Type = MsoControlType.msoControlButton And oControl.Visible Then
                    ' A Tag starting with "Dorneno" marks a button this add-in added. Only visible
                    ' buttons are considered, so hidden ones do not count as present.
                    If oControl.Tag.StartsWith("Dorneno") Then
                        ' Only ever set to True here, so the caller must start it at False.
                        bButtonsAdded = True
                        Select Case oControl.Tag
                            Case "Dorneno Send"
                                m_SendButton = CType(oControl, CommandBarButton)
                            Case "Dorneno Attach"
                                m_AttachButton = CType(oControl, CommandBarButton)
                        End Select
                    End If
                    Select Case oControl.Id
                        Case 2617, 3037 'New mail button
                            ' If several matching controls exist, the last one in bar order sets
                            ' the index. For example, a matching control at Index 3 gives a Send
                            ' position of 4.
                            iSendIndex = oControl.Index + 1
                        Case 777, 1079 'Attachment button
                            ' Example: a matching control at Index 5 gives an Attach position of
                            ' 7.
                            iAttachIndex = oControl.Index + 2
                    End Select
                End If
            Next

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Function IsValidItem(ByVal sCaption As String) As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim sAllowedInspectorItems As String = "Message|Bericht|Nachricht"
        Dim key As Microsoft.Win32.RegistryKey

        Try
            ' An empty caption is treated as allowed.
            If sCaption.Length = 0 Then Return True

            ' Looks in the per-user key where GetSetting and SaveSetting keep their values. If the
            ' key exists but has no AllowedInspectorItems value, the default "All" lets every
            ' caption through.
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey _
                ("Software\VB and VBA Program Settings\DornenoDirect", False)
            If Not key Is Nothing Then
                Dim sValue As String = CType(key.GetValue _
                    ("AllowedInspectorItems", "All"), String)
                ' An empty registry value keeps the built-in list instead of blocking everything.
                If sValue.Length > 0 Then sAllowedInspectorItems = sValue
                key.Close()
            End If

            ' "All" in any letter case accepts every caption.
            If String.Compare(sAllowedInspectorItems, "All", True) = 0 Then Return True

            Dim arrItems() As String
            Dim iIndex As Integer

            ' Remove possible E-mail address in parentheses and surounding spaces.
            If sCaption.IndexOf("-") >= 0 Then
                ' Keeps only the text after the last hyphen. For example, "Meeting notes - Message
                ' (HTML)" becomes "Message (HTML)", which in upper case contains MESSAGE and is
                ' accepted.
                sCaption = sCaption.Substring(sCaption.LastIndexOf("-") + 1).Trim
            End If
            sCaption = sCaption.ToUpper
            If sAllowedInspectorItems.Length > 0 Then
                arrItems = sAllowedInspectorItems.ToUpper.Split("|"c)
                For iIndex = 0 To arrItems.Length - 1
                    ' A substring match, so any caption tail that contains a listed word passes.
                    If sCaption.IndexOf(arrItems(iIndex)) >= 0 Then
                        Return True
                    End If
                Next
            Else
                Return False
            End If

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)
        End Try

        ' Reached when no entry matched or when an exception was traced.
        Return False

    End Function

    '----------------------------------------------------------------------------------------------
    Private Function IsNoteItem(ByVal sCaption As String) As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim sNoteItem As String = "Notitie|Note|Notiz"
        Dim key As Microsoft.Win32.RegistryKey

        Try
            ' An empty caption is never a note, which is the reverse of IsValidItem's rule for
            ' empty captions.
            If sCaption.Length = 0 Then Return False
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey _
                ("Software\VB and VBA Program Settings\DornenoDirect", False)
            If Not key Is Nothing Then
                ' A missing NoteCaption value keeps the built-in list. An empty value makes the
                ' method return False.
                sNoteItem = CType(key.GetValue _
                    ("NoteCaption", sNoteItem), String)
                key.Close()
            End If

            If String.Compare(sNoteItem, "All", True) = 0 Then Return True

            ' Remove possible E-mail address in parentheses and surounding spaces.
            If sCaption.IndexOf("-") >= 0 Then
                sCaption = sCaption.Substring(sCaption.LastIndexOf("-") + 1).Trim
            End If
            sCaption = sCaption.ToUpper
            If sNoteItem.Length > 0 Then
                Dim arrItems() As String = sNoteItem.ToUpper.Split("|"c)
                Dim iIndex As Integer
                For iIndex = 0 To arrItems.Length - 1
                    If sCaption.IndexOf(arrItems(iIndex)) >= 0 Then Return True
                Next
            Else
                Return False
            End If

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)
        End Try

        Return False

    End Function

    '----------------------------------------------------------------------------------------------
    Private Function DisableComRelease() As Boolean
        '''''''''''''''''''''''''''''''''''''

        Dim key As Microsoft.Win32.RegistryKey
        Dim iDisableComRelease As Integer = 0

        Try
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey _
                ("Software\VB and VBA Program Settings\DornenoDirect", False)
            If Not key Is Nothing Then
                ' Only the integer 1 disables the ReleaseComObject calls; a missing key or value
                ' leaves releasing on.
                iDisableComRelease = CInt(key.GetValue("DisableComRelease", 0))
                key.Close()
            End If
        Catch e As Exception
            System.Diagnostics.Trace.Write(e)
        End Try

        Return iDisableComRelease = 1

    End Function

    '-----------------------------------------------------------------------
    Private Function GetSentTime(ByRef oMailItem As Object) As Date
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        'A workaround in case the oMailItem.SentTime goes wrong!
        Dim dLastModifiedTime As Date = Date.MinValue

        Try
            ' Both reads are attempted in order. If SentTime fails, the modification time is
            ' returned, and if both fail, the result is Date.MinValue.
            dLastModifiedTime = CType(oMailItem.LastModificationTime, Date)
            dLastModifiedTime = CDate(oMailItem.SentTime)
        Catch
        End Try

        Return dLastModifiedTime

    End Function

    '-----------------------------------------------------------------------
    Private Sub m_SendButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_SendButton.Click
        ''''''''''''''''''''''''''''''''''''''''''''''

        Dim iCounter As Integer

        Try
            Dim oMailItem As Object
            Dim oSentItems As Object
            Dim dOutlookItemModified As Date
            Dim iSentItemsCount As Integer


            ' The Sent Items folder is fetched before sending so its item count can be taken as a
            ' baseline.
            oSentItems = m_Application.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail)

            oMailItem = m_Application.ActiveInspector.CurrentItem
            ' Saving first makes LastModificationTime reflect the final draft, which is the lower
            ' bound used below to find the sent copy.
            oMailItem.Save()
            'Store the last modification time before sending the message
            dOutlookItemModified = CType(oMailItem.LastModificationTime, Date)

            iSentItemsCount = oSentItems.Items.Count

            oMailItem.Send()

            ' Waits up to 120 × 250 ms = 30 seconds for the Sent Items count to change. DoEvents
            ' keeps Outlook processing messages so the send can finish while this handler runs.
            Do While iSentItemsCount = oSentItems.Items.Count And iCounter < 120 '30 seconds
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(250)
                iCounter += 1
            Loop

            ' Stays at Date.MinValue if GetFirst or GetSentTime throws, which sends the search on
            ' to the last item.
            Dim dSentItemsSentTime As Date = Date.MinValue

            Try
                'The sent mail should be the last to be found due to the sort order
                oMailItem = oSentItems.Items.GetFirst
                dSentItemsSentTime = GetSentTime(oMailItem)
            Catch
            End Try

            ' A sent time earlier than the saved modification time means the item predates this
            ' send. The first item is checked, then the last, since the folder's order is not
            ' known here.
            If dSentItemsSentTime < dOutlookItemModified Then
                'The sent time of the first item in the sent items folder is 
                'earlier than the modified time
                oMailItem = oSentItems.Items.GetLast
                If GetSentTime(oMailItem) < dOutlookItemModified Then
                    'The sent time of the last item in the sent items folder is 
                    'earlier than the modified time
                    WriteTrace("Send&Save: The message that was just sent could not be found")
                    ' Neither end of the folder is recent enough, so nothing is saved and the
                    ' event is only traced.
                    Exit Try
                End If
            End If

            ' oMailItem now refers to the Sent Items copy that passed the time check, not the
            ' draft that was sent.
            Dim oOutlookItem As New DornenoOdmaAssembly.OutlookItem(oMailItem, m_Application)
            oOutlookItem.Save(True)

        Catch e As Exception
            System.Diagnostics.Trace.Write(e)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Sub m_AttachButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_AttachButton.Click
        ''''''''''''''''''''''''''''''''''''''''''''''''

        Dim oItem As Object
        Dim oMail As DornenoOdmaAssembly.OutlookItem

        ' There is no Try here, so a missing inspector or a failure in AddAttachment propagates
        ' out of the Click handler.
        oItem = m_Application.ActiveInspector.CurrentItem
        oMail = New DornenoOdmaAssembly.OutlookItem(oItem, m_Application)
        oMail.AddAttachment()

    End Sub

    '----------------------------------------------------------------------------------------------
    Private Property ShouldShowMessage() As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''

        Get
            ' The per-user flag is checked first; the machine-wide key under LocalMachine can also
            ' suppress the message for all users.
            If GetSetting("DornenoDirect", "Config", "WordMessageShown", "0") = "1" Then Return False
            Try
                Dim oKey As Microsoft.Win32.RegistryKey
                oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Dorneno\DornenoDirect\Config")
                If Not oKey Is Nothing Then
                    If oKey.GetValue("WordMessageShown", "0") = "1" Then
                        oKey.Close()
                        Return False
                    End If
                    oKey.Close()
                End If
            Catch ex As Exception
            End Try
            Return True
        End Get

        Set(ByVal Value As Boolean)
            ' Stored inverted: False records "1" (already shown) and True records "0", so the
            ' message will be shown again.
            SaveSetting("DornenoDirect", "Config", "WordMessageShown", IIf(Value, "0", "1"))
        End Set

    End Property

End Class

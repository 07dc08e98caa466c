' Stand-in for Office's command bars (Microsoft.Office.Core): named bars of buttons that a window holds.
Namespace Microsoft.Office.Core

    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoButtonStyle
        msoButtonAutomatic = 0
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum

    Public Class CommandBars
        Implements IEnumerable

        Private ReadOnly m_Bars As New List(Of CommandBar)

        ''' <summary>The bar of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As CommandBar
            Get
                ' In this stub a bar that is not there gives Nothing, unlike Office, which raises
                ' an error.
                Return m_Bars.Find(Function(oBar) oBar.Name = Name)
            End Get
        End Property

        ''' <summary>
        ''' Position, MenuBar and Temporary are ignored here, and a name already in use gets a
        ''' second bar; Office raises an error for a duplicate name and deletes a temporary bar when
        ''' the application closes.
        ''' </summary>
        Public Function Add(ByVal Name As String, Optional ByVal Position As MsoBarPosition = MsoBarPosition.msoBarTop, Optional ByVal MenuBar As Boolean = False, Optional ByVal Temporary As Boolean = False) As CommandBar
            Dim oBar As New CommandBar(Me, Name)
            m_Bars.Add(oBar)
            Return oBar
        End Function

        Friend Sub Remove(ByVal oBar As CommandBar)
            m_Bars.Remove(oBar)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Bars.ToArray.GetEnumerator
        End Function

    End Class

    Public Class CommandBar

        Private ReadOnly m_Owner As CommandBars
        Public ReadOnly Property Name As String
        Public ReadOnly Property Controls As New CommandBarControls
        Public Property Left As Integer
        Public Property RowIndex As Integer
        Public Property Visible As Boolean

        Friend Sub New(ByVal oOwner As CommandBars, ByVal sName As String)
            m_Owner = oOwner
            Name = sName
        End Sub

        ''' <summary>Two pixels of edge on each side and 23 a control.</summary>
        Public ReadOnly Property Width As Integer
            Get
                ' Width is a fixed formula here, for example 50 for two controls, not the drawn
                ' width that Office reports.
                Return 4 + 23 * Controls.Count
            End Get
        End Property

        Public Sub Delete()
            m_Owner.Remove(Me)
        End Sub

    End Class

    Public Class CommandBarControls
        Implements IEnumerable

        Private ReadOnly m_Controls As New List(Of CommandBarButton)

        Public ReadOnly Property Count As Integer
            Get
                Return m_Controls.Count
            End Get
        End Property

        ''' <summary>The control with that caption, or Nothing; or the one at that position, from 1.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBarButton
            Get
                If TypeOf Index Is String Then Return m_Controls.Find(Function(oControl) oControl.Caption = CStr(Index))
                Return m_Controls(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Puts a new button at position Before when that is a number, else last.</summary>
        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarButton
            ' Parameter and Temporary are ignored in this stub; in Office a temporary control is
            ' deleted when the application closes.
            Dim oButton As New CommandBarButton(Me, CType(Type, MsoControlType), If(IsNumeric(Id), CInt(Id), 1))
            If IsNumeric(Before) Then
                m_Controls.Insert(Math.Min(CInt(Before), m_Controls.Count + 1) - 1, oButton)
            Else
                m_Controls.Add(oButton)
            End If
            Return oButton
        End Function

        Friend Function IndexOf(ByVal oControl As CommandBarButton) As Integer
            Return m_Controls.IndexOf(oControl)
        End Function

        Friend Sub Remove(ByVal oControl As CommandBarButton)
            m_Controls.Remove(oControl)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Controls.ToArray.GetEnumerator
        End Function

    End Class

    Public Class CommandBarControl

        Private ReadOnly m_Owner As CommandBarControls
        Public ReadOnly Property [Type] As MsoControlType
        Public ReadOnly Property Id As Integer
        Public Property Caption As String = ""
        Public Property Tag As String = ""
        Public Property Visible As Boolean = True

        Friend Sub New(ByVal oOwner As CommandBarControls, ByVal eType As MsoControlType, ByVal iId As Integer)
            m_Owner = oOwner
            [Type] = eType
            Id = iId
        End Sub

        ''' <summary>The control's position in its bar now, from 1.</summary>
        Public ReadOnly Property Index As Integer
            Get
                Return m_Owner.IndexOf(CType(Me, CommandBarButton)) + 1
            End Get
        End Property

        Public Sub Delete(Optional ByVal Temporary As Object = Nothing)
            m_Owner.Remove(CType(Me, CommandBarButton))
        End Sub

    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
        Public Property Picture As stdole.IPictureDisp
        Public Property Mask As stdole.IPictureDisp
        Public Property Style As MsoButtonStyle

        Friend Sub New(ByVal oOwner As CommandBarControls, ByVal eType As MsoControlType, ByVal iId As Integer)
            MyBase.New(oOwner, eType, iId)
        End Sub

        ''' <summary>Raises Click, as a user's click does.</summary>
        Public Sub Execute()
            RaiseEvent Click(Me, False)
        End Sub

    End Class

End Namespace

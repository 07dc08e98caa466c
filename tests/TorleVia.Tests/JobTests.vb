Public Class JobTests
    Inherits AddInTest

    <Fact>
    Public Sub StartupAddsTheBarBesideTheStandardBar()
        Start()
        Dim oStandard As CommandBar = m_Application.ActiveExplorer.CommandBars("Standard")
        Assert.Equal(oStandard.RowIndex, Bar.RowIndex)
        Assert.Equal(oStandard.Width + 2, Bar.Left)
        Assert.Equal("Save with JOIN Now", SaveButton.Caption)
        Assert.NotNull(SaveButton.Picture)
        Assert.Equal(MsoButtonStyle.msoButtonIconAndCaption, SaveButton.Style)
        m_Connect.OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, m_Custom)
        Assert.Null(Bar)
    End Sub
End Class

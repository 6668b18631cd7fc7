Imports Microsoft.Office.Interop.Outlook

Public Class ExplorerTests
    Inherits Host

    ''' <summary>
    ''' The explorer stays closed so that each test sees what its own YSExplorerOpen call does to
    ''' fresh settings.
    ''' </summary>
    Public Sub New()
        MyBase.New(openExplorer:=False)
    End Sub

    <Fact>
    Public Sub ExplorerOpenWritesDefaultsWatchesTheInboxAndAddsTheButton()
        ' The first open writes the defaults: the Inbox as the one watched folder, the current
        ' user's name and address joined by "; " as SelfRemovalNames, RedirectAllEmail True, and
        ' explorer button 1. Automatic mode then shows that the Inbox is watched.
        Save("RedirectToEmailAddress", "me@mobile.example")
        AddIn.YSExplorerOpen(App.Explorer)
        Dim inbox As MAPIFolder = App.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        Assert.Equal("1", Setting("FolderCount"))
        Assert.Equal(inbox.EntryID, Setting("FolderEntryId1"))
        Assert.Equal(inbox.StoreID, Setting("FolderStoreId1"))
        Assert.Equal("Ann Lee; ann@example.com", Setting("SelfRemovalNames"))
        Assert.Equal("True", Setting("RedirectAllEmail"))
        Assert.Contains("explorer button 1: Send As Redirected Email", Engine.Lines)
        Save("AutomaticModeWanted", "1")
        Arrive(NewMail("Watched"))
        Assert.Single(Sink.Messages)
    End Sub

    <Fact>
    Public Sub FirstRunDefaultsAreWrittenOnce()
        ' A second open leaves values that are already saved alone.
        AddIn.YSExplorerOpen(App.Explorer)
        Save("RedirectAllEmail", "False")
        Save("FolderName1", "Elsewhere")
        AddIn.YSExplorerOpen(App.Explorer)
        Assert.Equal("False", Setting("RedirectAllEmail"))
        Assert.Equal("Elsewhere", Setting("FolderName1"))
    End Sub

    <Fact>
    Public Sub VanishedFolderResetsTheFolderCount()
        ' An entry ID that names no folder resets FolderCount to 0, and a message box asks the
        ' user to choose the folders again.
        Save("FolderCount", "1")
        Save("FolderEntryId1", "gone")
        AddIn.YSExplorerOpen(App.Explorer)
        Assert.Equal("0", Setting("FolderCount"))
        Assert.Contains("Please be sure to select the folders to watch again in the Elneto Software configuration window.", Boxes.Texts)
    End Sub

    <Fact>
    Public Sub InspectorOnMailGetsTheButtonAndMenu()
        ' An inspector on an item that is not a mail item gets nothing. One on a mail item gets
        ' button 2 and menu entry 3 under &Actions.
        AddIn.YSInspectorOpen(New Inspector(New Object))
        Assert.Empty(Engine.Lines)
        AddIn.YSInspectorOpen(New Inspector(NewMail("Open")))
        Assert.Equal({"inspector button 2: Send as redirected email", "inspector menu 3: &Actions > Send as redirected email"}, Engine.Lines)
    End Sub

    <Fact>
    Public Sub ButtonsWantedZeroAddsNone()
        Save("ButtonsWanted", "0")
        AddIn.YSExplorerOpen(App.Explorer)
        AddIn.YSInspectorOpen(New Inspector(NewMail("Open")))
        Assert.DoesNotContain(Engine.Lines, Function(line) line.Contains("button") OrElse line.Contains("menu"))
    End Sub

End Class

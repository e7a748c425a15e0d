' Each test drives SerialNo through IEdmAddIn5 on the host stand-in, as the host does. The add-in
' reports errors in message boxes; a timer closes and counts each box that opens.
Public Class SerialNoTests
    ''' <summary>
    ''' The IDs under which the Text Card folder and the file are registered; PressButton sends them
    ''' as mlObjectID3 and mlObjectID4.
    ''' </summary>
    Private Const FolderID As Integer = 3
    Private Const FileID As Integer = 4
    Private ReadOnly Vault As New HostVault
    Private ReadOnly CmdMgr As New HostCmdMgr
    Private ReadOnly AddIn As IEdmAddIn5 = New Global.SerialNo.SerialNo
    ''' <summary>
    ''' Counts the forms the timer in Send has closed, so a test can assert that no error box
    ''' opened.
    ''' </summary>
    Private Boxes As Integer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a fresh vault, manager
    ''' and add-in, already registered through GetAddInInfo.
    ''' </summary>
    Public Sub New()
        Dim info As New EdmAddInInfo
        AddIn.GetAddInInfo(info, Vault, CmdMgr)
        Vault.AddObject(EdmObjectType.EdmObject_Folder, FolderID, New HostObject("Text Card"))
    End Sub

    Private Sub Counters(ByVal ParamArray values() As String)
        For Each pair As String In values
            Vault.GetDictionary("Counters", True).StringSetAt(pair.Split("="c)(0), pair.Split("="c)(1))
        Next
    End Sub

    ''' <summary>
    ''' value stays Nothing when the key is missing, since StringGetAt then returns False without
    ''' setting it.
    ''' </summary>
    Private Function Counter(ByVal key As String) As String
        Dim value As String = Nothing
        Vault.GetDictionary("Counters", False).StringGetAt(key, value)
        Return value
    End Function

    ' Sends a command with the given data entries and returns the strings the add-in left in them.
    Private Function Send(ByVal type As EdmCmdType, ByVal data As EdmCmdData(), Optional ByVal extra As Object = Nothing,
                          Optional ByVal comment As String = "") As String()
        Dim cmd As New EdmCmd With {.meCmdType = type, .mlCmdID = 1, .mpoVault = Vault, .mpoExtra = extra, .mbsComment = comment}
        ' A Windows Forms timer ticks through the message loop, which a modal box keeps pumping,
        ' so every 50 ms it closes whatever forms are open while OnCmd waits.
        Using closer As New Timer With {.Interval = 50}
            AddHandler closer.Tick, Sub()
                                        ' ToList copies the open forms first, because closing one
                                        ' changes Application.OpenForms while it is being walked.
                                        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            box.Close()
                                            Boxes += 1
                                        Next
                                    End Sub
            closer.Start()
            Assert.True(CmdMgr.Send(AddIn, cmd, data))
        End Using
        ' The same array reaches OnCmd, so its entries hold whatever the add-in wrote into
        ' mbsStrData1.
        Return data.Select(Function(d) d.mbsStrData1).ToArray()
    End Function

    Private Function PressButton() As String
        ' mbsStrData1 starts as "old" so a test can tell when nothing was written, and mbsStrData3
        ' "@" is the configuration AddFile and the cards use.
        Return Send(EdmCmdType.EdmCmd_CardButton, {New EdmCmdData With {.mlObjectID3 = FolderID, .mlObjectID4 = FileID, .mbsStrData1 = "old", .mbsStrData3 = "@"}})(0)
    End Function

    Private Sub SaveCard(ByVal card As HostCard)
        Send(CType(37, EdmCmdType), {New EdmCmdData With {.mbsStrData1 = "@"}}, card, "OK")
    End Sub

    Private Sub AddFile(ByVal documentNumber As String)
        Dim file As New HostFile("part.txt")
        file.SetVar("Document Number", "@", documentNumber)
        Vault.AddObject(EdmObjectType.EdmObject_File, FileID, file)
    End Sub

    <Fact>
    Public Sub GetAddInInfoRegistersCommandAndHooks()
        Dim info As New EdmAddInInfo
        Dim mgr As New HostCmdMgr
        AddIn.GetAddInInfo(info, Vault, mgr)
        Assert.Equal("VB.NET Serial No. Add-In", info.mbsAddInName)
        Assert.Equal({6, 4}, {info.mlRequiredVersionMajor, info.mlRequiredVersionMinor})
        Assert.Equal("Generate serial numbers", mgr.Commands(1))
        Assert.Equal(New EdmCmdType() {EdmCmdType.EdmCmd_CardButton, CType(37, EdmCmdType)}, mgr.Hooks.ToArray())
    End Sub

    <Fact>
    Public Sub MenuCommandGivesEachEntryItsOwnMechanicalSerial()
        Counters("Mechanical=41", "Electrical=7")
        AddFile("EL-00007")
        ' Mechanical at 41 yields ME-00041 and ME-00042 for the two entries and leaves 43, though
        ' the file's number starts with EL.
        Assert.Equal({"ME-00041", "ME-00042"}, Send(EdmCmdType.EdmCmd_Menu, {New EdmCmdData, New EdmCmdData}))
        Assert.Equal("43", Counter("Mechanical"))
        Assert.Equal(0, Boxes)
        ' A later button press looks its class up again.
        Assert.Equal("EL-00007", PressButton())
        ' Electrical at 7 gives EL-00007 and is then 8.
        Assert.Equal("8", Counter("Electrical"))
    End Sub

    <Fact>
    Public Sub CardButtonTakesClassFromDocumentNumberAndAdvancesIt()
        Counters("Mechanical=41", "Electrical=7")
        AddFile("EL-00007")
        Assert.Equal("EL-00007", PressButton())
        Assert.Equal("8", Counter("Electrical"))
        Assert.Equal("41", Counter("Mechanical"))
    End Sub

    <Fact>
    Public Sub SavedCardsRecordClassThenAdvanceItsCounter()
        Counters("Mechanical=41", "Electrical=7")
        Dim fileCard As New HostCard("TextFileCard")
        fileCard.SetVar("Class", "@", "Electrical")
        ' Saving the file card leaves Electrical at 7 while the next press writes EL-00007; only
        ' the Text Card save moves it to 8. No file is added here.
        SaveCard(fileCard)
        Assert.Equal("EL-00007", PressButton())
        Assert.Equal("7", Counter("Electrical"))
        SaveCard(New HostCard("Text Card"))
        Assert.Equal("8", Counter("Electrical"))
    End Sub

    ' No Counters dictionary, a counter that is not a whole number, a prefix that names no class.
    <Theory>
    <InlineData(Nothing, "ME-00041")>
    <InlineData("Mechanical=4.5", "ME-00041")>
    <InlineData("Mechanical=41", "XY-00041")>
    Public Sub CardButtonWithoutAUsableCounterWritesAndAdvancesNothing(ByVal entry As String, ByVal documentNumber As String)
        ' Nothing leaves the vault without any Counters dictionary.
        If entry IsNot Nothing Then Counters(entry)
        AddFile(documentNumber)
        Assert.Equal("old", PressButton())
        ' The counter must still hold its seeded value, such as 4.5.
        If entry IsNot Nothing Then Assert.Equal(entry.Split("="c)(1), Counter("Mechanical"))
    End Sub
End Class

' Plays the vault host's part on the host stand-in in stubs/: loads the add-in, then sends it the
' command and hooks it registered. Arguments: the Text Card's Document Number, the Class that the
' TextFileCard is saved with, then the Counters entries as Class=value.
Module Program
    Private ReadOnly Vault As New HostVault
    Private ReadOnly CmdMgr As New HostCmdMgr
    Private ReadOnly AddIn As IEdmAddIn5 = New SerialNo.SerialNo

    Sub Main(ByVal args() As String)
        ' The first two arguments are the Document Number and the Class, so only the rest seed
        ' Counters; "Mechanical=41" stores "41" under Mechanical, and an entry without "=" throws
        ' when index 1 is read.
        For Each entry As String In args.Skip(2)
            Vault.GetDictionary("Counters", True).StringSetAt(entry.Split("="c)(0), entry.Split("="c)(1))
        Next
        Dim file As New HostFile("part.txt")
        file.SetVar("Document Number", "", args(0))
        ' Folder ID 1 and file ID 2 are the IDs that Send puts in mlObjectID3 and mlObjectID4 of
        ' every entry.
        Vault.AddObject(EdmObjectType.EdmObject_Folder, 1, New HostObject("Text Card"))
        Vault.AddObject(EdmObjectType.EdmObject_File, 2, file)

        Dim info As New EdmAddInInfo
        ' The manager records the command and hooks here, and Send below delivers only those, so
        ' this call has to come first.
        AddIn.GetAddInInfo(info, Vault, CmdMgr)
        Console.WriteLine("{0}, version {1}, needs vault {2}.{3}: {4}", info.mbsAddInName, info.mlAddInVersion,
                          info.mlRequiredVersionMajor, info.mlRequiredVersionMinor, info.mbsDescription)
        For Each command As KeyValuePair(Of Integer, String) In CmdMgr.Commands
            Console.WriteLine("Command {0}: {1}", command.Key, command.Value)
        Next
        Console.WriteLine("Hooks: " & String.Join(", ", CmdMgr.Hooks))

        Send("Card button on the Text Card", EdmCmdType.EdmCmd_CardButton, Nothing, 1)
        Dim fileCard As New HostCard("TextFileCard")
        fileCard.SetVar("Class", "", args(1))
        ' The card travels in mpoExtra, and the same card button is pressed before and after this
        ' save so the two outputs can be compared.
        Send("TextFileCard saved with OK", CType(37, EdmCmdType), fileCard, 1)
        Send("Card button", EdmCmdType.EdmCmd_CardButton, Nothing, 1)
        Send("Text Card saved with OK", CType(37, EdmCmdType), New HostCard("Text Card"), 1)
        Send("Menu command 1 on two files", EdmCmdType.EdmCmd_Menu, Nothing, 2)
    End Sub

    Private Sub Send(ByVal title As String, ByVal type As EdmCmdType, ByVal card As HostCard, ByVal entries As Integer)
        Dim cmd As New EdmCmd With {.meCmdType = type, .mlCmdID = 1, .mpoVault = Vault, .mpoExtra = card, .mbsComment = "OK"}
        Dim data(entries - 1) As EdmCmdData
        For i As Integer = 0 To entries - 1
            data(i) = New EdmCmdData With {.mlObjectID3 = 1, .mlObjectID4 = 2, .mbsStrData1 = "", .mbsStrData3 = ""}
        Next
        Console.WriteLine()
        ' The host manager hands OnCmd this same array as an Array, so strings the add-in writes
        ' into the structures show up in data afterwards.
        If Not CmdMgr.Send(AddIn, cmd, data) Then
            Console.WriteLine(title & ": not registered")
            Return
        End If
        Console.WriteLine(title)
        If card Is Nothing Then
            Console.WriteLine("  serials written: " & String.Join(", ", data.Select(Function(d) d.mbsStrData1)))
        End If
        ' Passing False keeps this from creating an empty Counters when none was seeded.
        Dim counters As IEdmDictionary5 = Vault.GetDictionary("Counters", False)
        If counters Is Nothing Then Return
        Dim pos As IEdmPos5 = counters.StringGetFirstPosition()
        Dim key As String = "", value As String = ""
        Console.Write("  Counters:")
        ' Keys come back in the order they were first added, and the position turns null once its
        ' index passes the last key.
        Do Until pos.IsNull
            counters.StringGetNextAssoc(pos, key, value)
            Console.Write(" {0}={1}", key, value)
        Loop
        Console.WriteLine()
    End Sub
End Module

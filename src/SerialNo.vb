' Generates serial numbers made of a two-letter class prefix, a dash and a zero-padded counter,
' and writes them into the command data passed to this EdmLib add-in, keeping one counter per
' class as string entries in a vault dictionary named Counters. GetAddInInfo registers menu
' command 1 plus hooks for card buttons and command type 37, and OnCmd dispatches on these, picks
' a class, calls GenerateSerialNo and then advances the stored counter. Two fields carry state
' between calls: mClass must be set before GenerateSerialNo runs, and GenerateSerialNo leaves in
' mCounterVal the last number it used, which callers turn into the next stored value. Each method
' catches its own errors and shows them in a message box.
Option Explicit On
Option Strict Off

Public Class SerialNo
    Implements EdmLib.IEdmAddIn5

    ''' <summary>
    ''' Class name used both as the dictionary key of its counter and as the source of the serial
    ''' prefix; empty means no class has been chosen yet, so the card-button path looks one up.
    ''' </summary>
    Dim mClass As String = ""
    ''' <summary>
    ''' Last counter number handed out, as text; empty when none was read or generation failed,
    ''' which tells callers not to advance the stored counter.
    ''' </summary>
    Dim mCounterVal As String

#Region "IEdmAddIn5 Interface Members"
    Public Sub GetAddInInfo(ByRef poInfo As EdmLib.EdmAddInInfo, ByVal poVault As EdmLib.IEdmVault5, ByVal poCmdMgr As EdmLib.IEdmCmdMgr5) Implements EdmLib.IEdmAddIn5.GetAddInInfo
        Try
            poInfo.mbsAddInName = "VB.NET Serial No. Add-In"
            poInfo.mbsCompany = "EPDM API Fundamentals Course"
            poInfo.mbsDescription = "Example demonstrating generating serial numbers with an add-in."

            poInfo.mlAddInVersion = 1

            ' This add-in requires vault version 6.4+
            poInfo.mlRequiredVersionMajor = 6
            poInfo.mlRequiredVersionMinor = 4
            poCmdMgr.AddCmd(1, "Generate serial numbers", _
                            CInt(EdmLib.EdmMenuFlags.EdmMenu_Nothing), "", "", -1, 0)
            poCmdMgr.AddHook(EdmLib.EdmCmdType.EdmCmd_CardButton, Nothing)
            ' Command type 37 is cast from its number here, and OnCmd matches the same cast value.
            poCmdMgr.AddHook(CType(37, EdmLib.EdmCmdType), Nothing)

        Catch ex As Runtime.InteropServices.COMException
            ' ToString("X") shows the HRESULT in hexadecimal, as a two's-complement value for
            ' negative codes.
            MsgBox("HRESULT = 0x" & ex.ErrorCode.ToString("X") & vbCrLf & ex.Message)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Public Sub OnCmd(ByRef poCmd As EdmLib.EdmCmd, ByRef ppoData As System.Array) Implements EdmLib.IEdmAddIn5.OnCmd

        Try

            ' Debug.Print only writes in debug builds.
            Debug.Print(System.Enum.GetName(GetType(EdmLib.EdmCmdType), poCmd.meCmdType))


            Dim vault As EdmLib.IEdmVault5
            vault = CType(poCmd.mpoVault, EdmLib.IEdmVault5)

            Select Case poCmd.meCmdType
                Case EdmLib.EdmCmdType.EdmCmd_Menu
                    Select Case poCmd.mlCmdID
                        Case 1
                            ' Menu command 1 always uses the Mechanical counter, so its serials
                            ' start with "ME-".
                            mClass = "Mechanical"
                            GenerateSerialNo(poCmd, ppoData)
                            ' The counter is advanced past the serials written, and both fields are
                            ' cleared so that a later button press looks up its class again.
                            If Not mCounterVal = "" Then
                                mCounterVal = SetDictionaryValue(vault, "Counters", mClass, CStr(CDbl(mCounterVal) + 1))
                            End If
                            mClass = ""
                            mCounterVal = ""
                    End Select
                Case EdmLib.EdmCmdType.EdmCmd_CardButton

                    'Generate serial numbers for text cards
                    Dim data As EdmLib.EdmCmdData
                    ' Only the first entry is read to identify the card; an empty array throws
                    ' here and is reported by the general Catch.
                    data = CType(ppoData.GetValue(0), EdmLib.EdmCmdData)

                    Dim CardID1 As Integer = data.mlObjectID1
                    Dim CardID2 As Integer = data.mlObjectID2
                    Dim ViewTabID As Integer = data.mlObjectID3
                    Dim ParentID As Integer = data.mlObjectID4
                    Dim Field As String = data.mbsStrData1
                    Dim UserName As String = data.mbsStrData2
                    Dim CardTitle As String = data.mbsStrData3
                    Dim ButtonID As Integer = data.mlLongData1

                    ' A non-empty mClass means command 37 already loaded a class from a
                    ' TextFileCard. The Else branch then fills serials without advancing or
                    ' clearing, and because GenerateSerialNo re-reads the stored counter, repeated
                    ' presses get the same numbers until the counter is advanced.
                    If mClass = "" Then
                        'Get the filename of the selected file
                        Dim Name As String

                        ' The object named by the third ID is fetched as a folder, and only its
                        ' name is compared.
                        Name = vault.GetObject(EdmLib.EdmObjectType.EdmObject_Folder, ViewTabID).Name

                        'If we are on the Text Card then we need to get the document number
                        If Name = "Text Card" Then
                            Dim CfgVar As EdmLib.IEdmEnumeratorVariable5
                            Dim file As EdmLib.IEdmFile5
                            Dim Ok As Boolean
                            Dim Val As String

                            file = CType(vault.GetObject(EdmLib.EdmObjectType.EdmObject_File, ParentID), EdmLib.IEdmFile5)
                            CfgVar = file.GetEnumeratorVariable("")

                            Val = ""
                            ' Reads the Document Number variable for the configuration named by
                            ' CardTitle; if it is not read, Val stays empty.
                            Ok = CfgVar.GetVar("Document Number", CardTitle, Val)

                            ' The class is found from the first two letters of the document
                            ' number, so "ME-00041" selects the key "Mechanical".
                            mClass = GetClassFromSerialNo(vault, "Counters", Val)
                            GenerateSerialNo(poCmd, ppoData)

                            'Increment the counter
                            If Not mCounterVal = "" Then
                                ' mCounterVal holds the last number used, so a value of "43"
                                ' stores "44".
                                mCounterVal = SetDictionaryValue(vault, "Counters", mClass, CStr(CDbl(mCounterVal) + 1))
                            End If
                            mClass = ""
                            mCounterVal = ""

                        End If
                    Else
                        GenerateSerialNo(poCmd, ppoData)
                    End If

                Case CType(37, EdmLib.EdmCmdType)

                    Dim Ok As Boolean = True
                    Dim CardTitle As String
                    Dim Comment As String
                    Dim ParentID As Integer
                    Dim UserName As String
                    Dim CardID As Integer
                    Dim CardVariable As EdmLib.IEdmEnumeratorVariable5
                    Dim Card As EdmLib.IEdmCard5

                    Dim data As EdmLib.EdmCmdData
                    data = CType(ppoData.GetValue(0), EdmLib.EdmCmdData)

                    ParentID = data.mlObjectID2
                    CardID = data.mlObjectID3
                    CardTitle = data.mbsStrData1
                    UserName = data.mbsStrData2
                    ' The same extra object is viewed both as a card variable set and as a card.
                    CardVariable = CType(poCmd.mpoExtra, EdmLib.IEdmEnumeratorVariable5)
                    Card = CType(poCmd.mpoExtra, EdmLib.IEdmCard5)
                    Comment = poCmd.mbsComment

                    If Card.Name = "TextFileCard" And Comment = "OK" Then
                        ' The card's Class variable is written straight into mClass, and later
                        ' card-button presses use that class.
                        Ok = CardVariable.GetVar("Class", CardTitle, mClass)
                    ElseIf Card.Name = "Text Card" And Comment = "OK" Then
                        'Increment the counter
                        If Not mCounterVal = "" Then
                            ' Advancing and clearing here ends the class chosen by the earlier
                            ' TextFileCard step.
                            mCounterVal = SetDictionaryValue(vault, "Counters", mClass, CStr(CDbl(mCounterVal) + 1))
                        End If
                        mClass = ""
                        mCounterVal = ""
                    End If


            End Select

        Catch ex As Runtime.InteropServices.COMException
            MsgBox("HRESULT = 0x" & ex.ErrorCode.ToString("X") & vbCrLf & ex.Message)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Fills mbsStrData1 of every entry in ppoData with a serial for the current mClass, reading
    ''' the counter from the Counters dictionary.
    ''' </summary>
    Public Sub GenerateSerialNo(ByRef poCmd As EdmLib.EdmCmd, ByRef ppoData As System.Array)
        Dim lCount As Integer
        Dim lLoop As Integer
        Dim poCmdData() As EdmLib.EdmCmdData
        Dim Counter As String
        Dim SerialNo As String

        Try

            ' With an empty array nothing is written and mCounterVal keeps its previous value.
            lCount = ppoData.Length

            If lCount > 0 Then
                ' The cast gives a typed view of the same array, so the writes below change the
                ' elements the caller passed.
                poCmdData = CType(ppoData, EdmLib.EdmCmdData())
                ' With a stored counter of 41 and three entries, the numbers are 41, 42 and 43,
                ' leaving mCounterVal at "43".
                For lLoop = LBound(poCmdData) To UBound(poCmdData)

                    ' The counter is re-read for each entry.
                    mCounterVal = GetDictionaryValue(CType(poCmd.mpoVault, EdmLib.IEdmVault5), "Counters", mClass)

                    ' A missing dictionary or key gives an empty value, which ends the loop and
                    ' leaves mCounterVal empty, so callers skip advancing.
                    If mCounterVal = "" Then
                        Exit For
                    End If
                    ' Each further entry takes the next number, so that no two entries get the same
                    ' serial, and mCounterVal keeps the last number used for the caller to advance.
                    ' Integer.Parse throws on a non-integer value, which the Catch below reports,
                    ' clearing mCounterVal so that it is not advanced.
                    mCounterVal = CStr(Integer.Parse(mCounterVal) + lLoop - LBound(poCmdData))
                    ' The counter is zero-padded to at least five digits, so 41 becomes "00041"
                    ' and 123456 stays "123456".
                    Counter = String.Format("{0:00000}", Integer.Parse(mCounterVal))
                    ' Left returns the whole string when it is shorter than two letters, so
                    ' "Mechanical" with counter 41 gives "ME-00041".
                    SerialNo = Left(mClass, 2).ToUpper & "-" & Counter
                    poCmdData(lLoop).mbsStrData1 = SerialNo

                Next lLoop
            End If

        Catch ex As Runtime.InteropServices.COMException
            ' A COM error leaves mCounterVal at its last value, unlike the general Catch below.
            MsgBox("HRESULT = 0x" & ex.ErrorCode.ToString("X") & vbCrLf & ex.Message)
        Catch ex As Exception
            mCounterVal = ""
            MsgBox(ex.Message)
        End Try

    End Sub

    'Function returns dictionary value
    Private Function GetDictionaryValue(ByVal Vault As EdmLib.IEdmVault5, ByVal DictionaryName As String, ByVal KeyName As String) As String

        Dim myDictionary As EdmLib.IEdmDictionary5
        GetDictionaryValue = ""

        Try

            ' When no dictionary comes back, the result stays empty.
            myDictionary = Vault.GetDictionary(DictionaryName, False)

            If Not myDictionary Is Nothing Then
                ' The value is written straight into the function's result; the key is trimmed so
                ' stray spaces still match.
                myDictionary.StringGetAt(KeyName.Trim, GetDictionaryValue)
            End If

        Catch ex As Runtime.InteropServices.COMException
            MsgBox("HRESULT = 0x" & ex.ErrorCode.ToString("X") & vbCrLf & ex.Message)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    'Sets value in dictionary.  Returns Value.
    Private Function SetDictionaryValue(ByVal Vault As EdmLib.IEdmVault5, ByVal DictionaryName As String, ByVal KeyName As String, ByVal Value As String) As String

        Dim myDictionary As EdmLib.IEdmDictionary5
        ' Stays empty only when an exception is raised before the last step.
        SetDictionaryValue = ""

        Try

            myDictionary = Vault.GetDictionary(DictionaryName, False)

            If Not myDictionary Is Nothing Then
                myDictionary.StringSetAt(KeyName.Trim, Value)
            End If
            ' The value is returned even when no dictionary was found and nothing was stored.
            SetDictionaryValue = Value

        Catch ex As Runtime.InteropServices.COMException
            MsgBox("HRESULT = 0x" & ex.ErrorCode.ToString("X") & vbCrLf & ex.Message)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    'Gets the class based on a serial number
    Private Function GetClassFromSerialNo(ByVal Vault As EdmLib.IEdmVault5, ByVal DictionaryName As String, ByVal SerialNo As String) As String

        Dim myDictionary As EdmLib.IEdmDictionary5
        GetClassFromSerialNo = ""

        Try

            ' Returns the first Counters key whose first two letters, uppercased, equal the first
            ' two characters of SerialNo, or empty when none matches.
            myDictionary = Vault.GetDictionary(DictionaryName, False)

            If Not myDictionary Is Nothing Then
                Dim pos As EdmLib.IEdmPos5
                pos = myDictionary.StringGetFirstPosition()
                Do Until pos.IsNull
                    Dim KeyName As String = ""
                    Dim Value As String = ""
                    myDictionary.StringGetNextAssoc(pos, KeyName, Value)
                    ' Only the key side is uppercased, so the serial's prefix must already be in
                    ' capitals to match.
                    If Left(KeyName, 2).ToUpper() = Left(SerialNo, 2) Then
                        GetClassFromSerialNo = KeyName
                        Exit Do
                    End If
                Loop
            End If

        Catch ex As Runtime.InteropServices.COMException
            MsgBox("HRESULT = 0x" & ex.ErrorCode.ToString("X") & vbCrLf & ex.Message)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

End Class

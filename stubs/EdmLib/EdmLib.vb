' Stand-in for EdmLib, the vault host's API library, which can't be had here. It holds only the
' types and members that the add-in uses, in the forms it calls them.

Public Enum EdmMenuFlags
    EdmMenu_Nothing = 0
End Enum

' Type 37, the card save, is used by number and has no name here.
Public Enum EdmCmdType
    EdmCmd_Menu = 1
    EdmCmd_CardButton = 2
End Enum

Public Enum EdmObjectType
    EdmObject_File = 1
    EdmObject_Folder = 2
End Enum

Public Structure EdmAddInInfo
    Public mbsAddInName As String
    Public mbsCompany As String
    Public mbsDescription As String
    Public mlAddInVersion As Integer
    Public mlRequiredVersionMajor As Integer
    Public mlRequiredVersionMinor As Integer
End Structure

Public Structure EdmCmd
    Public meCmdType As EdmCmdType
    Public mlCmdID As Integer
    Public mpoVault As Object
    Public mpoExtra As Object
    Public mbsComment As String
End Structure

Public Structure EdmCmdData
    Public mlObjectID1 As Integer
    Public mlObjectID2 As Integer
    Public mlObjectID3 As Integer
    Public mlObjectID4 As Integer
    Public mbsStrData1 As String
    Public mbsStrData2 As String
    Public mbsStrData3 As String
    Public mlLongData1 As Integer
    Public mpoExtra As Object
End Structure

Public Interface IEdmAddIn5
    Sub GetAddInInfo(ByRef info As EdmAddInInfo, ByVal vault As IEdmVault5, ByVal cmdMgr As IEdmCmdMgr5)
    Sub OnCmd(ByRef cmd As EdmCmd, ByRef data As System.Array)
End Interface

Public Interface IEdmCmdMgr5
    Sub AddCmd(ByVal id As Integer, ByVal menuText As String, ByVal flags As Integer, ByVal helpText As String,
               ByVal toolTip As String, ByVal buttonIndex As Integer, ByVal imageId As Integer)
    Sub AddHook(ByVal type As EdmCmdType, ByVal extra As Object)
End Interface

Public Interface IEdmVault5
    Function GetDictionary(ByVal name As String, ByVal create As Boolean) As IEdmDictionary5
    Function GetObject(ByVal type As EdmObjectType, ByVal id As Integer) As IEdmObject5
End Interface

Public Interface IEdmObject5
    ReadOnly Property Name As String
End Interface

Public Interface IEdmFile5
    Inherits IEdmObject5
    Function GetEnumeratorVariable(ByVal config As String) As IEdmEnumeratorVariable5
End Interface

Public Interface IEdmCard5
    Inherits IEdmObject5
End Interface

Public Interface IEdmEnumeratorVariable5
    Function GetVar(ByVal name As String, ByVal config As String, ByRef value As String) As Boolean
End Interface

Public Interface IEdmDictionary5
    Function StringGetAt(ByVal key As String, ByRef value As String) As Boolean
    Sub StringSetAt(ByVal key As String, ByVal value As String)
    Function StringGetFirstPosition() As IEdmPos5
    Sub StringGetNextAssoc(ByVal pos As IEdmPos5, ByRef key As String, ByRef value As String)
End Interface

Public Interface IEdmPos5
    ReadOnly Property IsNull As Boolean
End Interface

' Stand-in for the vault host program, which can't be had here: an in-memory vault with named
' string dictionaries and objects by type and ID, card and file variables, and a command manager
' that records what an add-in registers and sends it only those commands.

Public Class HostVault
    Implements IEdmVault5

    Private ReadOnly Dictionaries As New Dictionary(Of String, HostDictionary)
    Private ReadOnly Objects As New Dictionary(Of String, IEdmObject5)

    Public Function GetDictionary(ByVal name As String, ByVal create As Boolean) As IEdmDictionary5 Implements IEdmVault5.GetDictionary
        If Not Dictionaries.ContainsKey(name) Then
            If Not create Then Return Nothing
            Dictionaries(name) = New HostDictionary
        End If
        Return Dictionaries(name)
    End Function

    Public Sub AddObject(ByVal type As EdmObjectType, ByVal id As Integer, ByVal item As IEdmObject5)
        Objects(type & ":" & id) = item
    End Sub

    Public Function GetObject(ByVal type As EdmObjectType, ByVal id As Integer) As IEdmObject5 Implements IEdmVault5.GetObject
        Return Objects(type & ":" & id)
    End Function
End Class

' String keys and values, walked in the order the keys were added.
Public Class HostDictionary
    Implements IEdmDictionary5

    Private ReadOnly Keys As New List(Of String)
    Private ReadOnly Values As New Dictionary(Of String, String)

    Public Function StringGetAt(ByVal key As String, ByRef value As String) As Boolean Implements IEdmDictionary5.StringGetAt
        If Not Values.ContainsKey(key) Then Return False
        value = Values(key)
        Return True
    End Function

    Public Sub StringSetAt(ByVal key As String, ByVal value As String) Implements IEdmDictionary5.StringSetAt
        If Not Values.ContainsKey(key) Then Keys.Add(key)
        Values(key) = value
    End Sub

    Public Function StringGetFirstPosition() As IEdmPos5 Implements IEdmDictionary5.StringGetFirstPosition
        Return New HostPos(Keys)
    End Function

    Public Sub StringGetNextAssoc(ByVal pos As IEdmPos5, ByRef key As String, ByRef value As String) Implements IEdmDictionary5.StringGetNextAssoc
        Dim p As HostPos = CType(pos, HostPos)
        key = Keys(p.Index)
        value = Values(key)
        p.Index += 1
    End Sub
End Class

Public Class HostPos
    Implements IEdmPos5

    Private ReadOnly Keys As List(Of String)
    Public Index As Integer

    Public Sub New(ByVal keys As List(Of String))
        Me.Keys = keys
    End Sub

    Public ReadOnly Property IsNull As Boolean Implements IEdmPos5.IsNull
        Get
            Return Index >= Keys.Count
        End Get
    End Property
End Class

' A named object, such as the folder that stands for a card view.
Public Class HostObject
    Implements IEdmObject5

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    Public ReadOnly Property Name As String Implements IEdmObject5.Name
End Class

' Variables kept by variable name and configuration.
Public Class HostVariables
    Inherits HostObject
    Implements IEdmEnumeratorVariable5

    Private ReadOnly Values As New Dictionary(Of String, String)

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    Public Sub SetVar(ByVal name As String, ByVal config As String, ByVal value As String)
        Values(name & "@" & config) = value
    End Sub

    Public Function GetVar(ByVal name As String, ByVal config As String, ByRef value As String) As Boolean Implements IEdmEnumeratorVariable5.GetVar
        If Not Values.ContainsKey(name & "@" & config) Then Return False
        value = Values(name & "@" & config)
        Return True
    End Function
End Class

Public Class HostFile
    Inherits HostVariables
    Implements IEdmFile5

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    Public Function GetEnumeratorVariable(ByVal config As String) As IEdmEnumeratorVariable5 Implements IEdmFile5.GetEnumeratorVariable
        Return Me
    End Function
End Class

' A data card as the host hands it with a card save (type 37).
Public Class HostCard
    Inherits HostVariables
    Implements IEdmCard5

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub
End Class

Public Class HostCmdMgr
    Implements IEdmCmdMgr5

    Public ReadOnly Commands As New Dictionary(Of Integer, String)
    Public ReadOnly Hooks As New List(Of EdmCmdType)

    Public Sub AddCmd(ByVal id As Integer, ByVal menuText As String, ByVal flags As Integer, ByVal helpText As String,
                      ByVal toolTip As String, ByVal buttonIndex As Integer, ByVal imageId As Integer) Implements IEdmCmdMgr5.AddCmd
        Commands(id) = menuText
    End Sub

    Public Sub AddHook(ByVal type As EdmCmdType, ByVal extra As Object) Implements IEdmCmdMgr5.AddHook
        Hooks.Add(type)
    End Sub

    ' Calls the add-in's OnCmd with the data entries, when it registered that command or hook.
    Public Function Send(ByVal addIn As IEdmAddIn5, ByVal cmd As EdmCmd, ByVal data As EdmCmdData()) As Boolean
        If cmd.meCmdType = EdmCmdType.EdmCmd_Menu Then
            If Not Commands.ContainsKey(cmd.mlCmdID) Then Return False
        ElseIf Not Hooks.Contains(cmd.meCmdType) Then
            Return False
        End If
        Dim entries As Array = data
        addIn.OnCmd(cmd, entries)
        Return True
    End Function
End Class

' ZWCAD stand-in: the runtime part of the host API that CallaLix compiles against (commands, plug-in
' entry, the host's exception). Written from the plug-in's own calls; not the maker's API.
Namespace ZwSoft.ZwCAD.Runtime

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoHistory = 8
        Session = 16
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
    End Class

    Public Enum ErrorStatus
        OK = 0
        KeyNotFound = 1
        InvalidInput = 2
        WasErased = 3
        NotOpenForWrite = 4
        DuplicateKey = 5
        FileNotFound = 6
        NullObjectId = 7
        NotApplicable = 8
    End Enum

    ''' <summary>What the host refuses: an unknown key, handle, name or a wrong open mode.</summary>
    Public Class Exception
        Inherits System.Exception
        Public ReadOnly Property ErrorStatus As ErrorStatus
        Public Sub New(status As ErrorStatus)
            MyBase.New(status.ToString())
            ErrorStatus = status
        End Sub
        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(status.ToString() & ": " & message)
            ErrorStatus = status
        End Sub
    End Class

End Namespace

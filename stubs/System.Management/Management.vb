' Stand-in for WMI (System.Management), which can't be had under Mono. It holds only the members
' TSRServer uses. Win32_Service's StartMode remembers what ChangeStartMode set (per service name, for
' the life of the process); the searchers find no objects, as there is no WMI to ask.

Public Class ManagementPath
    Public Server As String
    Public NamespacePath As String
    Public RelativePath As String
End Class

Public Class ManagementObject
    Private Shared ReadOnly StartModes As New Dictionary(Of String, String)
    Private ReadOnly Path As ManagementPath

    Public Sub New(ByVal Path As ManagementPath)
        Me.Path = Path
    End Sub

    Default Public ReadOnly Property Item(ByVal PropertyName As String) As Object
        Get
            Return GetPropertyValue(PropertyName)
        End Get
    End Property

    Public Function GetPropertyValue(ByVal PropertyName As String) As Object
        If PropertyName <> "StartMode" Then Return Nothing
        SyncLock StartModes
            Return If(StartModes.ContainsKey(Path.RelativePath), StartModes(Path.RelativePath), "Auto")
        End SyncLock
    End Function

    ''' <summary>Win32_Service.ChangeStartMode: 0 when done, 21 (invalid parameter) for an unknown mode.</summary>
    Public Function InvokeMethod(ByVal MethodName As String, ByVal Args As Object()) As Object
        If MethodName <> "ChangeStartMode" OrElse Args Is Nothing OrElse Args.Length = 0 Then Return 21
        Dim Modes As New Dictionary(Of String, String) From {{"Automatic", "Auto"}, {"Manual", "Manual"}, {"Disabled", "Disabled"}}
        Dim Mode As String = CStr(Args(0))
        If Mode Is Nothing OrElse Not Modes.ContainsKey(Mode) Then Return 21
        SyncLock StartModes
            StartModes(Path.RelativePath) = Modes(Mode)
        End SyncLock
        Return 0
    End Function
End Class

Public Class ManagementObjectSearcher
    Implements IDisposable

    Public Sub New(ByVal Query As String)
    End Sub

    Public Sub New(ByVal Scope As String, ByVal Query As String)
    End Sub

    Public Function [Get]() As List(Of ManagementObject)
        Return New List(Of ManagementObject)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

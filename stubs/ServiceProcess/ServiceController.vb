' Stand-in for Windows' service control manager, for machines that lack it (see README).
' A service exists once it is installed: its key HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\
' Services\<name> holds a Status value ("Running" or "Stopped") in the registry that
' MONO_REGISTRY_PATH points at. Names are case-insensitive, as on Windows.
Imports Microsoft.Win32

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Implements IDisposable
        Private ReadOnly ServiceName As String

        Public Sub New(name As String)
            ServiceName = name
        End Sub

        Private ReadOnly Property Key As String
            Get
                Return "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & ServiceName
            End Get
        End Property

        Private Function Status() As String
            Dim current = Registry.GetValue(Key, "Status", Nothing)
            If current Is Nothing Then
                Throw New InvalidOperationException("Service " & ServiceName & " was not found on computer '.'.")
            End If
            Return current
        End Function

        Private Sub SetStatus(value As ServiceControllerStatus)
            Status()
            Registry.SetValue(Key, "Status", value.ToString())
        End Sub

        Public Sub Start()
            SetStatus(ServiceControllerStatus.Running)
        End Sub

        Public Sub [Stop]()
            SetStatus(ServiceControllerStatus.Stopped)
        End Sub

        Public Sub WaitForStatus(desired As ServiceControllerStatus)
            Do Until Status() = desired.ToString()
                Threading.Thread.Sleep(100)
            Loop
        End Sub

        ' Holds no handle: the state lives in the registry.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

' Stand-in for the Windows service control manager, which these machines lack. Mono loads it in
' place of System.ServiceProcess through MONO_PATH. The services are files: the folder named by
' ELLETRA_SERVICES holds this machine's, a subfolder named after a machine holds that machine's;
' a file's name is the service's name and its text the service's status (Running, Stopped).
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController
        Private ReadOnly sFile As String

        Private Sub New(ByVal sPath As String)
            sFile = sPath
        End Sub

        Public Shared Function GetServices() As ServiceController()
            Return GetServices(".")
        End Function

        Public Shared Function GetServices(ByVal machineName As String) As ServiceController()
            Dim sFolder As String = Environment.GetEnvironmentVariable("ELLETRA_SERVICES")
            If machineName <> "." Then sFolder = IO.Path.Combine(sFolder, machineName)
            If Not IO.Directory.Exists(sFolder) Then Throw New InvalidOperationException("Cannot open Service Control Manager on computer '" & machineName & "'.")
            Return Array.ConvertAll(IO.Directory.GetFiles(sFolder), Function(s) New ServiceController(s))
        End Function

        Public ReadOnly Property ServiceName As String
            Get
                Return IO.Path.GetFileName(sFile)
            End Get
        End Property

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return CType([Enum].Parse(GetType(ServiceControllerStatus), IO.File.ReadAllText(sFile).Trim()), ServiceControllerStatus)
            End Get
        End Property

        Public Sub Start()
            ChangeStatus(ServiceControllerStatus.Stopped, ServiceControllerStatus.Running, "start")
        End Sub

        Public Sub [Stop]()
            ChangeStatus(ServiceControllerStatus.Running, ServiceControllerStatus.Stopped, "stop")
        End Sub

        Private Sub ChangeStatus(ByVal fromStatus As ServiceControllerStatus, ByVal toStatus As ServiceControllerStatus, ByVal sVerb As String)
            Dim current As ServiceControllerStatus = Status
            If current <> fromStatus Then Throw New InvalidOperationException("Cannot " & sVerb & " service " & ServiceName & ": it is " & current.ToString & ".")
            IO.File.WriteAllText(sFile, toStatus.ToString)
        End Sub
    End Class

End Namespace

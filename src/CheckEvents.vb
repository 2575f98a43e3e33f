Imports EdgecamPluginFramework
''' <summary>
''' Edgecam event hooks for the plugin; every handler does nothing unless registry string 342 reads
''' "CIMCO", and all of them return True on every path.
''' </summary>
Public Class CheckEvents
    Inherits EdgecamPluginFramework.EdgecamEvents
    Public Overrides ReadOnly Property Name As String
        Get
            Return "CIMCOEvent"
        End Get
    End Property

    ''' <summary>
    ''' A report is generated before the command with verb 19 and noun 3 runs; every other verb and
    ''' noun pair passes through untouched.
    ''' </summary>
    Private Function MyPreCommand(ByVal verb As UInteger, ByVal noun As UInteger) As Boolean Handles MyBase.PreCommand
        Dim value As String = pci.GetRegistryString(342)
        If value = "CIMCO" Then
            If verb = 19 And noun = 3 Then
                Dim r As New CIMCOReport
                r.GenerateTextReport()
            End If
        End If

        Return True
    End Function
    Private Function MyPostCommand(ByVal verb As UInteger, ByVal noun As UInteger) As Boolean Handles MyBase.PostCommand

        Return True
    End Function

    ''' <summary>
    ''' Menu command 1684 registers this process and starts the request watcher, and 57665 removes
    ''' that registration; 35020 and 57604 produce a report.
    ''' </summary>
    Private Function MyMenuCommand(ByVal cmd As UInteger) As Boolean Handles MyBase.MenuCommand
        Dim value As String = pci.GetRegistryString(342)
        If value = "CIMCO" Then
            If cmd = 35020 Or cmd = 57604 Then
                Dim r As New CIMCOReport
                r.GenerateTextReport()
            End If

            If cmd = 1684 Then
                ' The process ID is kept in instanceID so that Watcher.OnChanged acts only on
                ' request files named open<ID>.txt for this instance.
                Dim id As Integer = Process.GetCurrentProcess().Id
                instanceID = id

                Dim dirpath As String
                ' C:\Temp\Edgecam\Instances is built one level at a time, and each missing folder
                ' is created before the next level is appended.
                dirpath = "C:\Temp"
                If Not System.IO.Directory.Exists(dirpath) Then
                    System.IO.Directory.CreateDirectory(dirpath)
                End If
                dirpath = dirpath & "\Edgecam"
                If Not System.IO.Directory.Exists(dirpath) Then
                    System.IO.Directory.CreateDirectory(dirpath)
                End If
                dirpath = dirpath & "\Instances"
                If Not System.IO.Directory.Exists(dirpath) Then
                    System.IO.Directory.CreateDirectory(dirpath)
                End If

                Dim filename As String
                filename = dirpath & "\instance" & id.ToString & ".txt"

                ' Deleting and recreating leaves an empty marker file whose name alone carries the
                ' process ID; Dispose releases the handle from File.Create so the file is not held
                ' open.
                If System.IO.File.Exists(filename) Then
                    System.IO.File.Delete(filename)
                End If
                System.IO.File.Create(filename).Dispose()
                ' Watching starts only after the marker exists.
                Watcher.Run()
            End If

            If cmd = 57665 Then
                ' The marker path is rebuilt from the current process ID and matches the name
                ' created under command 1684.
                Dim id As Integer = Process.GetCurrentProcess().Id

                Dim dirpath As String
                dirpath = "C:\Temp\Edgecam\Instances"

                Dim filename As String
                filename = dirpath & "\instance" & id.ToString & ".txt"

                System.IO.File.Delete(filename)
            End If
        End If
        Return True
    End Function
End Class

Imports System.IO
Imports System.Threading
Imports System.Security.Permissions

Public Class Watcher
    ''' <summary>
    ''' One shared watcher instance, so every call to Run configures the same object.
    ''' </summary>
    Public Shared watcher As New System.IO.FileSystemWatcher

    ''' <summary>
    ''' The MDM folder must exist before Path is assigned, because the FileSystemWatcher.Path setter
    ''' rejects a directory that does not exist.
    ''' </summary>
    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
    Public Shared Sub Run()
        'Create watched folder if it doesn't exist
        Dim dirpath1 As String
        dirpath1 = "C:\Temp"
        If Not System.IO.Directory.Exists(dirpath1) Then
            System.IO.Directory.CreateDirectory(dirpath1)
        End If
        dirpath1 = dirpath1 & "\Edgecam"
        If Not System.IO.Directory.Exists(dirpath1) Then
            System.IO.Directory.CreateDirectory(dirpath1)
        End If
        dirpath1 = dirpath1 & "\MDM"
        If Not System.IO.Directory.Exists(dirpath1) Then
            System.IO.Directory.CreateDirectory(dirpath1)
        End If

        watcher.Path = "C:\Temp\Edgecam\MDM"
        watcher.NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.LastAccess

        ' Only .txt names raise events.
        watcher.Filter = "*.txt"

        ' All three event kinds go to OnChanged, which filters on ChangeType itself; they are removed
        ' first, so a second call to Run leaves one handler for each.
        RemoveHandler watcher.Changed, AddressOf OnChanged
        RemoveHandler watcher.Created, AddressOf OnChanged
        RemoveHandler watcher.Deleted, AddressOf OnChanged
        AddHandler watcher.Changed, AddressOf OnChanged
        AddHandler watcher.Created, AddressOf OnChanged
        AddHandler watcher.Deleted, AddressOf OnChanged

        ' From here on, events arrive on thread pool threads, so OnChanged runs separately from
        ' Edgecam's own thread.
        watcher.EnableRaisingEvents = True

    End Sub

    Private Shared Sub OnChanged(ByVal source As Object, ByVal e As FileSystemEventArgs)
        '*** Define what to do when the Watcher sees a file being created
        If e.ChangeType = IO.WatcherChangeTypes.Created Then

            ' For C:\Temp\Edgecam\MDM\open1234.txt, stripping ".txt" and the folder-and-prefix
            ' text leaves "1234", which Integer.TryParse turns into 1234; other .txt names are
            ' passed over.
            Dim processID As String = e.FullPath
            processID = Replace(processID, ".txt", "")
            processID = Replace(processID, "C:\Temp\Edgecam\MDM" & Path.DirectorySeparatorChar & "open", "")
            ' Requests addressed to other process IDs are ignored, so several instances can share
            ' one folder.
            Dim requestID As Integer
            If Integer.TryParse(processID, requestID) AndAlso requestID = instanceID Then

                Dim temppath As String = System.IO.Path.ChangeExtension(e.FullPath, "temp")

                Dim fileread = False

                ' The copy, replacing one left from an earlier run, is retried every 500 ms until it
                ' succeeds, for example while the writer still holds the file, or until the request is
                ' gone; the request is then read from the copy rather than the original.
                Do
                    Try
                        System.IO.File.Copy(e.FullPath, temppath, True)
                        fileread = True
                    Catch ex As Exception
                        If Not File.Exists(e.FullPath) Then Exit Sub
                        Thread.Sleep(500)
                        fileread = False
                    End Try
                Loop While fileread = False

                ' Only the first line is read, and it is expected as ID|path.
                Dim sr As StreamReader = New StreamReader(temppath)
                Dim fileString = sr.ReadLine()
                sr.Close()
                File.Delete(temppath)
                ' A request that is empty or lacks the "|" is left in place unread.
                If fileString Is Nothing OrElse fileString.IndexOf("|") < 0 Then Exit Sub
                ' For "7|D:\Jobs\part.igs", fileID becomes 7 and fileString becomes
                ' "D:\Jobs\part.igs".
                fileID = fileString.Substring(0, fileString.IndexOf("|"))
                fileString = fileString.Substring(fileString.IndexOf("|") + 1)

                ' Continuing that example, ppffile is "D:\Jobs\part.ppf" beside the source, and
                ' filetype is the text after the last dot, "igs".
                Dim ppffile As String = System.IO.Path.ChangeExtension(fileString, "ppf")
                Dim filetype As String = fileString.Substring(fileString.LastIndexOf(".") + 1)

                ' Response and ErrorLevel are changed for the automated sequence and set back to 0
                ' and 1 after the last command.
                pci.Response(1)
                pci.ErrorLevel(0)

                ' This is the same command (9,0) with modifier 339 set to yes that OpenFilePCI
                ' runs before opening a file.
                Dim myCmd As Long = pci.InitCommand(9, 0)
                pci.ClearMods(myCmd)
                pci.SetModifier(myCmd, 339, "<Yes>")
                Dim di As Long = pci.InitDigInfo
                Dim ret As Short = pci.ExecCommand(myCmd, di)
                pci.FreeDigInfo(di)
                pci.FreeCommand(myCmd)
                myCmd = 0

                ' Extensions are compared case-insensitively; step, stp, sldprt, prt and pmod all
                ' share command (3,5). Any other type leaves myCmd at 0, so nothing is imported or
                ' saved.
                If String.Compare(filetype, "ppf", True) = 0 Then
                    myCmd = pci.InitCommand(3, 3)
                End If
                If String.Compare(filetype, "iges", True) = 0 Or String.Compare(filetype, "igs", True) = 0 Then
                    myCmd = pci.InitCommand(3, 14)
                End If
                If String.Compare(filetype, "dxf", True) = 0 Then
                    myCmd = pci.InitCommand(3, 24)
                End If
                If String.Compare(filetype, "step", True) = 0 Or String.Compare(filetype, "stp", True) = 0 Then
                    myCmd = pci.InitCommand(3, 5)
                End If
                If String.Compare(filetype, "sldprt", True) = 0 Or String.Compare(filetype, "prt", True) = 0 Then
                    myCmd = pci.InitCommand(3, 5)
                End If
                If String.Compare(filetype, "pmod", True) = 0 Then
                    myCmd = pci.InitCommand(3, 5)
                End If

                If myCmd <> 0 Then
                    pci.ClearMods(myCmd)
                    ' Modifier 14 carries the input path here and the output path in the later
                    ' command.
                    pci.SetModifier(myCmd, 14, fileString)

                    ' Only IGES imports receive these four extra modifiers, with 137 given the text
                    ' "0.002".
                    If String.Compare(filetype, "iges", True) = 0 Or String.Compare(filetype, "igs", True) = 0 Then
                        pci.SetModifier(myCmd, 121, "<No>")
                        pci.SetModifier(myCmd, 135, "<Yes>")
                        pci.SetModifier(myCmd, 136, "<Yes>")
                        pci.SetModifier(myCmd, 137, "0.002")
                    End If

                    di = pci.InitDigInfo
                    ret = pci.ExecCommand(myCmd, di)
                    pci.FreeDigInfo(di)
                    pci.FreeCommand(myCmd)

                    ' A ppf input is loaded as is, while every other type is followed by command
                    ' (19,3) with modifier 14 set to ppffile.
                    If String.Compare(filetype, "ppf", True) <> 0 Then
                        myCmd = pci.InitCommand(19, 3)
                        pci.SetModifier(myCmd, 14, ppffile)
                        ret = pci.ExecCommand(myCmd, -1)
                        pci.FreeCommand(myCmd)
                    End If
                End If

                pci.Response(0)
                pci.ErrorLevel(1)

                ' Deleting the handled request raises a Deleted event, which OnChanged passes
                ' over.
                File.Delete(e.FullPath)

            End If
        End If
        If e.ChangeType = IO.WatcherChangeTypes.Deleted Then
        End If
    End Sub

End Class

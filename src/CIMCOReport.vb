''' <summary>
''' Reports which instance saved the MDM file named by the last request, so that MDM can match the
''' two.
''' </summary>
Public Class CIMCOReport

    ''' <summary>
    ''' Writes C:\Temp\Edgecam\Reports\report&lt;fileID&gt;.txt, replacing an earlier one, holding the
    ''' one line fileID|instanceID.
    ''' </summary>
    Public Sub GenerateTextReport()
        Dim dirpath As String
        ' C:\Temp\Edgecam\Reports is built one level at a time, as CheckEvents builds Instances;
        ' it is not the MDM folder, where a .txt would raise Watcher.
        dirpath = "C:\Temp"
        If Not System.IO.Directory.Exists(dirpath) Then
            System.IO.Directory.CreateDirectory(dirpath)
        End If
        dirpath = dirpath & "\Edgecam"
        If Not System.IO.Directory.Exists(dirpath) Then
            System.IO.Directory.CreateDirectory(dirpath)
        End If
        dirpath = dirpath & "\Reports"
        If Not System.IO.Directory.Exists(dirpath) Then
            System.IO.Directory.CreateDirectory(dirpath)
        End If

        Dim filename As String
        filename = dirpath & "\report" & fileID.ToString & ".txt"

        System.IO.File.WriteAllText(filename, fileID.ToString & "|" & instanceID.ToString & vbCrLf)
    End Sub

End Class

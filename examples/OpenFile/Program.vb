''' <summary>
''' A caller of EC_Functions, as another add-in of the host would be: opens the job file given as
''' the argument through PCI and then through PDI.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim functions As New EC_Functions
        functions.OpenFilePCI(args(0))
        functions.OpenFilePDI(args(0))
    End Sub
End Module

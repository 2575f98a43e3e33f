Module Globals
    Public pci As Edgecam.PCI
    ''' <summary>
    ''' Creates the shared PCI COM object from its ProgID when the module is first accessed, for
    ''' use in every file.
    ''' </summary>
    Sub New()
        pci = CreateObject("Edgecam.PCI")
    End Sub
    Public instanceID As Integer
    Public fileID As Integer
End Module

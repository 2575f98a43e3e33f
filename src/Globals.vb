Imports System.Runtime.InteropServices
Module Globals
    Public pci As Edgecam.PCI
    ''' <summary>
    ''' Creates the shared PCI COM object from its class ID when the module is first accessed, for
    ''' use in every file.
    ''' </summary>
    Sub New()
        Dim myCLSID As New Guid("CAC51EB4-EB8A-4946-8C6A-2A3510B78F20")
        pci = Activator.CreateInstance(Marshal.GetTypeFromCLSID(myCLSID))
    End Sub
    Public instanceID As Integer
    Public fileID As Integer
End Module

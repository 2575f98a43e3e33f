Imports PDINet
''' <summary>
''' Both routines run command (9,0) with modifier 339 set to yes and then command (3,3) with
''' modifier 14 set to the filename; one works through PDI and the other through the shared pci
''' object.
''' </summary>
Public Class EC_Functions

    Public Sub OpenFilePDI(filename As String)
        Dim lCommand As Integer
        Dim nRetVal1 As Short
        Dim nRetVal2 As Short

        'Prompt to save existing job
        lCommand = PDI.Init_PAMS_Command_SW(0, 9, 0)
        ' Each PDI step runs only when Init_PAMS_Command_SW returns a non-zero command handle.
        If lCommand <> 0 Then
            PDI.Clear_PAMS_Mods(lCommand)
            PDI.Set_Mod_Def_Value(lCommand, 339, "Yes", True)
            nRetVal1 = PDI.Execute_PAMS_Command(lCommand)
        End If

        lCommand = PDI.Init_PAMS_Command_SW(0, 3, 3)
        If lCommand <> 0 Then
            PDI.Clear_PAMS_Mods(lCommand)
            PDI.Set_Mod_Def_Value(lCommand, 14, filename, True)
            nRetVal2 = PDI.Execute_PAMS_Command(lCommand)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same sequence as the ppf branch in Watcher.OnChanged, except that it also calls
    ''' SetPackage(1) before the open command executes.
    ''' </summary>
    Public Sub OpenFilePCI(filename As String)
        Dim myCmd As Long
        Dim ret As Short
        Dim di As Long

        'Prompt to save existing job
        myCmd = pci.InitCommand(9, 0)
        pci.ClearMods(myCmd)
        pci.SetModifier(myCmd, 339, "<Yes>")
        di = pci.InitDigInfo
        ret = pci.ExecCommand(myCmd, di)
        pci.FreeDigInfo(di)
        pci.FreeCommand(myCmd)

        myCmd = pci.InitCommand(3, 3)
        pci.ClearMods(myCmd)
        pci.SetModifier(myCmd, 14, filename)
        di = pci.InitDigInfo
        pci.SetPackage(1)
        ret = pci.ExecCommand(myCmd, di)
        pci.FreeDigInfo(di)
        pci.FreeCommand(myCmd)
    End Sub

End Class

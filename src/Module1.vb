' Sets up or removes the per-user .gif file association for the 7GIF.exe in the folder this
' program runs from, chosen by the exact command-line string. An install switch either only
' repairs the open command when .gif already maps to 7GIF, or saves the current per-user .gif
' ProgID, then writes the 7GIF ProgID with a language-specific description, an OS-dependent icon
' and the open command. The uninstall switch restores the saved ProgID or deletes the per-user
' .gif key. It then removes the 7GIF ProgID and its startup Run entry.
Imports Microsoft.Win32

Module Module1


    Sub Main()
        ' An empty command line does nothing.
        If Command() = vbNullString Then
            ' vai
        Else
            Dim sysversion As Integer
            Dim previousAssociation As String

            ' Joins major and minor version digits as text, e.g. 6.1 gives "61", so 61.
            sysversion = CInt(CStr(Environment.OSVersion.Version.Major) + CStr(Environment.OSVersion.Version.Minor))

            ' Keeps the first two digits when the join is longer, e.g. a minor of 10 with major 6
            ' gives "610", trimmed to 61.
            If Len(sysversion.ToString) > 2 Then sysversion = sysversion.ToString.Remove(2, 1)

            ' Only these four exact switches install; they differ solely in the description text
            ' written below.
            If Command() = "-7gif_install_en" Or Command() = "-7gif_install_it" Or Command() = "-7gif_install_fr" Or Command() = "-7gif_install_es" Then
                ' Reads the merged HKEY_CLASSES_ROOT view, so a 7GIF mapping from either the
                ' machine or the user hive counts as already installed.
                If My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\.gif", "", Nothing) = "7GIF" Then
                    ' Rewrites the command under HKCU only when the quoted path to this folder's
                    ' 7GIF.exe plus %1 differs.
                    If My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\7GIF\shell\open\command", "", Nothing) <> """" & My.Application.Info.DirectoryPath & "\7GIF.exe"" %1" Then
                        My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF\shell\open\command", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", """" & My.Application.Info.DirectoryPath & "\7GIF.exe"" %1", RegistryValueKind.String)
                    End If
                Else
                    ' The existing per-user default must be saved before it is overwritten two
                    ' statements below, or uninstall could not restore it.
                    If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\.gif", "", Nothing) <> Nothing Then
                        My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\.gif", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("PreviousAssociation", CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\.gif", "", Nothing)))
                    End If

                    My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\.gif", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", "7GIF", RegistryValueKind.String)
                    ' An empty value named 7GIF lists the ProgID among the Open With choices.
                    My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\.gif\OpenWithProgids", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("7GIF", "", RegistryValueKind.String)
                    If Command() = "-7gif_install_en" Then My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", "GIF image", RegistryValueKind.String)
                    If Command() = "-7gif_install_it" Then My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", "Immagine GIF", RegistryValueKind.String)
                    If Command() = "-7gif_install_fr" Then My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", "Image GIF", RegistryValueKind.String)
                    If Command() = "-7gif_install_es" Then My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", "Imagen GIF", RegistryValueKind.String)
                    My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("AppUserModelID", "7GIF", RegistryValueKind.String)
                    My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("CurVer", "7GIF", RegistryValueKind.String)

                    ' Only 50, 51 and values of 60 or more pick an icon; any other value leaves
                    ' DefaultIcon unwritten.
                    If sysversion = 50 Then My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF\DefaultIcon", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", "%programfiles%\Internet Explorer\iexplore.exe,9", RegistryValueKind.String)    ' Windows 2000
                    If sysversion = 51 Then My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF\DefaultIcon", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", "shimgvw.dll,2", RegistryValueKind.String)     ' WindowsXP
                    If sysversion >= 60 Then My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF\DefaultIcon", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", "%SystemRoot%\System32\imageres.dll,-71", RegistryValueKind.String)   ' Vista, 7, 8

                    ' Quoting the path keeps folders with spaces intact, and %1 receives the
                    ' opened file.
                    My.Computer.Registry.CurrentUser.CreateSubKey("Software\Classes\7GIF\shell\open\command", RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("", """" & My.Application.Info.DirectoryPath & "\7GIF.exe"" %1", RegistryValueKind.String)
                End If
            End If

            If Command() = "-7gif_uninstall" Then
                ' If nothing was saved, previousAssociation stays Nothing, which the VB string
                ' comparison below treats as empty.
                If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\.gif", "PreviousAssociation", Nothing) <> Nothing Then
                    previousAssociation = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\.gif", "PreviousAssociation", Nothing))
                End If

                ' With a saved ProgID, .gif is pointed back to it and only the 7GIF traces are
                ' removed; otherwise the whole per-user .gif key goes.
                If previousAssociation <> vbNullString Then
                    My.Computer.Registry.CurrentUser.OpenSubKey("Software\Classes\.gif", True).SetValue("", previousAssociation, RegistryValueKind.String)
                    ' The False argument makes a missing value no error.
                    My.Computer.Registry.CurrentUser.OpenSubKey("Software\Classes\.gif", True).DeleteValue("PreviousAssociation", False)
                    My.Computer.Registry.CurrentUser.OpenSubKey("Software\Classes\.gif\OpenWithProgids", True).DeleteValue("7GIF", False)
                Else
                    My.Computer.Registry.CurrentUser.DeleteSubKeyTree("Software\Classes\.gif", False)
                End If

                ' Deleting the ProgID tree removes the description, icon and open command
                ' together.
                My.Computer.Registry.CurrentUser.DeleteSubKeyTree("Software\Classes\7GIF", False)

                ' Also drops any 7GIF startup entry from the per-user Run key.
                If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Run", "7GIF", Nothing) <> Nothing Then
                    My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True).DeleteValue("7GIF", False)
                End If

            End If
        End If
    End Sub

End Module

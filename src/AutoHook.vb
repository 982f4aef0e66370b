' Registers or removes a hook entry in the per-user registry settings of several host
' applications, driven by an autohook.inf file in the program's folder. Main reads the inf once:
' its first line names the hook key, its second gives a description, and each later line is
' App|Folder|Versions|RelativeFile. For each line whose file exists, the upper-cased first field
' picks one of four ways of finding Applications keys under HKEY_CURRENT_USER\Software, and each
' Applications key found gets a hook subkey holding four fixed values. The first command-line
' argument picks the mode: none or /a writes, /r deletes. In the first layout the inf folder is
' also added to or removed from each profile's TRUSTEDPATHS.
Imports Microsoft.Win32
Imports System.IO
Imports System.Text


Module AutoHook
    ''' <summary>
    ''' Registry and file errors are not caught here, so any exception, such as a key that exists
    ''' but cannot be opened for writing, ends the run partway through with earlier changes already
    ''' made.
    ''' </summary>
    Sub Main()
        Dim infDir, infFileName, hookDesc, hookKeyName, hookAppName, hookFileName, hookFolder, hookAppPath, hookKeyValue As String
        Dim subkeyName, applicationKeyPath, hookapp, versionName As String
        Dim tokens, infText, versionNames, versionTokens, nameTokens As List(Of String)
        Dim subValueNames As List(Of String)
        Dim rootApp, appPlatform, hookKey, appKey, valueKey, subAppKey, applicationsKey As RegistryKey
        Dim appValueNames, appSubValueNames, valueNames As List(Of String)
        Dim versionNum As Single
        Dim profileName, tpValue As String
        Dim versionPrefix As String
        ' Counts hook keys written in add mode across all four layouts; removals are not counted,
        ' and the total is only shown when no argument was given.
        Dim infoCounter As Integer
        ' Stays empty when no argument is passed, which selects add mode and the closing message
        ' box; any argument other than /a or /r neither writes nor deletes hook keys.
        Dim command_line_arg As String = ""
        ' Name of the subkey under which the hook key is created in every layout handled below.
        Dim USER_APPLICATIONS As String = "Applications"


        infoCounter = 0
        ' Only the first argument is looked at; later arguments are ignored.
        If My.Application.CommandLineArgs.Count > 0 Then
            command_line_arg = My.Application.CommandLineArgs(0)
        End If

        infDir = My.Application.Info.DirectoryPath
        ' Under a debugger the inf and the hook files are read from a fixed folder instead of the
        ' executable's folder, so infDir also changes what is written to LOADER and TRUSTEDPATHS.
        If Debugger.IsAttached Then
            infDir = "E:\MapWorks7"
        End If
        infFileName = infDir + "\" + "autohook.inf"

        ' Without the inf file nothing in the registry is touched, and in silent-argument-free
        ' runs the message still appears, reporting zero.
        If File.Exists(infFileName) Then
            infText = New List(Of String)

            Using infData As New StreamReader(infFileName, System.Text.Encoding.Default)

                ' The first two lines are taken as-is, without trimming, so surrounding spaces
                ' become part of the registry key name and the description.
                hookKeyName = infData.ReadLine()

                hookDesc = infData.ReadLine()

                ' Peek returns -1 at end of stream, so every remaining line is collected, each
                ' trimmed at both ends.
                While infData.Peek() >= 0
                    infText.Add(infData.ReadLine().Trim())
                End While

                infData.Close()
            End Using

            For Each hookLine As String In infText

                ' Fields are split on the pipe character with no trimming of each field, so spaces
                ' around a pipe stay in the app name, folder, version list or file path.
                tokens = New List(Of String)(hookLine.Split("|"c))
                ' A blank line, or one with fewer than four fields, is skipped.
                If tokens.Count < 4 Then Continue For
                ' The third field is a comma-separated list of version names; the first and third
                ' layouts use them as exact subkey names, the second treats each as a prefix after
                ' removing asterisks.
                versionTokens = New List(Of String)(tokens(2).Split(","c))
                hookAppName = tokens(0)
                hookFolder = tokens(1)
                hookAppPath = tokens(3)
                ' The fourth field is relative to infDir; the resulting absolute path is what gets
                ' written as LOADER, e.g. infDir C:\Tools and field bin\hook.dll give
                ' C:\Tools\bin\hook.dll.
                hookFileName = infDir + "\" + hookAppPath

                ' A line whose hook file is absent is skipped entirely, in both add and remove
                ' modes.
                If File.Exists(hookFileName) Then
                    ' Upper-casing makes the layout choice case-insensitive, while the original
                    ' spelling of the first field is still used as the subkey name under Software.
                    Select Case hookAppName.ToUpper
                        Case "AUTODESK"
                            ' Opened read-only; every write below reopens the needed key with the
                            ' writable flag.
                            appKey = Registry.CurrentUser.OpenSubKey("Software\")
                            rootApp = appKey.OpenSubKey(hookAppName)
                            If Not (rootApp Is Nothing) Then
                                ' First layout: Software\App\Folder\Version\<subkey containing a
                                ' colon>\Applications\HookKey, with each version token matched as
                                ' an exact subkey name.
                                appPlatform = rootApp.OpenSubKey(hookFolder)
                                If Not (appPlatform Is Nothing) Then
                                    For Each hookAppVersion In versionTokens
                                        subAppKey = appPlatform.OpenSubKey(hookAppVersion)
                                        If Not (subAppKey Is Nothing) Then
                                            For Each subkeyname In subAppKey.GetSubKeyNames()
                                                ' Only subkeys whose names contain a colon are
                                                ' treated as places to register; others under the
                                                ' version key are passed over.
                                                If subkeyname.Contains(":") Then
                                                    applicationsKey = Nothing
                                                    ' Opened read-only, so its Applications key from the
                                                    ' next lines is read-only too.
                                                    valueKey = subAppKey.OpenSubKey(subkeyname)
                                                    subValueNames = New List(Of String)(valueKey.GetSubKeyNames())
                                                    If subValueNames.Contains(USER_APPLICATIONS) Then
                                                        applicationsKey = valueKey.OpenSubKey(USER_APPLICATIONS)
                                                    Else
                                                        ' A missing Applications subkey is created only when
                                                        ' this key already has more than one subkey.
                                                        ' Otherwise applicationsKey stays Nothing and the key is
                                                        ' left alone.
                                                        If subValueNames.Count > 1 Then
                                                            ' Creation goes through a writable reopen of the
                                                            ' same subkey because valueKey was opened read-only.
                                                            applicationsKey = subAppKey.OpenSubKey(subkeyname, True).CreateSubKey(USER_APPLICATIONS)
                                                        End If
                                                    End If


                                                    If Not applicationsKey Is Nothing Then
                                                        ' The hook key itself is opened writable even though
                                                        ' its parent handle may be read-only, so existing
                                                        ' values can be deleted and replaced.
                                                        hookKey = applicationsKey.OpenSubKey(hookKeyName, True)
                                                        If command_line_arg = "" Or command_line_arg = "/a" Then
                                                            If (hookKey Is Nothing) Then
                                                                ' Applications is reopened writable because the
                                                                ' handle from the read-only path above cannot create
                                                                ' subkeys.
                                                                applicationsKey = valueKey.OpenSubKey(USER_APPLICATIONS, True)
                                                                hookKey = applicationsKey.CreateSubKey(hookKeyName)
                                                            Else
                                                                ' Every existing value is removed first so a re-run
                                                                ' leaves exactly the four values written below and
                                                                ' nothing from an earlier registration.
                                                                For Each hookKeyValue In hookKey.GetValueNames()
                                                                    hookKey.DeleteValue(hookKeyValue)
                                                                Next
                                                            End If
                                                            ' The same four values, with LOADCTRLS 2 and MANAGED
                                                            ' 1, are written in every layout; only DESCRIPTION
                                                            ' and LOADER come from the inf.
                                                            hookKey.SetValue("DESCRIPTION", hookDesc, RegistryValueKind.String)
                                                            hookKey.SetValue("LOADER", hookFileName, RegistryValueKind.String)
                                                            hookKey.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
                                                            hookKey.SetValue("MANAGED", 1, RegistryValueKind.DWord)
                                                            infoCounter += 1
                                                        Else
                                                            If command_line_arg = "/r" Then
                                                                If Not hookKey Is Nothing Then
                                                                    applicationsKey = valueKey.OpenSubKey(USER_APPLICATIONS, True)
                                                                    ' DeleteSubKeyTree removes the hook key and
                                                                    ' everything beneath it; the existence check matters
                                                                    ' because this overload throws when the subkey is
                                                                    ' missing.
                                                                    applicationsKey.DeleteSubKeyTree(hookKeyName)
                                                                End If
                                                            End If
                                                        End If

                                                        ' The first character of the version token is
                                                        ' dropped and Val reads the leading number, e.g. a
                                                        ' token A20.0 gives 20 and passes the test below,
                                                        ' while A18.1 gives 18.1 and skips the profile step;
                                                        ' this runs in every mode.
                                                        versionNum = Val(hookAppVersion.Substring(1))
                                                        If versionNum >= 19.1 Then
                                                            Dim profileskey As RegistryKey = valueKey.OpenSubKey("Profiles")
                                                            ' A missing Profiles key moves on to the next colon
                                                            ' subkey, not the next version.
                                                            If profileskey Is Nothing Then Continue For
                                                            For Each profileName In profileskey.GetSubKeyNames()
                                                                Dim Profilekey = profileskey.OpenSubKey(profileName)
                                                                ' Variables is opened writable; profiles without it,
                                                                ' or without a TRUSTEDPATHS value, are left
                                                                ' unchanged.
                                                                Dim ProfileVariableKey = Profilekey.OpenSubKey("Variables", True)
                                                                If Not ProfileVariableKey Is Nothing Then
                                                                    Dim Profilevaluenames As New List(Of String)(ProfileVariableKey.GetValueNames())
                                                                    If Profilevaluenames.Contains("TRUSTEDPATHS") Then
                                                                        Dim tpValue_old As String = ProfileVariableKey.GetValue("TRUSTEDPATHS")
                                                                        If command_line_arg = "" Or command_line_arg = "/a" Then
                                                                            ' The presence test is a case-insensitive substring
                                                                            ' match, so a longer path that contains infDir also
                                                                            ' counts as present and nothing is appended.
                                                                            If Not tpValue_old.ToUpper.Contains(infDir.ToUpper) Then
                                                                                ' A value of just a semicolon is replaced by infDir
                                                                                ' alone; any other value gets infDir appended after
                                                                                ' a semicolon, e.g. C:\a becomes C:\a;D:\hook.
                                                                                If tpValue_old = ";" Then
                                                                                    'do not add semicolon because already exist
                                                                                    'probably just the earlist version
                                                                                    'for Autodesk install: ex. 16.0
                                                                                    ProfileVariableKey.SetValue("TRUSTEDPATHS", infDir)
                                                                                Else
                                                                                    ProfileVariableKey.SetValue("TRUSTEDPATHS", tpValue_old + ";" + infDir)
                                                                                End If
                                                                            End If
                                                                        Else
                                                                            If command_line_arg = "/r" Then
                                                                                ' Removal rebuilds the list from its
                                                                                ' semicolon-separated entries, keeping each entry
                                                                                ' that does not equal infDir ignoring case, e.g.
                                                                                ' C:\a;D:\hook;E:\b with infDir D:\hook becomes
                                                                                ' C:\a;E:\b.
                                                                                If tpValue_old.ToUpper.Contains(infDir.ToUpper) Then
                                                                                    tpValue = ""
                                                                                    Dim tps() As String = tpValue_old.Split(";")
                                                                                    For Each tp_entry In tps
                                                                                        If tp_entry.ToUpper <> infDir.ToUpper() Then
                                                                                            ' A separator is added only once something has been
                                                                                            ' kept, so the rebuilt value has no leading
                                                                                            ' semicolon.
                                                                                            tpValue &= IIf(tpValue.Length > 0, ";", "")
                                                                                            tpValue += tp_entry
                                                                                        End If
                                                                                    Next
                                                                                    ' Written back even if nothing was dropped, which
                                                                                    ' happens when infDir matched only as part of a
                                                                                    ' longer entry.
                                                                                    ProfileVariableKey.SetValue("TRUSTEDPATHS", tpValue)
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next
                                                        End If

                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        ' Second layout: Software\App\Folder\<version subkey>\<any
                        ' subkey>\Applications\HookKey, where version subkeys are chosen by prefix
                        ' and no colon filter or trusted-path step applies.
                        Case "BRICSYS"
                            appKey = Registry.CurrentUser.OpenSubKey("Software\")
                            rootApp = appKey.OpenSubKey(hookAppName)
                            If Not rootApp Is Nothing Then
                                appPlatform = rootApp.OpenSubKey(hookFolder)
                                If Not appPlatform Is Nothing Then
                                    For Each hookAppVersion In versionTokens
                                        versionNames = New List(Of String)
                                        ' Asterisks are removed and the rest is used as a prefix,
                                        ' e.g. token 12* matches subkeys 12.1 and 12.5; a token
                                        ' without an asterisk still matches by prefix.
                                        versionPrefix = hookAppVersion.Replace("*", "")

                                        ' The subkey list of the folder key is read again for each
                                        ' version token.
                                        appValueNames = New List(Of String)(appPlatform.GetSubKeyNames())
                                        For Each appValueName In appValueNames
                                            If appValueName.StartsWith(versionPrefix) Then
                                                versionNames.Add(appValueName)
                                            End If
                                        Next

                                        For Each versionName In versionNames
                                            subAppKey = appPlatform.OpenSubKey(versionName)
                                            If Not subAppKey Is Nothing Then
                                                For Each subkeyname In subAppKey.GetSubKeyNames()
                                                    applicationsKey = Nothing
                                                    valueKey = subAppKey.OpenSubKey(subkeyname)
                                                    subValueNames = New List(Of String)(valueKey.GetSubKeyNames())
                                                    If subValueNames.Contains(USER_APPLICATIONS) Then
                                                        applicationsKey = valueKey.OpenSubKey(USER_APPLICATIONS)
                                                    Else
                                                        ' Unlike the first layout, a missing Applications
                                                        ' key is always created here, regardless of how many
                                                        ' subkeys exist.
                                                        applicationsKey = subAppKey.OpenSubKey(subkeyname, True).CreateSubKey(USER_APPLICATIONS)
                                                    End If

                                                    If Not applicationsKey Is Nothing Then
                                                        hookKey = applicationsKey.OpenSubKey(hookKeyName, True)
                                                        If command_line_arg = "" Or command_line_arg = "/a" Then
                                                            If (hookKey Is Nothing) Then
                                                                ' Reopened writable for the same reason as in the
                                                                ' first layout.
                                                                applicationsKey = valueKey.OpenSubKey(USER_APPLICATIONS, True)
                                                                hookKey = applicationsKey.CreateSubKey(hookKeyName)
                                                            Else
                                                                For Each hookKeyValue In hookKey.GetValueNames()
                                                                    hookKey.DeleteValue(hookKeyValue)
                                                                Next
                                                            End If
                                                            hookKey.SetValue("DESCRIPTION", hookDesc, RegistryValueKind.String)
                                                            hookKey.SetValue("LOADER", hookFileName, RegistryValueKind.String)
                                                            hookKey.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
                                                            hookKey.SetValue("MANAGED", 1, RegistryValueKind.DWord)
                                                            infoCounter += 1
                                                        Else
                                                            If command_line_arg = "/r" Then
                                                                If Not hookKey Is Nothing Then
                                                                    applicationsKey = valueKey.OpenSubKey(USER_APPLICATIONS, True)
                                                                    ' The hook key tree is deleted only when it was
                                                                    ' found above.
                                                                    applicationsKey.DeleteSubKeyTree(hookKeyName)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Next
                                    Next
                                End If
                            End If
                        ' Third layout: the same path shape as the first, with exact version
                        ' names, but without the colon filter, the subkey-count condition or the
                        ' trusted-path step.
                        Case "ZWSOFT"
                            appKey = Registry.CurrentUser.OpenSubKey("Software\")
                            rootApp = appKey.OpenSubKey(hookAppName)
                            If Not rootApp Is Nothing Then
                                appPlatform = rootApp.OpenSubKey(hookFolder)

                                If Not appPlatform Is Nothing Then
                                    For Each hookAppVersion In versionTokens
                                        subAppKey = appPlatform.OpenSubKey(hookAppVersion)
                                        If Not subAppKey Is Nothing Then
                                            For Each subkeyname In subAppKey.GetSubKeyNames()
                                                applicationsKey = Nothing
                                                valueKey = subAppKey.OpenSubKey(subkeyname)
                                                subValueNames = New List(Of String)(valueKey.GetSubKeyNames())
                                                If subValueNames.Contains(USER_APPLICATIONS) Then
                                                    applicationsKey = valueKey.OpenSubKey(USER_APPLICATIONS)
                                                Else
                                                    ' A missing Applications key is always created
                                                    ' through a writable reopen of the subkey.
                                                    applicationsKey = subAppKey.OpenSubKey(subkeyname, True).CreateSubKey(USER_APPLICATIONS)
                                                End If

                                                If Not applicationsKey Is Nothing Then
                                                    hookKey = applicationsKey.OpenSubKey(hookKeyName, True)
                                                    If command_line_arg = "" Or command_line_arg = "/a" Then
                                                        If (hookKey Is Nothing) Then
                                                            ' Reopened writable because the handle from the
                                                            ' read-only path cannot create subkeys.
                                                            applicationsKey = valueKey.OpenSubKey(USER_APPLICATIONS, True)
                                                            hookKey = applicationsKey.CreateSubKey(hookKeyName)
                                                        Else
                                                            For Each hookKeyValue In hookKey.GetValueNames()
                                                                hookKey.DeleteValue(hookKeyValue)
                                                            Next
                                                        End If
                                                        hookKey.SetValue("DESCRIPTION", hookDesc, RegistryValueKind.String)
                                                        hookKey.SetValue("LOADER", hookFileName, RegistryValueKind.String)
                                                        hookKey.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
                                                        hookKey.SetValue("MANAGED", 1, RegistryValueKind.DWord)
                                                        infoCounter += 1
                                                    Else
                                                        If command_line_arg = "/r" Then
                                                            If Not hookKey Is Nothing Then
                                                                applicationsKey = valueKey.OpenSubKey(USER_APPLICATIONS, True)
                                                                ' The hook key tree is deleted only when it was
                                                                ' found above.
                                                                applicationsKey.DeleteSubKeyTree(hookKeyName)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Case Else
                            ' Any other first field: subkeys of Software\App are matched by name,
                            ' and Applications sits directly under each matched subkey.
                            appKey = Registry.CurrentUser.OpenSubKey("Software\")
                            rootApp = appKey.OpenSubKey(hookAppName)
                            If Not rootApp Is Nothing Then
                                ' The second field, minus asterisks, is a prefix for subkey names
                                ' directly under Software\App.
                                hookapp = hookFolder.Replace("*", "")
                                appSubValueNames = New List(Of String)(rootApp.GetSubKeyNames())

                                For Each appSubValueName In appSubValueNames
                                    If appSubValueName.StartsWith(hookapp) Then
                                        ' The subkey name is split on spaces and its second word
                                        ' must start with the version prefix, e.g. folder Tool*,
                                        ' versions 3* and key Tool 3.2 give words Tool and 3.2,
                                        ' and 3.2 starts with 3, so it matches; a one-word name is
                                        ' skipped.
                                        nameTokens = New List(Of String)(appSubValueName.Split(" "c))
                                        ' The whole third field is used here with asterisks
                                        ' removed, not the comma-split version list used by the
                                        ' other layouts.
                                        versionPrefix = tokens(2).Replace("*", "")
                                        If nameTokens.Count > 1 AndAlso nameTokens(1).StartsWith(versionPrefix) Then
                                            appPlatform = rootApp.OpenSubKey(appSubValueName)
                                            valueNames = New List(Of String)(appPlatform.GetSubKeyNames())
                                            If Not valueNames.Contains(USER_APPLICATIONS) Then
                                                ' Reopened writable because the handle used for
                                                ' listing was read-only.
                                                appPlatform = rootApp.OpenSubKey(appSubValueName, True)
                                                appPlatform.CreateSubKey(USER_APPLICATIONS)
                                            End If

                                            'resets the appplatform to user_applications subkey
                                            applicationKeyPath = appSubValueName + "\" + USER_APPLICATIONS
                                            ' Opening by the combined relative path yields a
                                            ' writable handle to Applications in one call.
                                            subAppKey = rootApp.OpenSubKey(applicationKeyPath, True)

                                            If subAppKey Is Nothing Then
                                                ' If Applications still cannot be opened, it is
                                                ' created directly under Software\App rather than
                                                ' under the matched subkey.
                                                subAppKey = rootApp.CreateSubKey(USER_APPLICATIONS)
                                            End If

                                            hookKey = subAppKey.OpenSubKey(hookKeyName, True)
                                            If command_line_arg = "" Or command_line_arg = "/a" Then
                                                If (hookKey Is Nothing) Then
                                                    ' Here the writable handle from above is used
                                                    ' directly, so no reopen is needed before creating
                                                    ' the hook key.
                                                    hookKey = subAppKey.CreateSubKey(hookKeyName)
                                                Else
                                                    For Each hookKeyValue In hookKey.GetValueNames()
                                                        hookKey.DeleteValue(hookKeyValue)
                                                    Next
                                                End If
                                                hookKey.SetValue("DESCRIPTION", hookDesc, RegistryValueKind.String)
                                                hookKey.SetValue("LOADER", hookFileName, RegistryValueKind.String)
                                                hookKey.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
                                                hookKey.SetValue("MANAGED", 1, RegistryValueKind.DWord)
                                                infoCounter += 1
                                            Else
                                                If command_line_arg = "/r" Then
                                                    If Not hookKey Is Nothing Then
                                                        ' Deletes the hook key tree only when it was found,
                                                        ' since this overload throws for a missing subkey.
                                                        subAppKey.DeleteSubKeyTree(hookKeyName)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                    End Select
                End If
            Next

        End If

        ' Only a run with no argument shows the total; runs with /a or /r finish silently.
        If command_line_arg = "" Then MsgBox("Total of (" + infoCounter.ToString() + ") Application Hooks Created/Updated.", vbInformation + vbOKOnly, "AlreMex AutoHook")

    End Sub
End Module

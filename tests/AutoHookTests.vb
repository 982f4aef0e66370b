' Each test runs the built autohook.exe under Mono, as a user does, from a folder of its own that holds
' autohook.exe, autohook.inf and bin/loader.dll, against keys that it makes under HKCU\Software and
' removes afterwards. Mono's registry gives subkey names back in lower case, so prefixes are lower case.
Public Class AutoHookTests
    Implements IDisposable

    Private Const HookName As String = "TestHook"
    ''' <summary>
    ''' Each instance gets its own temp folder named by a GUID, so tests never share autohook.exe,
    ''' the inf or the loader. The tests expect this folder path as the base of LOADER and as the
    ''' entry added to TRUSTEDPATHS.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "autohook-" & Guid.NewGuid().ToString("N"))
    ' A product folder, or a vendor name, of the test's own.
    Private ReadOnly own As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Vendor keys that did not exist before this test ran. Dispose deletes these whole trees,
    ''' while vendor keys that were already there lose only the test's own subkey.
    ''' </summary>
    Private ReadOnly madeVendors As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(folder, "bin"))
        ' The tool must sit beside the test assembly in the build output.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "autohook.exe"), Path.Combine(folder, "autohook.exe"))
        ' An empty file is enough. The last test shows that a loader file named in the inf but
        ' absent stops /a from writing, so the tests need only the file to exist.
        File.WriteAllText(Path.Combine(folder, "bin", "loader.dll"), "")
        For Each vendor In {"Autodesk", "Bricsys", "ZwSoft"}
            ' This is checked before any test writes keys. Make creates missing parents through
            ' CreateSubKey, so without this record a vendor key made only by a test would be left
            ' behind.
            If Not Exists(vendor) Then madeVendors.Add(vendor)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' throwOnMissingSubKey False lets keys that a test never made, or that an earlier deletion
        ' already took with a whole vendor tree, be skipped.
        For Each key In madeVendors.Concat({"Autodesk\" & own, "Bricsys\" & own, "ZwSoft\" & own, own})
            Registry.CurrentUser.DeleteSubKeyTree("Software\" & key, False)
        Next
        Directory.Delete(folder, True)
    End Sub

    ' Makes HKCU\Software\path, with a string value for each "name=value".
    Private Sub Make(path As String, ParamArray values As String())
        Using key = Registry.CurrentUser.CreateSubKey("Software\" & path)
            For Each pair In values
                ' Each pair is split at "=" into a name and a value, and both are stored as
                ' strings, so seeded TRUSTEDPATHS and LOADER values read back as String.
                key.SetValue(pair.Split("="c)(0), pair.Split("="c)(1))
            Next
        End Using
    End Sub

    ' An Autodesk release key as an install leaves it: Applications, and one profile whose Variables
    ' hold TRUSTEDPATHS when a value is given.
    Private Function Release(path As String, Optional trusted As String = Nothing) As String
        ' For example, "R24.0\acad-1:409" gives Autodesk\<own>\R24.0\acad-1:409, which is the path
        ' that AssertHook, HasHook and Trusted take.
        Dim key = "Autodesk\" & own & "\" & path
        Make(key & "\Applications")
        ' An empty array leaves Variables with no values, so Trusted then returns Nothing.
        Make(key & "\Profiles\p\Variables", If(trusted Is Nothing, {}, {"TRUSTEDPATHS=" & trusted}))
        Return key
    End Function

    Private Function Exists(path As String) As Boolean
        Using key = Registry.CurrentUser.OpenSubKey("Software\" & path)
            ' OpenSubKey returns Nothing for a missing key, so this checks presence without
            ' creating anything.
            Return key IsNot Nothing
        End Using
    End Function

    Private Function Trusted(release As String) As Object
        Using key = Registry.CurrentUser.OpenSubKey("Software\" & release & "\Profiles\p\Variables")
            ' Returns Nothing when TRUSTEDPATHS is absent. The Profiles\p\Variables key itself
            ' must exist, so call this only on keys that were built with that profile.
            Return key.GetValue("TRUSTEDPATHS")
        End Using
    End Function

    Private Function HasHook(path As String) As Boolean
        ' Checks only that the loader key exists; AssertHook checks its values.
        Return Exists(path & "\Applications\" & HookName)
    End Function

    ' The loader key under path\Applications holds exactly the four values of this folder's inf.
    Private Sub AssertHook(path As String)
        Using key = Registry.CurrentUser.OpenSubKey("Software\" & path & "\Applications\" & HookName)
            Assert.NotNull(key)
            ' The sorted names must match exactly, so any leftover value, such as STALE, fails the
            ' test.
            Assert.Equal({"DESCRIPTION", "LOADCTRLS", "LOADER", "MANAGED"}, key.GetValueNames().OrderBy(Function(name) name))
            Assert.Equal("Test hook", key.GetValue("DESCRIPTION"))
            Assert.Equal(folder & "\bin\loader.dll", key.GetValue("LOADER"))
            ' The expected values are boxed Integers, so these values must come back as numbers,
            ' not strings.
            Assert.Equal(2, key.GetValue("LOADCTRLS"))
            Assert.Equal(1, key.GetValue("MANAGED"))
        End Using
    End Sub

    Private Sub WriteInf(ParamArray entries As String())
        ' The first line is the loader key's name and the second is its description. Entries
        ' follow in the form vendor|product folder|release pattern|loader path.
        File.WriteAllLines(Path.Combine(folder, "autohook.inf"), {HookName, "Test hook"}.Concat(entries))
    End Sub

    Private Function Start(ParamArray args As String()) As Process
        ' The working directory is the test folder, so the tool finds autohook.inf and bin
        ' relative to where it runs.
        Dim info As New ProcessStartInfo("mono", "autohook.exe " & String.Join(" ", args)) With {.WorkingDirectory = folder, .UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono resolve backslash paths such as bin\loader.dll on a Unix file
        ' system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ' Runs the tool to its end; one that shows a box never ends here.
    Private Sub Run(ParamArray args As String())
        Using tool = Start(args)
            ' Each run must end with exit code 0, even when it writes nothing, as in the last
            ' test.
            Assert.True(tool.WaitForExit(60000), "autohook.exe did not end")
            Assert.Equal(0, tool.ExitCode)
        End Using
    End Sub

    Private Function Xdotool(args As String) As String
        Using x = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' All output is read before WaitForExit, so a full pipe cannot block xdotool. Trimming
            ' makes an empty search give "".
            Dim output = x.StandardOutput.ReadToEnd()
            x.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    <Fact>
    Public Sub NoArgumentWritesTheKeysAndEndsWhenTheBoxIsClosed()
        Dim key = Release("R24.0\acad-1:409", "c:\x")
        WriteInf("Autodesk|" & own & "|R24.0|bin\loader.dll")
        Using tool = Start()
            Dim window = ""
            ' Polls once a second for up to 60 seconds, stopping early if the tool has ended; in
            ' that case the asserts below fail.
            For attempt = 1 To 60
                window = Xdotool("search --name AutoHook")
                If window <> "" OrElse tool.HasExited Then Exit For
                Threading.Thread.Sleep(1000)
            Next
            Assert.NotEqual("", window)
            Assert.False(tool.HasExited)
            ' The search may list several window ids, one per line. The first one is focused and
            ' Return closes the box.
            Xdotool("windowfocus --sync " & window.Split(CChar(vbLf))(0) & " key Return")
            Assert.True(tool.WaitForExit(30000), "closing the box did not end the run")
        End Using
        AssertHook(key)
    End Sub

    <Fact>
    Public Sub SilentAddWritesTheLoaderKeyAndTrustsTheFolder()
        Dim key = Release("R24.0\acad-1:409", "c:\x")
        ' The blank line and the entry without a loader field must not stop the run; the full
        ' entry alone must still produce the loader key.
        WriteInf("", "Autodesk|" & own & "|R24.0", "Autodesk|" & own & "|R24.0|bin\loader.dll")
        Run("/a")
        AssertHook(key)
        ' The folder is appended after the existing entry with a ";" separator.
        Assert.Equal("c:\x;" & folder, Trusted(key))
    End Sub

    <Fact>
    Public Sub RemoveDropsTheLoaderKeyAndOnlyTrustedEntriesEqualToTheFolder()
        ' The entries are an unrelated path, the folder in upper case, and a subfolder of it.
        ' After /r, only entries equal to the folder, ignoring case, are gone.
        Dim key = Release("R24.0\acad-1:409", "c:\a;" & folder.ToUpper() & ";" & folder & "\sub")
        WriteInf("Autodesk|" & own & "|R24.0|bin\loader.dll")
        Run("/a")
        Assert.True(HasHook(key))
        Run("/r")
        Assert.False(HasHook(key))
        ' Removal deletes only the loader key and keeps Applications.
        Assert.True(Exists(key & "\Applications"))
        Assert.Equal("c:\a;" & folder & "\sub", Trusted(key))
    End Sub

    <Fact>
    Public Sub AutodeskTakesColonKeysAndMakesApplicationsOnlyBesideAnotherSubkey()
        Dim installed = Release("R24.0\acad-1:409", "c:\x")
        ' A key without ":" is skipped even though it has Applications.
        Make("Autodesk\" & own & "\R24.0\nocolon\Applications")
        Make("Autodesk\" & own & "\R24.0\nocolon\Profiles")
        Dim besideOther = "Autodesk\" & own & "\R24.0\acad-2:409"
        ' Other beside Profiles lets Applications be made here.
        Make(besideOther & "\Other")
        Make(besideOther & "\Profiles\p\Variables", "TRUSTEDPATHS=c:\x")
        Dim lone = "Autodesk\" & own & "\R24.0\acad-3:409"
        ' Profiles is the only subkey here, so this product gets neither Applications nor a
        ' trusted entry.
        Make(lone & "\Profiles\p\Variables", "TRUSTEDPATHS=c:\x")
        WriteInf("Autodesk|" & own & "|R24.0|bin\loader.dll")
        Run("/a")
        AssertHook(installed)
        Assert.False(HasHook("Autodesk\" & own & "\R24.0\nocolon"))
        AssertHook(besideOther)
        Assert.False(Exists(lone & "\Applications"))
        Assert.Equal("c:\x", Trusted(lone))
    End Sub

    <Fact>
    Public Sub AutodeskEmptiesAnExistingLoaderKeyOfStaleValues()
        Dim key = Release("R24.0\acad-1:409")
        ' A LOADER left from before and an extra value. AssertHook demands exactly four values, so
        ' STALE must be deleted, not just left in place.
        Make(key & "\Applications\" & HookName, "LOADER=c:\old.dll", "STALE=1")
        ' This subkey must survive, so only the loader key's values may be cleared.
        Make(key & "\Applications\" & HookName & "\Kept")
        WriteInf("Autodesk|" & own & "|R24.0|bin\loader.dll")
        Run("/a")
        AssertHook(key)
        Assert.True(Exists(key & "\Applications\" & HookName & "\Kept"))
    End Sub

    <Fact>
    Public Sub AutodeskTrustedPathsAreAppendedOnceFromRelease19_1()
        Dim appended = Release("R24.0\acad-1:409", "c:\x")
        ' A lone ";" holds no entry, so the result is just the folder, with no separator.
        Dim semicolon = Release("R24.1\acad-1:409", ";")
        ' R18.2 lies below the release named in the test, so it gets the loader key but its
        ' TRUSTEDPATHS stays unchanged.
        Dim older = Release("R18.2\acad-1:409", "c:\x")
        Dim none = Release("R24.2\acad-1:409")
        ' This product has no Profiles key at all, yet it still gets the loader key.
        Dim noProfiles = "Autodesk\" & own & "\R24.3\acad-1:409"
        Make(noProfiles & "\Applications")
        Make(noProfiles & "\Other")
        WriteInf("Autodesk|" & own & "|R24.0,R24.1,R18.2,R24.2,R24.3|bin\loader.dll")
        Run("/a")
        ' The second run must not add the folder again.
        Run("/a")
        Assert.Equal("c:\x;" & folder, Trusted(appended))
        Assert.Equal(folder, Trusted(semicolon))
        AssertHook(older)
        Assert.Equal("c:\x", Trusted(older))
        AssertHook(none)
        Assert.Null(Trusted(none))
        AssertHook(noProfiles)
    End Sub

    <Fact>
    Public Sub BricsysTakesEveryReleaseThatStartsWithTheVersionPrefix()
        Make("Bricsys\" & own & "\v21x64\en_us\Profiles")
        Make("Bricsys\" & own & "\v22x64\de_de\Profiles")
        Make("Bricsys\" & own & "\x21x64\en_us\Profiles")
        ' The pattern v2* matches v21x64 and v22x64 but not x21x64. The loader key goes under each
        ' language subkey.
        WriteInf("Bricsys|" & own & "|v2*|bin\loader.dll")
        Run("/a")
        AssertHook("Bricsys\" & own & "\v21x64\en_us")
        AssertHook("Bricsys\" & own & "\v22x64\de_de")
        Assert.False(Exists("Bricsys\" & own & "\x21x64\en_us\Applications"))
    End Sub

    <Fact>
    Public Sub ZwSoftTakesTheExactVersionWithoutAColon()
        Make("ZwSoft\" & own & "\2024\zwcad\Profiles")
        Make("ZwSoft\" & own & "\20245\zwcad\Profiles")
        ' Without "*" the release must match exactly, so 20245 is skipped.
        WriteInf("ZwSoft|" & own & "|2024|bin\loader.dll")
        Run("/a")
        AssertHook("ZwSoft\" & own & "\2024\zwcad")
        Assert.False(Exists("ZwSoft\" & own & "\20245\zwcad\Applications"))
    End Sub

    <Fact>
    Public Sub OtherVendorsMatchTheFolderPrefixAndTheSecondWord()
        Make(own & "\prod 2021")
        Make(own & "\prod 2019")
        Make(own & "\other 2021")
        Make(own & "\prod")
        ' Matches "prod 2021". "prod 2019" fails on its second word, "other 2021" fails the folder
        ' prefix, and "prod" has no second word.
        WriteInf(own & "|prod*|202*|bin\loader.dll")
        Run("/a")
        AssertHook(own & "\prod 2021")
        Assert.False(Exists(own & "\prod 2019\Applications"))
        Assert.False(Exists(own & "\other 2021\Applications"))
        Assert.False(Exists(own & "\prod\Applications"))
    End Sub

    <Fact>
    Public Sub NoKeyChangesWithoutTheInfTheLoaderOrAKnownArgument()
        Dim key = Release("R24.0\acad-1:409", "c:\x")
        ' There is no inf yet, so the run exits 0 and writes nothing.
        Run("/a")
        Assert.False(HasHook(key))
        WriteInf("Autodesk|" & own & "|R24.0|bin\missing.dll")
        Run("/a")
        Assert.False(HasHook(key))
        Assert.Equal("c:\x", Trusted(key))
        WriteInf("Autodesk|" & own & "|R24.0|bin\loader.dll")
        ' An add has not happened yet, so this shows that /A writes nothing. After the /a below, a
        ' second /A leaves the key in place.
        Run("/A")
        Assert.False(HasHook(key))
        Run("/a")
        Run("/A")
        Assert.True(HasHook(key))
    End Sub
End Class

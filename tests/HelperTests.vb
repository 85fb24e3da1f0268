<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts the built helper as its own process, as an installer would, then reads
' Mono's file-backed registry. Every key is opened with Using, so that what one process
' writes reaches the disk before the other reads it.
Public Class HelperTests
    Private Const GifKey As String = "Software\Classes\.gif"
    Private Const ClassKey As String = "Software\Classes\7GIF"
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Shared ReadOnly Helper As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "7GIFSetupHelper.exe")
    ''' <summary>
    ''' The expected open command is the helper's own folder joined to 7GIF.exe, quoted, then %1.
    ''' The install tests compare the stored default value against it exactly, so any change in
    ''' quoting or spacing fails them.
    ''' </summary>
    Private Shared ReadOnly OpenCommand As String = """" & IO.Path.GetDirectoryName(Helper) & "\7GIF.exe"" %1"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor clears .gif and 7GIF under
    ''' both the current user and ClassesRoot, plus the Run value. Every test therefore starts with
    ''' no association, and the False arguments make a missing key or value no error.
    ''' </summary>
    Public Sub New()
        Registry.CurrentUser.DeleteSubKeyTree(GifKey, False)
        Registry.CurrentUser.DeleteSubKeyTree(ClassKey, False)
        Registry.ClassesRoot.DeleteSubKeyTree(".gif", False)
        Registry.ClassesRoot.DeleteSubKeyTree("7GIF", False)
        Using run = Registry.CurrentUser.CreateSubKey(RunKey)
            run.DeleteValue("7GIF", False)
        End Using
    End Sub

    ''' <summary>
    ''' Blocks until the helper exits and fails the test on any nonzero exit code, so even the
    ''' no-argument and unknown-argument cases must exit with 0.
    ''' </summary>
    Private Shared Sub Start(argument As String)
        Using helperProcess = Process.Start(Helper, argument)
            helperProcess.WaitForExit()
            Assert.Equal(0, helperProcess.ExitCode)
        End Using
    End Sub

    Private Shared Sub Seed(root As RegistryKey, key As String, name As String, value As String)
        Using k = root.CreateSubKey(key)
            k.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>
    ''' The empty name reads the key's default value. A missing key or value gives Nothing, which
    ''' the tests check with Assert.Null.
    ''' </summary>
    Private Shared Function Read(key As String, Optional name As String = "") As Object
        Using k = Registry.CurrentUser.OpenSubKey(key)
            Return If(k Is Nothing, Nothing, k.GetValue(name))
        End Using
    End Function

    Private Shared Function Exists(key As String) As Boolean
        Using k = Registry.CurrentUser.OpenSubKey(key)
            Return k IsNot Nothing
        End Using
    End Function

    <Theory>
    <InlineData("-7gif_install_en", "GIF image")>
    <InlineData("-7gif_install_it", "Immagine GIF")>
    <InlineData("-7gif_install_fr", "Image GIF")>
    <InlineData("-7gif_install_es", "Imagen GIF")>
    Public Sub Install_AssociatesGifWith7GIF(command As String, description As String)
        Start(command)

        Assert.Equal("7GIF", Read(GifKey))
        ' Install must also list 7GIF under OpenWithProgids as a value named 7GIF holding an empty
        ' string.
        Assert.Equal("", Read(GifKey & "\OpenWithProgids", "7GIF"))
        Assert.Equal(description, Read(ClassKey))
        Assert.Equal("7GIF", Read(ClassKey, "AppUserModelID"))
        Assert.Equal("7GIF", Read(ClassKey, "CurVer"))
        Assert.Equal(OpenCommand, Read(ClassKey & "\shell\open\command"))
        ' With no earlier handler present, install must not write a PreviousAssociation value.
        Assert.Null(Read(GifKey, "PreviousAssociation"))
    End Sub

    <Fact>
    Public Sub InstallSavesTheUsersHandler_AndUninstallRestoresIt()
        ' Seeding an existing default handler and a Run entry lets the test check that install
        ' keeps giffile and that uninstall restores it and removes the Run value.
        Seed(Registry.CurrentUser, GifKey, "", "giffile")
        Seed(Registry.CurrentUser, RunKey, "7GIF", "7GIF.exe")

        Start("-7gif_install_en")
        Assert.Equal("7GIF", Read(GifKey))
        Assert.Equal("giffile", Read(GifKey, "PreviousAssociation"))

        Start("-7gif_uninstall")
        Assert.Equal("giffile", Read(GifKey))
        Assert.Null(Read(GifKey, "PreviousAssociation"))
        Assert.Null(Read(GifKey & "\OpenWithProgids", "7GIF"))
        Assert.False(Exists(ClassKey))
        Assert.Null(Read(RunKey, "7GIF"))
    End Sub

    <Fact>
    Public Sub Uninstall_WithNoSavedHandler_RemovesTheGifKey()
        Start("-7gif_install_en")
        Start("-7gif_uninstall")

        Assert.False(Exists(GifKey))
        Assert.False(Exists(ClassKey))
    End Sub

    <Fact>
    Public Sub Install_WhenClassesRootSays7GIF_RewritesOnlyAStaleOpenCommand()
        ' When ClassesRoot already maps .gif to 7GIF with an outdated command, install must write
        ' only the current user's open command, with no class description and no .gif key.
        Seed(Registry.ClassesRoot, ".gif", "", "7GIF")
        Seed(Registry.ClassesRoot, "7GIF\shell\open\command", "", """C:\Old\7GIF.exe"" %1")

        Start("-7gif_install_en")
        Assert.Equal(OpenCommand, Read(ClassKey & "\shell\open\command"))
        Assert.Null(Read(ClassKey))
        Assert.False(Exists(GifKey))

        ' Called without False, this throws if the key is absent, so it also confirms the first
        ' pass created it. Once ClassesRoot holds the current command, install must create
        ' nothing.
        Registry.CurrentUser.DeleteSubKeyTree(ClassKey)
        Seed(Registry.ClassesRoot, "7GIF\shell\open\command", "", OpenCommand)
        Start("-7gif_install_en")
        Assert.False(Exists(ClassKey))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("-7gif_unknown")>
    Public Sub NoOrUnknownArgument_ChangesNothing(argument As String)
        ' An empty argument or unknown switch must leave both keys uncreated.
        Start(argument)

        Assert.False(Exists(GifKey))
        Assert.False(Exists(ClassKey))
    End Sub
End Class

' Runs SetupPreCheck's Main in-process, each test with its own desktop, data and working folder, and answers
' its message box. Mono reads MONO_REGISTRY_PATH once, so the run has a temporary registry of its own, which
' each test leaves empty.
Public Class PreCheckTests
    Implements IDisposable

    ''' <summary>
    ''' A shared constructor runs once, before any test instance is built, so the variable is set
    ''' before the first Registry call in the process, and the whole class shares one temporary
    ''' registry folder.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NewFolder())
    End Sub

    ''' <summary>
    ''' The fields are set up per instance, so each test gets a fresh random folder under the temp
    ''' path as its root.
    ''' </summary>
    Private ReadOnly Root As String = NewFolder()
    Private ReadOnly Desktop As String = Path.Combine(Root, "Desktop")

    Public Sub New()
        Directory.CreateDirectory(Desktop)
        ' Desktop and LocalApplicationData resolve through these variables, so shortcuts and the
        ' setup's default install folder fall inside Root.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Desktop)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Root)
        ' Relative files such as setupprecheck.txt are written into Root.
        Environment.CurrentDirectory = Root
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False means no exception is thrown when a test never wrote the key.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\DrasaZa", False)
        Directory.Delete(Root, True)
    End Sub

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ' DrasaZa of this version: a qv70.exe in a folder that the registry names.
    Private Function Install(ByVal version As String) As String
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Root, "DrasaZa")).FullName
        ' Saves a real, empty qv70.exe into dir, with an assembly version and a version-info
        ' resource that both carry the given version.
        Dim ab As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("qv70") With {.Version = New Version(version)}, AssemblyBuilderAccess.Save, dir)
        ab.DefineDynamicModule("qv70", "qv70.exe")
        ab.DefineVersionInfoResource("DrasaZa", version, "", "", "")
        ab.Save("qv70.exe")
        ' Points dir_install at the folder, which is where Main looks for qv70.exe; Dispose
        ' removes this key again.
        Registry.LocalMachine.CreateSubKey("SOFTWARE\DrasaZa\7").SetValue("dir_install", dir)
        Return dir
    End Function

    ' Main's exit code, and the text of its message box (Nothing when none showed), answered with the button named answer.
    Private Function Run(ByVal answer As String, ParamArray args() As String) As (rc As Integer, text As String)
        Dim text As String = Nothing
        Dim done As Boolean = False
        Dim watcher As New Thread(
            Sub()
                ' The loop polls every 100 ms and ends once Main has returned or one box has been
                ' answered.
                Do Until done OrElse text IsNot Nothing
                    Thread.Sleep(100)
                    Try
                        Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "DrasaZa Setup-check")
                        If box Is Nothing Then Continue Do
                        ' The box's text is read from its non-public msgbox_text field through
                        ' reflection, not from its controls.
                        Dim t As String = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
                        ' Invoke runs the click on the thread that owns the form, which is the
                        ' thread blocked inside Main.
                        box.Invoke(Sub() box.Controls.OfType(Of Button).First(Function(b) b.Text = answer).PerformClick())
                        ' Text is set only after a successful click, so a failed attempt leaves
                        ' the loop running to retry.
                        text = t
                    Catch ex As InvalidOperationException
                    End Try
                Loop
            End Sub)
        watcher.Start()
        ' Main runs on the test thread itself, so its modal box stays open until the watcher
        ' clicks a button.
        Dim rc As Integer = Module1.Main(args)
        done = True
        ' Joining ensures that the watcher has stopped before text is read.
        watcher.Join()
        Return (rc, text)
    End Function

    <Fact>
    Public Sub SetupOverInstalledEasyroutesAsksForRestart()
        ' With Easyroutes.exe next to qv70.exe, the box appears whatever the uptime, which differs
        ' from the test below.
        File.WriteAllText(Path.Combine(Install("7.3.0.0"), "Easyroutes.exe"), "")
        Dim r = Run("Cancel", "qv7_setup", "7.3.0.0", "en")
        Assert.Equal(1, r.rc)
        Assert.StartsWith("There is already a version of DrasaZa installed.", r.text)
    End Sub

    <Fact>
    Public Sub SetupAsksWithoutEasyroutesOnlyAfterTwoHours()
        ' Nothing is installed yet, so this run returns 0 without showing a box.
        Assert.Equal((0, CType(Nothing, String)), Run("OK", "qv7_setup", "7.3.0.0", "en"))
        Install("7.3.0.0")
        Dim r = Run("Cancel", "qv7_setup", "7.3.0.0", "en")
        ' TickCount is a signed 32-bit value that turns negative after about 24.9 days, and
        ' masking with a Long maps it to 0 to 4294967295 (for example, -1 becomes 4294967295). The
        ' box is expected exactly when this exceeds 7,200,000 ms, which is two hours.
        Assert.Equal((Environment.TickCount And &HFFFFFFFFL) > 7200000, r.text IsNot Nothing)
        Assert.Equal(If(r.text Is Nothing, 0, 1), r.rc)
    End Sub

    <Fact>
    Public Sub UpdateWithoutDrasaZaStops()
        Assert.Equal((1, "DrasaZa not found. Please install DrasaZa first."), Run("OK", "qv7_update", "7.3.0.0", "en"))
    End Sub

    <Theory>
    <InlineData("7.1.0.5", 0)>
    <InlineData("7.1.0.6", 0)>
    <InlineData("7.1", 0)>
    <InlineData("7.1.1.5", 1)>
    <InlineData("7.1.0.4", 1)>
    Public Sub UpdateFitsOnlyTheInstalledBuild(ByVal update As String, ByVal expected As Integer)
        Install("7.1.0.5")
        Dim r = Run("OK", "qv7_update", update, "en")
        Assert.Equal(expected, r.rc)
        If expected = 0 Then Assert.Null(r.text) Else Assert.StartsWith("Can't upgrade the current version 7.1.0.5 with this update " & update & ".", r.text)
    End Sub

    <Fact>
    Public Sub Easyroutes3OverDrasaZa73GoesOn()
        Install("7.3.0.0")
        Assert.Equal((0, CType(Nothing, String)), Run("OK", "easyroutes3", "1.0.0.0", "en"))
    End Sub

    <Fact>
    Public Sub Easyroutes4WithoutDrasaZaOffersDownload()
        Dim r = Run("Cancel", "easyroutes4", "2.2.0.0", "en")
        Assert.Equal(1, r.rc)
        Assert.StartsWith("EasyRoutes is an extension to DrasaZa at least version 7.3.0.0", r.text)
        ' Cancelling the download offer must leave the desktop untouched.
        Assert.Empty(Directory.GetFiles(Desktop))
    End Sub

    <Theory>
    <InlineData("easyroutes3", "7.1.0.5", True)>
    <InlineData("easyroutes3", "7.1.0.6", False)>
    <InlineData("easyroutes4", "7.2.9.9", True)>
    <InlineData("easyroutes4", "7.3.0.0", False)>
    Public Sub EasyroutesNeedsItsDrasaZa(ByVal setup As String, ByVal installed As String, ByVal offers As Boolean)
        Install(installed)
        Dim r = Run("Cancel", setup, "1.0.0.0", "en")
        Assert.Equal(If(offers, 1, 0), r.rc)
        Assert.Equal(offers, r.text IsNot Nothing)
    End Sub

    <Fact>
    Public Sub LanguageDeIsGermanAnyOtherEnglish()
        Assert.Equal("DrasaZa wurde nicht gefunden. Bitte installlieren Sie DrasaZa zuerst.", Run("OK", "qv7_update", "7.3.0.0", "de").text)
        ' A language other than de, here fr, falls back to English.
        Assert.Equal("DrasaZa not found. Please install DrasaZa first.", Run("OK", "qv7_update", "7.3.0.0", "fr").text)
    End Sub

    <Fact>
    Public Sub DownloadInstallsDrasaZaAndCleansTheDesktop()
        Dim server As Process = Process.Start("bash", """" & Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/serve.sh")) & """ """ & NewFolder() & """")
        Try
            ' The test waits up to 240 × 500 ms = 120 s for the server to accept connections on
            ' port 443, then goes on either way.
            For i As Integer = 1 To 240
                Try
                    Using New Net.Sockets.TcpClient("127.0.0.1", 443)
                    End Using
                    Exit For
                Catch ex As Net.Sockets.SocketException
                    Thread.Sleep(500)
                End Try
            Next
            For Each setup As String In {"easyroutes4", "easyroutes3"}
                ' The key is cleared so that each setup finds no DrasaZa and downloads it.
                Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\DrasaZa", False)
                For Each f As String In {"DrasaZa 7.lnk", "easyROUTES 3 GPS-Tourenplaner.lnk", "other.txt"}
                    File.WriteAllText(Path.Combine(Desktop, f), "")
                Next
                Assert.Equal(0, Run("OK", setup, "2.2.0.0", "en").rc)
                Dim dir_install As String = Registry.LocalMachine.OpenSubKey("SOFTWARE\DrasaZa\7").GetValue("dir_install")
                Assert.Equal("7.3.0.0", FileVersionInfo.GetVersionInfo(Path.Combine(dir_install, "qv70.exe")).ProductVersion)
                Dim left As String() = Directory.GetFiles(Desktop).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
                ' easyroutes4 removes both shortcuts, while easyroutes3 keeps its own. The
                ' unrelated file always stays, and sorting makes the comparison independent of
                ' GetFiles order.
                Assert.Equal(If(setup = "easyroutes4", {"other.txt"}, {"easyROUTES 3 GPS-Tourenplaner.lnk", "other.txt"}), left)
            Next
        Finally
            ' The server is killed in Finally, so it is stopped even when an assertion fails.
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub FailedDownloadStops()
        ' No server runs in this test, so the download fails and Main returns 1.
        Assert.Equal(1, Run("OK", "easyroutes4", "2.2.0.0", "en").rc)
    End Sub

    <Fact>
    Public Sub ErrorsStop()
        ' Without the language argument, Main reports the IndexOutOfRangeException through its
        ' error box.
        Dim r = Run("OK", "easyroutes4", "2.2.0.0")
        Assert.Equal((1, "There was an error in SetupPreCheck" & vbNewLine & New IndexOutOfRangeException().Message), r)
        Run("Cancel")
        ' After the argument-less run, setupprecheck.txt in the working folder is expected to hold
        ' these three words.
        Assert.Equal("easyroutes4 2.2.0.0 de", File.ReadAllText("setupprecheck.txt"))
    End Sub

    <Fact>
    Public Sub RunExternalGivesTheExitCode()
        Assert.Equal(3, Module1.RunExternal("bash", "-c ""exit 3""", True))
        ' With False the result is 0, even though the command exits with 3. An unstartable program
        ' gives -1.
        Assert.Equal(0, Module1.RunExternal("bash", "-c ""exit 3""", False))
        Assert.Equal(-1, Module1.RunExternal(Path.Combine(Root, "missing.exe"), "", True))
    End Sub

End Class

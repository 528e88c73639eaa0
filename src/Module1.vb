Imports System.IO
Imports Microsoft.Win32
''' <summary>
''' Checks, before a DrasaZa-related setup runs, whether the installed DrasaZa 7 fits that setup,
''' and turns the answer into a dialog and an exit code. Main reads the setup name, the target
''' version and the language from the arguments. It calls GetQvExe_7 to fill mQv from the registry
''' and the qv70.exe file version, then picks a status and message per setup name. Its Finally block
''' acts on that status: it shows a message box, may download and silently run the DrasaZa setup,
''' and returns 0 or 1. mLang and mQv are shared module state, so both must be set before GetMessage
''' or any version test reads them.
''' </summary>
Module Module1

    ''' <summary>
    ''' Drives the Finally block of Main: ok shows nothing and returns 0, ask and
    ''' need_download_setup show OK/Cancel, and cant_continue shows a warning and always returns 1.
    ''' </summary>
    Private Enum eStatus
        ok
        ask
        cant_continue
        need_download_setup
    End Enum

    ''' <summary>
    ''' Taken from the third argument; GetMessage picks German only for exactly "de", and any other
    ''' value, including Nothing, gives English.
    ''' </summary>
    Dim mLang As String
    ''' <summary>
    ''' Version info of qv70.exe in the registered install folder, or Nothing when the key, folder
    ''' or file is missing; set only by GetQvExe_7.
    ''' </summary>
    Dim mQv As FileVersionInfo

    ' Arguments: [0] : name of setup file
    '            [1] : DrasaZa-version
    '            [2] : Language (de, fr, ...)
    Public Function Main(ByVal CmdArgs() As String) As Integer

        If CmdArgs.Length = 0 Then
            ReDim CmdArgs(2)
            CmdArgs(0) = "easyroutes4"
            CmdArgs(1) = "2.2.0.0"
            CmdArgs(2) = "de"
        End If

        ' SAVE COMMAND LINE
        Try
            ' Overwrites setupprecheck.txt in the current working directory with the arguments
            ' joined by spaces; any write failure is ignored so the check still runs.
            My.Computer.FileSystem.WriteAllText("setupprecheck.txt", Join(CmdArgs, " "), False)
        Catch ex As Exception

        End Try

        Dim Message As String = ""
        Dim Status As eStatus = eStatus.ok
        Dim rc As Integer = 0
        Dim SetupName As String = ""
        Try
            ' With one or two arguments, reading CmdArgs(2) throws before mLang is set, so the
            ' Catch builds message 1 in English and the status becomes cant_continue.
            SetupName = CmdArgs(0)  ' qv7_setup, qv7_update, easyroutes3
            Dim VersionString As String = CmdArgs(1)
            mLang = CmdArgs(2)

            ' Must run before the Select, because every case and IsEasyroutesQv7Installed read
            ' mQv.
            GetQvExe_7()

            ' A setup name matching none of the cases leaves Status at ok, so Main returns 0
            ' without any dialog.
            Select Case SetupName
                Case "qv7_setup"
                    ' Is current version installed?
                    If IsEasyroutesQv7Installed() Then

                        Message = String.Format(GetMessage(3), mQv.ProductVersion)
                        Status = eStatus.ask

                    ElseIf mQv IsNot Nothing Then
                        ' It seems that DrasaZa was already updated,
                        ' but the computer was not restarted. Therefore
                        ' user creates an error of the type "vb-error no. 70".
                        ' You can find this error more often,
                        ' if the user tries to repair his DrasaZa installation twice
                        ' without restarting the computer in between.
                        Dim T As Integer = 2000 * 3600
                        ' TickCount is milliseconds since boot, and T is 7,200,000 ms, which is
                        ' two hours; the And with a Long mask turns a negative, wrapped tick count
                        ' into a large positive one. After more than two hours of uptime the user
                        ' is asked; otherwise the check passes silently.
                        If (Environment.TickCount And &HFFFFFFFFL) > T Then
                            Message = String.Format(GetMessage(3), mQv.ProductVersion)
                            Status = eStatus.ask
                        End If
                    End If

                Case "qv7_update"
                    If mQv Is Nothing Then

                        Message = GetMessage(2)
                        Status = eStatus.cant_continue

                    Else
                        Dim Parts As String() = Split(VersionString, ".")
                        If Parts.Length = 4 Then
                            Dim Major As Integer = mQv.ProductMajorPart
                            Dim minor As Integer = mQv.ProductMinorPart
                            Dim build As Integer = mQv.ProductBuildPart
                            Dim priv As Integer = mQv.ProductPrivatePart
                            ' Newer version already installed?
                            If Major <> Val(Parts(0)) OrElse minor <> Val(Parts(1)) OrElse build <> Val(Parts(2)) OrElse (priv > Val(Parts(3))) Then
                                Message = String.Format(GetMessage(4), mQv.ProductVersion, VersionString)
                                Status = eStatus.cant_continue
                            End If
                        End If
                    End If

                Case "easyroutes3"
                    If mQv Is Nothing OrElse mQv.ProductMinorPart < 1 OrElse (mQv.ProductMinorPart = 1 AndAlso mQv.ProductBuildPart = 0 AndAlso mQv.ProductPrivatePart < 6) Then
                        Message = GetMessage(5)
                        Status = eStatus.need_download_setup
                    End If

                Case "easyroutes4"
                    ' Any installed version with a minor part of 0, 1 or 2 asks for a download;
                    ' 7.3.x.x and higher minors pass.
                    If mQv Is Nothing OrElse mQv.ProductMinorPart < 3 Then
                        Message = GetMessage(6)
                        Status = eStatus.need_download_setup
                    End If

            End Select

        Catch ex As Exception
            ' Error
            Message = GetMessage(1) & vbNewLine & ex.Message
            ' Any exception in the Try lands here, with the exception text appended to message 1.
            Status = eStatus.cant_continue

        Finally
            ' Runs after the Try or the Catch, so every path ends in exactly one
            ' status-to-exit-code mapping; rc stays 0 unless a branch sets it.
            Select Case Status

                Case eStatus.ask
                    ' OK leaves rc at 0; only Cancel gives 1.
                    Dim msgrc = MsgBox(Message, MsgBoxStyle.Information Or MsgBoxStyle.OkCancel, "DrasaZa Setup-check")
                    If msgrc = MsgBoxResult.Cancel Then
                        rc = 1
                    End If

                Case eStatus.need_download_setup
                    Dim msgrc = MsgBox(Message, MsgBoxStyle.Information Or MsgBoxStyle.OkCancel, "DrasaZa Setup-check")
                    If msgrc = MsgBoxResult.Cancel Then
                        rc = 1
                    Else
                        ' Download DrasaZa setup
                        Dim fn As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\qv73_setup.exe"
                        Dim url_qv7_setup As String = "https://downloads.navigation-suite.example/software/qv7/qv73_setup.exe"
                        Dim dwld_ok As Boolean = False
                        Try
                            ' Shows the download progress UI and allows a 10,000 ms timeout,
                            ' overwriting an existing file; a user cancel neither throws nor sets
                            ' an error. Exceptions are swallowed, and success is judged by whether
                            ' the file exists afterwards.
                            My.Computer.Network.DownloadFile(url_qv7_setup, fn, "", "", True, 10000, True, FileIO.UICancelOption.DoNothing)
                            dwld_ok = File.Exists(fn)
                        Catch ex As Exception

                        End Try

                        ' Install DrasaZa silently
                        If dwld_ok AndAlso RunExternal(fn, "/silent", True) = 0 Then
                            ' RunExternal waits for the installer and returns its exit code, or -1
                            ' if it cannot start, so only a zero exit from "/silent" counts as
                            ' installed.
                            rc = 0
                            ' Delete the qv7_setup from desktop
                            If SetupName = "easyroutes3" Then
                                ' Only easyroutes3 and easyroutes4 can reach this branch, since
                                ' those are the only cases that set need_download_setup. The
                                ' downloaded installer and the shortcut are removed, and SureKill
                                ' ignores failures.
                                SureKill(fn)
                                SureKill(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\DrasaZa 7.lnk")
                            End If
                            If SetupName = "easyroutes4" Then
                                SureKill(fn)
                                SureKill(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\DrasaZa 7.lnk")
                                ' easyroutes4 additionally removes the easyROUTES 3 shortcut from
                                ' the desktop.
                                SureKill(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\easyROUTES 3 GPS-Tourenplaner.lnk")
                            End If
                        Else
                            ' A failed download or a non-zero installer exit code returns 1.
                            rc = 1
                        End If

                    End If

                Case eStatus.cant_continue
                    MsgBox(Message, MsgBoxStyle.Exclamation, "DrasaZa Setup-check")
                    rc = 1

                Case Else
                    ' Reached for ok, returning 0.
                    rc = 0

            End Select
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' Resets mQv first, so any exception, missing key, missing folder or missing qv70.exe leaves
    ''' it Nothing. It reads dir_install from the HKLM key and loads the file version of qv70.exe in
    ''' that folder.
    ''' </summary>
    Private Sub GetQvExe_7()
        Try
            mQv = Nothing
            Dim rk As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\DrasaZa\7")
            If rk IsNot Nothing Then
                ' GetValue returns Object and is converted to String implicitly; a missing value
                ' gives Nothing, and Directory.Exists then returns False.
                Dim dir_install As String = rk.GetValue("dir_install")
                rk.Close()
                rk = Nothing
                Dim fn As String = dir_install & "\qv70.exe"
                If Directory.Exists(dir_install) AndAlso File.Exists(fn) Then
                    mQv = FileVersionInfo.GetVersionInfo(fn)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when qv70.exe was already found and Easyroutes.exe also exists in the same
    ''' registered folder; it reads the registry again rather than storing the folder. Any exception
    ''' gives False.
    ''' </summary>
    Private Function IsEasyroutesQv7Installed() As Boolean
        Try
            If mQv IsNot Nothing Then
                Dim rk As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\DrasaZa\7")
                If rk IsNot Nothing Then
                    Dim dir_install As String = rk.GetValue("dir_install")
                    rk.Close()
                    rk = Nothing
                    Dim fn As String = dir_install & "\Easyroutes.exe"
                    Return Directory.Exists(dir_install) AndAlso File.Exists(fn)
                End If
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Message numbers 1 to 6 are defined for both languages; any other number leaves Text
    ''' unassigned, so Nothing is returned.
    ''' </summary>
    Private Function GetMessage(ByVal i As Integer) As String
        Dim Text As String
        Select Case mLang
            Case "de"
                Select Case i
                    Case 1
                        Text = "Es ist ein Fehler aufgetreten in SetupPreCheck"
                    Case 2
                        Text = "DrasaZa wurde nicht gefunden. Bitte installlieren Sie DrasaZa zuerst."
                    Case 3
                        Text = "Auf diesem Rechner ist bereits eine Version von DrasaZa installiert." & vbNewLine & vbNewLine _
                             & "Wir empfehlen, daß Sie den Rechner vor der Installation der neuen Version neu starten." & vbNewLine _
                             & "Klicken Sie dazu auf [Abbrechen], starten Sie den Rechner neu und anschliessend diese Installation nochmals." & vbNewLine & vbNewLine _
                             & "Wenn Sie den Rechner nicht neu starten möchten, können Sie mit [OK] jetzt fortfahren mit der Installation"
                    Case 4
                        ' {0} receives the installed product version and {1} the version string
                        ' from the arguments.
                        Text = "Kann die vorhandene Version {0} nicht mit dem Update {1} aktualisieren." & vbNewLine & vbNewLine _
                             & "Sie müssen zuerst das aktuelle Komplett-Setup installieren," & vbNewLine _
                             & "welches Sie bei www.navigation-suite.example runter laden können"
                    Case 5
                        Text = "EasyRoutes ist eine Erweiterung von DrasaZa mindestens in der Version 7.1.0.6, welches auf diesem Rechner nicht gefunden wurde." & vbNewLine _
                             & vbNewLine _
                             & "Möchten Sie DrasaZa jetzt von www.navigation-suite.example runter laden und installieren?" & vbNewLine _
                             & vbNewLine _
                             & "   [OK]                   Ja, Drasaza jetzt runterladen und installieren" & vbNewLine _
                             & "   [Abbrechen]      Nein, Installation von EasyRoutes abbrechen."
                    Case 6
                        Text = "EasyRoutes ist eine Erweiterung von DrasaZa mindestens in der Version 7.3.0.0, welches auf diesem Rechner nicht gefunden wurde." & vbNewLine _
                             & vbNewLine _
                             & "Möchten Sie DrasaZa jetzt von www.navigation-suite.example runter laden und installieren?" & vbNewLine _
                             & vbNewLine _
                             & "   [OK]                   Ja, Drasaza jetzt runterladen und installieren" & vbNewLine _
                             & "   [Abbrechen]      Nein, Installation von EasyRoutes abbrechen."
                End Select
            Case Else
                Select Case i
                    Case 1
                        Text = "There was an error in SetupPreCheck"
                    Case 2
                        Text = "DrasaZa not found. Please install DrasaZa first."
                    Case 3
                        Text = "There is already a version of DrasaZa installed." & vbNewLine & vbNewLine _
                             & "We recommend to restart this computer before continuing with the setup of the new version." & vbNewLine _
                             & "So select [Cancel], restart your computetr and restart this setup again." & vbNewLine & vbNewLine _
                             & "If you don't want to restart you computer, just select [OK] to continue with the installation now."
                    Case 4
                        Text = "Can't upgrade the current version {0} with this update {1}." & vbNewLine & vbNewLine _
                             & "Please install the current complete-setup first," & vbNewLine _
                             & "which you can always download at www.navigation-suite.example."
                    Case 5
                        Text = "EasyRoutes is an extension to DrasaZa at least version 7.1.0.6, which was not found on this computer." & vbNewLine _
                             & vbNewLine _
                             & "Would you like to download DrasaZa now from www.navigation-suite.example?" & vbNewLine _
                             & vbNewLine _
                             & "   [OK]                   Yes, download and install Drasaza now" & vbNewLine _
                             & "   [Cancel]      No, abort installation of EasyRoutes."
                    Case 6
                        Text = "EasyRoutes is an extension to DrasaZa at least version 7.3.0.0, which was not found on this computer." & vbNewLine _
                             & vbNewLine _
                             & "Would you like to download DrasaZa now from www.navigation-suite.example?" & vbNewLine _
                             & vbNewLine _
                             & "   [OK]                   Yes, download and install Drasaza now" & vbNewLine _
                             & "   [Cancel]      No, abort installation of EasyRoutes."
                End Select
        End Select
        Return Text
    End Function

    ''' <summary>
    ''' Returns the process exit code when waiting, 0 right after a successful start when not
    ''' waiting, and -1 if starting or waiting throws. Using disposes the Process object on every
    ''' return path.
    ''' </summary>
    Public Function RunExternal(ByVal exe As String, ByVal params As String, ByVal wait_until_done As Boolean) As Integer
        Try
            Using pr As New Process
                pr.StartInfo.FileName = exe
                pr.StartInfo.Arguments = params
                pr.Start()
                If wait_until_done Then
                    pr.WaitForExit()
                    Return pr.ExitCode
                End If
                Return 0
            End Using
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes a file while ignoring every error; File.Delete does not throw for a file that does
    ''' not exist, so callers can pass paths that may be absent.
    ''' </summary>
    Private Sub SureKill(ByVal fn As String)
        Try
            File.Delete(fn)
        Catch ex As Exception

        End Try
    End Sub

End Module

' Stand-in for DrasaZa's full setup (qv73_setup.exe), which cannot be had here. Run with /silent it installs
' itself as DrasaZa 7.3: copies itself as qv70.exe into an install folder, writes HKLM\SOFTWARE\DrasaZa\7
' value dir_install naming that folder, puts "DrasaZa 7.lnk" on the desktop and exits 0.
Module Setup

    Function Main(ByVal args() As String) As Integer
        If Not args.Contains("/silent") Then Return 1
        Dim dir_install As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DrasaZa 7")
        Directory.CreateDirectory(dir_install)
        File.Copy(Reflection.Assembly.GetEntryAssembly().Location, Path.Combine(dir_install, "qv70.exe"), True)
        Using rk As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\DrasaZa\7")
            rk.SetValue("dir_install", dir_install)
        End Using
        File.WriteAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "DrasaZa 7.lnk"), "")
        Return 0
    End Function

End Module

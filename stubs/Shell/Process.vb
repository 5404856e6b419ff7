' STAND-IN for the shell-execute of a web address by System.Diagnostics.Process.Start, which Mono
' breaks on Linux: it throws Win32Exception ("Cannot find the specified file") instead of opening
' the desktop's browser. QuaroNia.vbproj compiles this file into QuaroNia.exe only when it is not
' built on Windows; Visual Basic then takes this type before the imported System.Diagnostics.Process,
' so main_Load's Process.Start(address) runs unchanged and hands the address to the desktop's opener.
Namespace Global.QuaroNia

    Friend Class Process
        Shared Function Start(fileName As String) As Global.System.Diagnostics.Process
            Return Global.System.Diagnostics.Process.Start("xdg-open", fileName)
        End Function
    End Class

End Namespace

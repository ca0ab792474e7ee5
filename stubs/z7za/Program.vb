' Stand-in for 7-Zip's console (z7za.exe): it hands its arguments on to Debian's 7za
' (package p7zip-full), lets 7za write to this program's standard output and error, and ends
' with 7za's exit code.
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim strArgs As String = String.Join(" ", Array.ConvertAll(args, Function(a) """" & a & """"))
        Using p As Process = Process.Start(New ProcessStartInfo("7za", strArgs) With {.UseShellExecute = False})
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function
End Module

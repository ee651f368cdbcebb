' Stand-in for a vendor app and its installer, which are not here. Started with /verysilent it is
' the installer: it copies its own file to UserAppDataLocalDir\NAME\NAME.exe, NAME being its
' assembly name. Started otherwise it is the app: it appends its process id and command line to
' NAME.log beside itself, stays up a few seconds and exits.
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Threading

Module DemoApp

    Sub Main(args As String())
        Dim self = Assembly.GetEntryAssembly()
        Dim name = self.GetName().Name
        If Array.IndexOf(args, "/verysilent") >= 0 Then
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), name)
            Directory.CreateDirectory(folder)
            File.Copy(self.Location, Path.Combine(folder, name & ".exe"), True)
            Return
        End If
        File.AppendAllText(Path.ChangeExtension(self.Location, ".log"), Process.GetCurrentProcess().Id & " " & String.Join(" ", args) & Environment.NewLine)
        Thread.Sleep(3000)
    End Sub

End Module

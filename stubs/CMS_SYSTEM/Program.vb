' Stand-in for the CMS application that the updater installs and starts:
' when started it writes a file "started" beside itself, so that a run or a test sees that it ran.
Imports System.IO

Module Program
    Sub Main()
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "started"), DateTime.Now.ToString("o"))
    End Sub
End Module

' A program for the tests to deliver in an update (PathType 2): it takes two seconds, then writes
' the time it ended to setup-ran.txt in HOME.
Module SetupProgram
    Sub Main()
        System.Threading.Thread.Sleep(2000)
        System.IO.File.WriteAllText(System.IO.Path.Combine(System.Environment.GetEnvironmentVariable("HOME"), "setup-ran.txt"),
                                    System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"))
    End Sub
End Module

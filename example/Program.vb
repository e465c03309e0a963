Imports System.Threading

' Stands for the program that downloads and installs PPM tools: it reports made-up files to the
' dialog and downloads and extracts nothing. Started with the argument "fail", it ends in failure.
Module Program
    Sub Main(args As String())
        Dim form As New Form2()
        AddHandler form.Shown, Sub()
                                   Dim installer As New Thread(Sub() Install(form, Not args.Contains("fail")))
                                   installer.IsBackground = True
                                   installer.Start()
                               End Sub
        Application.Run(form)
    End Sub

    Private Sub Install(form As Form2, success As Boolean)
        Dim files = {("ppm-core", "WebClient"), ("ppm-data", "HttpClient"), ("ppm-docs", "WebRequest")}
        For i = 1 To files.Length
            Dim name = files(i - 1).Item1
            form.UpdateProgress(i * 30 - 15, name, files(i - 1).Item2, $"Downloading {name}", i, files.Length)
            Thread.Sleep(2000)
            form.UpdateProgress(i * 30, name, "Extracting", $"Extracting {name}", i, files.Length)
            Thread.Sleep(2000)
        Next
        ' No file name and no file count: the dialog keeps showing the last file.
        form.UpdateProgress(95, "", "Complete", "Finishing installation", 0, 0)
        Thread.Sleep(1500)
        form.Complete(success)
    End Sub
End Module

' Stand-in for the packaged application: it shows that it started and the folder it runs in.
Module Payload
    Sub Main()
        Microsoft.VisualBasic.MsgBox("Ixratec Places started in " & System.Environment.CurrentDirectory, , "Ixratec Places")
    End Sub
End Module

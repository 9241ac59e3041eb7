' Stand-in for the Virtual Desk program that an update package carries and Live Update starts:
' it only shows that it ran, on the console and in VirtualDesk.log in the folder it runs in.
Module VirtualDesk
    Sub Main()
        Dim sLine As String = "Virtual Desk (stand-in) ran in " & Environment.CurrentDirectory
        Console.WriteLine(sLine)
        IO.File.AppendAllText("VirtualDesk.log", sLine & vbCrLf)
    End Sub
End Module

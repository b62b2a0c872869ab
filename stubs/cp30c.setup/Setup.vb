' Stand-in for updates\cp30c.setup.exe, the product's installer, a host program that is not here.
' It appends the arguments it was given, one run a line, to setup.log in the folder it was started
' from, and exits 0.
Module Setup

    Function Main(args() As String) As Integer
        IO.File.AppendAllText("setup.log", String.Join(" ", args) & vbCrLf)
        Return 0
    End Function

End Module

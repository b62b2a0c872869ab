' Stand-in for IWshRuntimeLibrary, the COM interop of Windows Script Host, which is not here (there
' is no COM). It holds only the members that cp30c calls; Save writes the shortcut as plain text.

Public Class WshShell

    Public Function CreateShortcut(PathLink As String) As Object
        Return New IWshShortcut With {.FullName = PathLink}
    End Function

End Class

' An interface in the interop; a class will do here, as cp30c only casts to it.
Public Class IWshShortcut

    Public Property FullName As String
    Public Property TargetPath As String
    Public Property WindowStyle As Integer
    Public Property Description As String
    Public Property WorkingDirectory As String
    Public Property IconLocation As String
    Public Property Arguments As String

    Public Sub Save()
        IO.File.WriteAllLines(FullName, {
            "TargetPath=" & TargetPath,
            "Arguments=" & Arguments,
            "WorkingDirectory=" & WorkingDirectory,
            "WindowStyle=" & WindowStyle,
            "Description=" & Description,
            "IconLocation=" & IconLocation})
    End Sub

End Class

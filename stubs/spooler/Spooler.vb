' Stand-in for the part of the Windows print spooler that keeps printers and Standard TCP/IP ports
' in the registry, which cpprint's list and listports read. It registers them in Mono's registry:
'   spooler.exe printer NAME DRIVER PORT BINS MEDIA COLOR COLLATE DUPLEX   (lists comma-separated, flags 0 or 1)
'   spooler.exe port NAME
Imports Microsoft.Win32

Module Spooler

    Const PRINTERS As String = "SYSTEM\CurrentControlSet\Control\Print\Printers\"
    Const PORTS As String = "SYSTEM\CurrentControlSet\Control\Print\Monitors\Standard TCP/IP Port\Ports\"

    Function Main(args() As String) As Integer
        If args.Length = 2 AndAlso args(0) = "port" Then
            Registry.LocalMachine.CreateSubKey(PORTS & args(1)).Close()
        ElseIf args.Length = 9 AndAlso args(0) = "printer" Then
            Using spooler As RegistryKey = Registry.LocalMachine.CreateSubKey(PRINTERS & args(1) & "\DsSpooler")
                spooler.SetValue("driverName", args(2), RegistryValueKind.String)
                spooler.SetValue("portName", {args(3)}, RegistryValueKind.MultiString)
            End Using
            Using driver As RegistryKey = Registry.LocalMachine.CreateSubKey(PRINTERS & args(1) & "\DsDriver")
                driver.SetValue("printBinNames", args(4).Split(","c), RegistryValueKind.MultiString)
                driver.SetValue("printMediaSupported", args(5).Split(","c), RegistryValueKind.MultiString)
                driver.SetValue("printColor", {CByte(args(6))}, RegistryValueKind.Binary)
                driver.SetValue("printCollate", {CByte(args(7))}, RegistryValueKind.Binary)
                driver.SetValue("printDuplexSupported", {CByte(args(8))}, RegistryValueKind.Binary)
            End Using
        Else
            Console.Error.WriteLine("usage: spooler.exe printer NAME DRIVER PORT BINS MEDIA COLOR COLLATE DUPLEX | port NAME")
            Return 1
        End If
        Return 0
    End Function

End Module

' Stand-in for what starts the program on Windows: runs the program's exe (the first argument) in
' an AppDomain of its own, as when started directly, with the DataReceivedPump running beside it.
' When its standard input ends, it closes the program's forms.
Imports System.IO

Module Runner
    <STAThread>
    Function Main(args As String()) As Integer
        Dim exe = Path.GetFullPath(args(0))
        Dim setup As New AppDomainSetup()
        setup.ApplicationBase = Path.GetDirectoryName(exe) & "/"
        setup.ConfigurationFile = exe & ".config"
        Dim program = AppDomain.CreateDomain("wattmeter", Nothing, setup)
        Dim pump = CType(program.CreateInstanceFromAndUnwrap(GetType(DataReceivedPump).Assembly.Location, GetType(DataReceivedPump).FullName), DataReceivedPump)
        pump.Start()
        Dim closer As New Threading.Thread(
            Sub()
                Console.In.ReadToEnd()
                pump.CloseForms()
            End Sub)
        closer.IsBackground = True
        closer.Start()
        Return program.ExecuteAssembly(exe, args.Skip(1).ToArray())
    End Function
End Module

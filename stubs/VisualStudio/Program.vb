' A plain stand-in of the Visual Studio IDE: starts the add-in that a .AddIn file names, shows its
' menus and runs the commands typed on standard input, as the IDE's Command Window takes them.
' Usage: mono VisualStudio.exe PATH/VBVSAddmin.AddIn [LocaleID]

Module Program

    Sub Main(args() As String)
        Dim addInFile As String = Path.GetFullPath(args(0))
        Dim ns As XNamespace = "http://schemas.microsoft.com/AutomationExtensibility"
        Dim entry As XElement = XDocument.Load(addInFile).Root.Element(ns + "Addin")
        Dim assembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(addInFile), entry.Element(ns + "Assembly").Value))
        Dim instance As Object = assembly.CreateInstance(entry.Element(ns + "FullClassName").Value)
        Dim addIn As Extensibility.IDTExtensibility2 = CType(instance, Extensibility.IDTExtensibility2)
        Dim target As EnvDTE.IDTCommandTarget = CType(instance, EnvDTE.IDTCommandTarget)
        Dim ide As New Ide(If(args.Length > 1, CInt(args(1)), 1033))
        Dim custom As Array = New Object() {}

        ' Real Visual Studio connects with UISetup only on the first load after CommandPreload is
        ' set and later loads use Startup, but this stub picks UISetup on every run while
        ' CommandPreload is 1.
        ide.Connect(addIn, If(entry.Element(ns + "CommandPreload").Value = "1", Extensibility.ext_ConnectMode.ext_cm_UISetup, Extensibility.ext_ConnectMode.ext_cm_Startup))
        addIn.OnAddInsUpdate(custom)
        addIn.OnStartupComplete(custom)

        For Each barName As String In {"Tools", "Edit", "Code Window"}
            Console.WriteLine(barName & ":")
            For Each control As Control In ide.Bars(barName).Controls
                Console.WriteLine("  " & control.Caption & If(control.CommandName Is Nothing, "", " (" & QueryStatus(target, control.CommandName) & ")"))
            Next
        Next

        Dim commandName As String = Console.ReadLine()
        Do While commandName IsNot Nothing
            If QueryStatus(target, commandName) = "Enabled" Then
                Dim handled As Boolean
                target.Exec(commandName, EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled)
                Console.WriteLine(commandName & If(handled, " was handled", " was not handled"))
            Else
                Console.WriteLine(commandName & " is not available")
            End If
            commandName = Console.ReadLine()
        Loop

        addIn.OnBeginShutdown(custom)
        addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
    End Sub

    ' The command's status as QueryStatus reports it: Enabled, Disabled or Unsupported.
    Private Function QueryStatus(target As EnvDTE.IDTCommandTarget, commandName As String) As String
        Dim status As EnvDTE.vsCommandStatus = EnvDTE.vsCommandStatus.vsCommandStatusUnsupported
        target.QueryStatus(commandName, EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        If (status And EnvDTE.vsCommandStatus.vsCommandStatusEnabled) <> 0 Then Return "Enabled"
        Return If((status And EnvDTE.vsCommandStatus.vsCommandStatusSupported) <> 0, "Disabled", "Unsupported")
    End Function

End Module

''' <summary>
''' Tests the add-in's Connect class only through its IDTCommandTarget side, with no IDE.
''' QueryStatus is checked on three command names and Exec on three pairs of name and execute
''' option. xUnit builds a new test class, and so a new Connect, for each case.
''' </summary>
Public Class CommandTargetTests

    Private ReadOnly target As EnvDTE.IDTCommandTarget = New Connect()

    <Fact>
    Public Sub QueryStatusEnablesOnlyTheAddInsCommands()
        Dim status As EnvDTE.vsCommandStatus
        target.QueryStatus("VBVSAddmin.Connect.VBVSAddmin", EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(EnvDTE.vsCommandStatus.vsCommandStatusEnabled Or EnvDTE.vsCommandStatus.vsCommandStatusSupported, status)

        target.QueryStatus("VBVSAddmin.Connect.Test", EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(EnvDTE.vsCommandStatus.vsCommandStatusEnabled Or EnvDTE.vsCommandStatus.vsCommandStatusSupported, status)

        ' status still holds Enabled|Supported from the call above, so this assert passes only if
        ' QueryStatus writes Unsupported back through the ByRef argument.
        target.QueryStatus("VBVSAddmin.Connect.Other", EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(EnvDTE.vsCommandStatus.vsCommandStatusUnsupported, status)
    End Sub

    <Theory>
    <InlineData("VBVSAddmin.Connect.VBVSAddmin", EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault, True)>
    <InlineData("VBVSAddmin.Connect.Test", EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault, False)>
    <InlineData("VBVSAddmin.Connect.VBVSAddmin", EnvDTE.vsCommandExecOption.vsCommandExecOptionShowHelp, False)>
    Public Sub ExecHandlesOnlyTheVBVSAddminCommandByDefault(commandName As String, executeOption As EnvDTE.vsCommandExecOption, expected As Boolean)
        ' Starting handled at the opposite of expected makes the assert fail unless Exec itself
        ' sets it.
        Dim handled As Boolean = Not expected
        target.Exec(commandName, executeOption, Nothing, Nothing, handled)
        Assert.Equal(expected, handled)
    End Sub

End Class

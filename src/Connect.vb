Imports System.Windows.Forms

Public Class Connect
	Implements Extensibility.IDTExtensibility2
	Implements EnvDTE.IDTCommandTarget

	Private _applicationObject As EnvDTE80.DTE2
	Private _addInInstance As EnvDTE.AddIn
    Dim testCommand As EnvDTE.Command

    ''' <summary>
    ''' Holds every control that AddControls places on the Edit and context menus.
    ''' </summary>
    Private controls As New List(Of Microsoft.VisualStudio.CommandBars.CommandBarControl)
    Shared contextGuids() As Object = New Object() {}
    ''' <summary>
    ''' Each name here must be an existing command bar. The Test control is placed after its Copy
    ''' item, or at the top if it has none.
    ''' </summary>
    Shared contextMenuNames() As String = New String() {"Code Window"}

    Private Sub AddControls()

        Dim vsCommandBars As Microsoft.VisualStudio.CommandBars.CommandBars = _
            _applicationObject.CommandBars

        ' Get the Edit menu
        Dim edit As Microsoft.VisualStudio.CommandBars.CommandBarPopup = _
            vsCommandBars("MenuBar").Controls("Edit")

        ' Place the command on the Edit menu, right after the Copy item
        Dim position As Integer = FindCopyOnCommandBar("Edit") + 1

        ' The position is one past Copy. For example, if Copy is control 5, the new control is
        ' inserted at 6 and Copy keeps its place.
        controls.Add(testCommand.AddControl(edit.CommandBar, position))

        ' Add the command (after the Copy item) to each context menu
        For Each contextMenuName As String In contextMenuNames
            position = FindCopyOnCommandBar(contextMenuName) + 1
            controls.Add(testCommand.AddControl(vsCommandBars(contextMenuName), position))
        Next
    End Sub

    Private Sub AddCommands()

        ' Add a command to the Commands collection:
        testCommand = AddCommand("VBVSAddmin.Connect.Test", "Test", "Test", "Test", 19)

    End Sub

    Private Function AddCommand(ByVal fullCommandName As String, _
                                ByVal partialCommandName As String, _
                                ByVal buttonText As String, _
                                ByVal tooltip As String, _
                                ByVal icon As String) As EnvDTE.Command

        ' Looking the command up first means an existing command with this name is returned
        ' instead of being added a second time.
        Dim result As EnvDTE.Command = FindCommand(fullCommandName)

        If result Is Nothing Then

            ' The shared empty contextGuids array gives the command no context GUIDs. It is
            ' created as supported and enabled.
            result = CType(_applicationObject.Commands, EnvDTE80.Commands2).AddNamedCommand2(Me._addInInstance, _
                     partialCommandName, buttonText, tooltip, True, icon, Connect.contextGuids, _
                     EnvDTE.vsCommandStatus.vsCommandStatusSupported Or EnvDTE.vsCommandStatus.vsCommandStatusEnabled, _
                     EnvDTE80.vsCommandStyle.vsCommandStylePictAndText, _
                     EnvDTE80.vsCommandControlType.vsCommandControlTypeButton)

        End If

        Return result

    End Function

    Private Function FindCommand(ByVal name As String) As EnvDTE.Command

        For Each command As EnvDTE.Command In _applicationObject.Commands
            If command.Name = name Then
                Return command
            End If
        Next

        Return Nothing

    End Function

    Private Function FindCopyOnCommandBar(ByVal commandBarName As String) As Integer
        Dim vsCommandBars As Microsoft.VisualStudio.CommandBars.CommandBars = _
            _applicationObject.CommandBars

        ' Command bar controls are indexed from 1, not 0.
        For i As Integer = 1 To vsCommandBars(commandBarName).Controls.Count

            ' Accelerator ampersands are removed before comparing, so a caption of "&Copy" still
            ' matches "Copy".
            If vsCommandBars(commandBarName).Controls(i).Caption.Replace("&", "") = "Copy" Then
                Return i
            End If
        Next

        ' Zero means no Copy item was found. Callers add 1, so the new control then goes to
        ' position 1, the top of the bar.
        Return 0
    End Function

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
		_applicationObject = CType(application, EnvDTE80.DTE2)
		_addInInstance = CType(addInInst, EnvDTE.AddIn)
		' Commands and menu controls are created only in the UI setup connect mode, not on every
		' load.
		If connectMode = Extensibility.ext_ConnectMode.ext_cm_UISetup Then
            Dim commands As EnvDTE80.Commands2 = CType(_applicationObject.Commands, EnvDTE80.Commands2)
            Dim toolsMenuName As String

            Try
                'If you would like to move the command to a different menu, change the word "Tools" to the 
                '  English version of the menu. This code will take the culture, append on the name of the menu
                '  then add the command to that menu. You can find a list of all the top-level menus in the file
                '  CommandBar.resx.
                Dim resourceManager As System.Resources.ResourceManager = New System.Resources.ResourceManager("VBVSAddmin.CommandBar", System.Reflection.Assembly.GetExecutingAssembly())
                Dim cultureInfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(_applicationObject.LocaleID)

                ' The resource key is the two-letter language plus "Tools". For LocaleID 1033 the
                ' culture is en-US, so the key is "enTools". GetString gives Nothing for a missing key.
                toolsMenuName = If(resourceManager.GetString(String.Concat(cultureInfo.TwoLetterISOLanguageName, "Tools")), "Tools")
            Catch e As System.Exception
                'We tried to find a localized version of the word Tools, but one was not found.
                '  Default to the en-US word, which may work for the current culture.
                toolsMenuName = "Tools"
            End Try

            'Place the command on the tools menu.
            'Find the MenuBar command bar, which is the top-level command bar holding all the main menu items:
            Dim commandBars As Microsoft.VisualStudio.CommandBars.CommandBars = CType(_applicationObject.CommandBars, Microsoft.VisualStudio.CommandBars.CommandBars)
            Dim menuBarCommandBar As Microsoft.VisualStudio.CommandBars.CommandBar = commandBars.Item("MenuBar")

            'Find the Tools command bar on the MenuBar command bar:
            Dim toolsControl As Microsoft.VisualStudio.CommandBars.CommandBarControl = menuBarCommandBar.Controls.Item(toolsMenuName)
            Dim toolsPopup As Microsoft.VisualStudio.CommandBars.CommandBarPopup = CType(toolsControl, Microsoft.VisualStudio.CommandBars.CommandBarPopup)

            'This try/catch block can be duplicated if you wish to add multiple commands to be handled by your Add-in,
            '  just make sure you also update the QueryStatus/Exec method to include the new command names.
            Try
                'Add a command to the Commands collection:
                Dim command As EnvDTE.Command = commands.AddNamedCommand2(_addInInstance, "VBVSAddmin", "VBVSAddmin", "Executes the command for VBVSAddmin", True, 59, Nothing, EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled, EnvDTE80.vsCommandStyle.vsCommandStylePictAndText, EnvDTE80.vsCommandControlType.vsCommandControlTypeButton)

                'Add a control for the command to the tools menu:
                command.AddControl(toolsPopup.CommandBar, 1)
                ' AddCommands must run before AddControls, because AddControls places testCommand.
                ' Both sit inside this Try, so an ArgumentException from the Tools command above
                ' skips them as well.
                AddCommands()
                AddControls()
            Catch argumentException As System.ArgumentException
                'If we are here, then the exception is probably because a command with that name
                '  already exists. If so there is no need to recreate the command and we can 
                '  safely ignore the exception.
            End Try
		End If
	End Sub

	Public Sub OnDisconnection(ByVal disconnectMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
	End Sub

	Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
	End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        ' This runs once the IDE has finished starting and shows a modal message box.
        MessageBox.Show("HI")
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
	End Sub

	Public Sub QueryStatus(ByVal commandName As String, ByVal neededText As EnvDTE.vsCommandStatusTextWanted, ByRef status As EnvDTE.vsCommandStatus, ByRef commandText As Object) Implements EnvDTE.IDTCommandTarget.QueryStatus
		If neededText = EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
			' The add-in's two full names (add-in, class, command) are enabled, so the Test controls on
			' the Edit and context menus can be used. Every other command name is reported as unsupported.
			If commandName = "VBVSAddmin.Connect.VBVSAddmin" OrElse commandName = "VBVSAddmin.Connect.Test" Then
				status = CType(EnvDTE.vsCommandStatus.vsCommandStatusEnabled + EnvDTE.vsCommandStatus.vsCommandStatusSupported, EnvDTE.vsCommandStatus)
			Else
				status = EnvDTE.vsCommandStatus.vsCommandStatusUnsupported
			End If
		End If
	End Sub

	Public Sub Exec(ByVal commandName As String, ByVal executeOption As EnvDTE.vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements EnvDTE.IDTCommandTarget.Exec
		' Commands start as not handled, so any name other than the one below is left for the IDE
		' to process.
		handled = False
		If executeOption = EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault Then
			If commandName = "VBVSAddmin.Connect.VBVSAddmin" Then
				handled = True
			End If
		End If
	End Sub
End Class

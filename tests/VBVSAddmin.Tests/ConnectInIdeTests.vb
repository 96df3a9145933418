''' <summary>
''' Connects the add-in to a fresh stub Ide in each test and checks which commands it registers and
''' where their controls land in the Tools, Edit and Code Window bars. Some tests first change a bar
''' or the command list to steer where the add-in places things.
''' </summary>
Public Class ConnectInIdeTests

    ''' <summary>
    ''' Joins a bar's captions in bar order, such as &amp;Undo|Cu&amp;t|&amp;Copy|Test|&amp;Paste,
    ''' so a whole bar compares as one string.
    ''' </summary>
    Private Shared Function Captions(ide As Ide, barName As String) As String
        Return String.Join("|", ide.Bars(barName).Controls.ConvertAll(Function(control) control.Caption))
    End Function

    Private Shared Sub AssertCommandsPlaced(ide As Ide)
        ' Sorting the names makes this check independent of the order in which the add-in adds its
        ' two commands.
        Assert.Equal("VBVSAddmin.Connect.Test|VBVSAddmin.Connect.VBVSAddmin", String.Join("|", ide.Commands.Items.ConvertAll(Function(command) command.Name).OrderBy(Function(name) name)))
        Assert.Equal("VBVSAddmin|&Options...", Captions(ide, "Tools"))
        Assert.Equal("&Undo|Cu&t|&Copy|Test|&Paste", Captions(ide, "Edit"))
        Assert.Equal("Cu&t|&Copy|Test|&Paste", Captions(ide, "Code Window"))
    End Sub

    <Fact>
    Public Sub UISetupPlacesVBVSAddminOnToolsAndTestAfterCopy()
        Dim ide As New Ide(1033)
        ide.Connect(New Connect(), ext_ConnectMode.ext_cm_UISetup)
        AssertCommandsPlaced(ide)
    End Sub

    <Fact>
    Public Sub UISetupPlacesTestAtTheTopOfABarWithNoCopy()
        Dim ide As New Ide(1033)
        ' Leaves Code Window with only &Paste, so there is no &Copy for Test to follow.
        ide.AddBar("Code Window", "&Paste")
        ide.Connect(New Connect(), ext_ConnectMode.ext_cm_UISetup)
        Assert.Equal("Test|&Paste", Captions(ide, "Code Window"))
    End Sub

    <Fact>
    Public Sub UISetupAgainAddsNothingTwice()
        Dim ide As New Ide(1033)
        ide.Connect(New Connect(), ext_ConnectMode.ext_cm_UISetup)
        ' The stub's CommandList.Add throws on a name it already holds, and each control must
        ' appear exactly once, so the second setup may add neither.
        ide.Connect(New Connect(), ext_ConnectMode.ext_cm_UISetup)
        AssertCommandsPlaced(ide)
    End Sub

    <Fact>
    Public Sub UISetupReusesAnExistingTestCommand()
        Dim ide As New Ide(1033)
        ide.Commands.Add("VBVSAddmin.Connect.Test", "Test")
        ide.Connect(New Connect(), ext_ConnectMode.ext_cm_UISetup)
        AssertCommandsPlaced(ide)
    End Sub

    <Theory>
    <InlineData(9999, ext_ConnectMode.ext_cm_UISetup, "VBVSAddmin|&Options...")>
    <InlineData(1036, ext_ConnectMode.ext_cm_UISetup, "VBVSAddmin|&Options...")>
    <InlineData(1033, ext_ConnectMode.ext_cm_Startup, "&Options...")>
    Public Sub ToolsMenuAfterConnecting(localeID As Integer, mode As ext_ConnectMode, expected As String)
        Dim ide As New Ide(localeID)
        ide.Connect(New Connect(), mode)
        Assert.Equal(expected, Captions(ide, "Tools"))
    End Sub

    <Fact>
    Public Sub StartupCompleteShowsAMessageBox()
        Dim shown As Boolean = False
        ' Windows Forms timer ticks come through the message loop that runs while
        ' OnStartupComplete blocks, and closing the open form lets the call return.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   If System.Windows.Forms.Application.OpenForms.Count = 0 Then Return
                                   shown = True
                                   System.Windows.Forms.Application.OpenForms(0).Close()
                               End Sub
        timer.Start()
        Dim connect As New Connect()
        connect.OnStartupComplete(Nothing)
        timer.Stop()
        Assert.True(shown)
    End Sub

End Class

' A plain stand-in of the Visual Studio IDE: the commands and command bars that an add-in sees
' through EnvDTE80.DTE2, made with Castle DynamicProxy. Only the members called here are answered.

' One part of the IDE: answers, by member name, the calls made on the proxies that it backs.
Public MustInherit Class Part
    Implements IInterceptor

    Private Shared ReadOnly generator As New ProxyGenerator()

    Public Sub Intercept(invocation As IInvocation) Implements IInterceptor.Intercept
        invocation.ReturnValue = Answer(invocation.Method.Name, invocation.Arguments)
        If invocation.ReturnValue Is Nothing Then Throw New NotImplementedException(invocation.Method.Name)
    End Sub

    Protected MustOverride Function Answer(member As String, arguments() As Object) As Object

    Protected Function MakeProxy(Of T)() As T
        Return CType(generator.CreateInterfaceProxyWithoutTarget(GetType(T), Me), T)
    End Function
End Class

' DTE2 and its CommandBars.
Public Class Ide
    Inherits Part

    Public ReadOnly LocaleID As Integer
    Public ReadOnly Commands As New CommandList()
    Public ReadOnly Bars As New Dictionary(Of String, Bar)
    Public ReadOnly DTE As EnvDTE80.DTE2 = MakeProxy(Of EnvDTE80.DTE2)()
    Private ReadOnly commandBars As CommandBars = MakeProxy(Of CommandBars)()

    Public Sub New(localeID As Integer)
        Me.LocaleID = localeID
        Dim menuBar As Bar = AddBar("MenuBar")
        menuBar.Controls.Add(New Control("Edit", AddBar("Edit", "&Undo", "Cu&t", "&Copy", "&Paste")))
        menuBar.Controls.Add(New Control("Tools", AddBar("Tools", "&Options...")))
        AddBar("Code Window", "Cu&t", "&Copy", "&Paste")
    End Sub

    ' Adds a bar of plain controls with these captions, in place of any bar of that name.
    Public Function AddBar(name As String, ParamArray captions() As String) As Bar
        Bars(name) = New Bar()
        For Each caption As String In captions
            Bars(name).Controls.Add(New Control(caption))
        Next
        Return Bars(name)
    End Function

    ' Connects an add-in as the IDE does, with an AddIn whose ProgID is the add-in's class name.
    Public Sub Connect(addIn As Extensibility.IDTExtensibility2, mode As Extensibility.ext_ConnectMode)
        addIn.OnConnection(DTE, mode, New AddInEntry(addIn.GetType().FullName).Proxy, New Object() {})
    End Sub

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        Select Case member
            Case "get_LocaleID" : Return LocaleID
            Case "get_Commands" : Return Commands.Proxy
            Case "get_CommandBars" : Return commandBars
            Case "get_Item" : Return Bars(CStr(arguments(0))).Proxy
        End Select
        Return Nothing
    End Function
End Class

' The add-in as the IDE knows it, by its ProgID.
Public Class AddInEntry
    Inherits Part

    Public ReadOnly ProgID As String
    Public ReadOnly Proxy As EnvDTE.AddIn = MakeProxy(Of EnvDTE.AddIn)()

    Public Sub New(progID As String)
        Me.ProgID = progID
    End Sub

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        Return If(member = "get_ProgID", ProgID, Nothing)
    End Function
End Class

' Commands2: each command is named by its add-in's ProgID, a dot and its own name.
Public Class CommandList
    Inherits Part

    Public ReadOnly Items As New List(Of Command)
    Public ReadOnly Proxy As EnvDTE80.Commands2 = MakeProxy(Of EnvDTE80.Commands2)()

    Public Function Add(name As String, buttonText As String) As Command
        If Items.Exists(Function(command) command.Name = name) Then
            Throw New ArgumentException("A command named " & name & " already exists.")
        End If
        Items.Add(New Command(name, buttonText))
        Return Items(Items.Count - 1)
    End Function

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        Select Case member
            Case "AddNamedCommand2"
                Return Add(CType(arguments(0), EnvDTE.AddIn).ProgID & "." & CStr(arguments(1)), CStr(arguments(2))).Proxy
            Case "GetEnumerator"
                Return Items.ConvertAll(Function(command) command.Proxy).GetEnumerator()
        End Select
        Return Nothing
    End Function
End Class

' A named command, whose controls are captioned with its button text.
Public Class Command
    Inherits Part

    Public ReadOnly Name As String
    Public ReadOnly ButtonText As String
    Public ReadOnly Proxy As EnvDTE.Command = MakeProxy(Of EnvDTE.Command)()

    Public Sub New(name As String, buttonText As String)
        Me.Name = name
        Me.ButtonText = buttonText
    End Sub

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        Select Case member
            Case "get_Name" : Return Name
            Case "AddControl"
                Dim control As New Control(ButtonText, commandName:=Name)
                Dim bar As Bar = CType(CType(arguments(0), IProxyTargetAccessor).GetInterceptors()(0), Bar)
                bar.Controls.Insert(CInt(arguments(1)) - 1, control)
                Return control.Proxy
        End Select
        Return Nothing
    End Function
End Class

' A command bar, whose controls are counted from 1 or found by caption.
Public Class Bar
    Inherits Part

    Public ReadOnly Controls As New List(Of Control)
    Public ReadOnly Proxy As CommandBar = MakeProxy(Of CommandBar)()
    Private ReadOnly controlsProxy As CommandBarControls = MakeProxy(Of CommandBarControls)()

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        Select Case member
            Case "get_Controls" : Return controlsProxy
            Case "get_Count" : Return Controls.Count
            Case "get_Item"
                If TypeOf arguments(0) Is String Then Return Controls.Find(Function(control) control.Caption = CStr(arguments(0))).Proxy
                Return Controls(CInt(arguments(0)) - 1).Proxy
        End Select
        Return Nothing
    End Function
End Class

' A control: a popup where it opens a bar, and of a command where it has one.
Public Class Control
    Inherits Part

    Public ReadOnly Caption As String
    Public ReadOnly Popup As Bar
    Public ReadOnly CommandName As String
    Public ReadOnly Proxy As CommandBarControl

    Public Sub New(caption As String, Optional popup As Bar = Nothing, Optional commandName As String = Nothing)
        Me.Caption = caption
        Me.Popup = popup
        Me.CommandName = commandName
        Proxy = If(popup Is Nothing, MakeProxy(Of CommandBarControl)(), MakeProxy(Of CommandBarPopup)())
    End Sub

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        Select Case member
            Case "get_Caption" : Return Caption
            Case "get_CommandBar" : Return Popup.Proxy
        End Select
        Return Nothing
    End Function
End Class

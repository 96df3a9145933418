' A plain stand-in of the Visual Studio IDE: the commands and command bars that an add-in sees
' through EnvDTE80.DTE2, made with Castle DynamicProxy. Only the members that the add-in and this
' stand-in call are answered.

''' <summary>
''' One part of the IDE: answers, by member name, the calls made on the proxies that it backs.
''' </summary>
Public MustInherit Class Part
    Implements IInterceptor

    Private Shared ReadOnly generator As New ProxyGenerator()

    Public Sub Intercept(invocation As IInvocation) Implements IInterceptor.Intercept
        invocation.ReturnValue = Answer(invocation.Method.Name, invocation.Arguments)
    End Sub

    Protected MustOverride Function Answer(member As String, arguments() As Object) As Object

    Protected Function MakeProxy(Of T)() As T
        Return CType(generator.CreateInterfaceProxyWithoutTarget(GetType(T), Me), T)
    End Function

    Protected Shared Function PartOf(Of T As Part)(proxy As Object) As T
        Return CType(CType(proxy, IProxyTargetAccessor).GetInterceptors()(0), T)
    End Function

    Protected Shared Function NotAnswered(member As String) As Exception
        Return New NotImplementedException("The IDE stand-in does not answer " & member)
    End Function
End Class

''' <summary>
''' The IDE: DTE2, its Commands2 and its CommandBars.
''' </summary>
Public Class Ide
    Inherits Part

    Public ReadOnly LocaleID As Integer
    Public ReadOnly Commands As New CommandList()
    Public ReadOnly Bars As New Dictionary(Of String, Bar)
    Public ReadOnly DTE As EnvDTE80.DTE2

    Public Sub New(localeID As Integer)
        Me.LocaleID = localeID
        Dim menuBar As Bar = AddBar("MenuBar")
        menuBar.Controls.Add(New Control("Edit", AddBar("Edit", "&Undo", "Cu&t", "&Copy", "&Paste")))
        menuBar.Controls.Add(New Control("Tools", AddBar("Tools", "&Options...")))
        AddBar("Code Window", "Cu&t", "&Copy", "&Paste")
        DTE = MakeProxy(Of EnvDTE80.DTE2)()
    End Sub

    ''' <summary>
    ''' Adds a bar of plain controls with these captions, in place of any bar of the same name.
    ''' </summary>
    Public Function AddBar(name As String, ParamArray captions() As String) As Bar
        Bars(name) = New Bar(name)
        For Each caption As String In captions
            Bars(name).Controls.Add(New Control(caption))
        Next
        Return Bars(name)
    End Function

    ''' <summary>
    ''' Connects an add-in as the IDE does, handing it an AddIn whose ProgID is its class's name.
    ''' </summary>
    Public Sub Connect(addIn As Extensibility.IDTExtensibility2, mode As Extensibility.ext_ConnectMode)
        Dim custom As Array = New Object() {}
        addIn.OnConnection(DTE, mode, New AddInEntry(addIn.GetType().FullName).Proxy, custom)
    End Sub

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        Select Case member
            Case "get_LocaleID" : Return LocaleID
            Case "get_Commands" : Return Commands.Proxy
            Case "get_CommandBars" : Return MakeProxy(Of CommandBars)()
            Case "get_Item" : Return Bars(CStr(arguments(0))).Proxy
        End Select
        Throw NotAnswered(member)
    End Function
End Class

''' <summary>
''' The add-in as the IDE knows it, by its ProgID.
''' </summary>
Public Class AddInEntry
    Inherits Part

    Public ReadOnly ProgID As String
    Public ReadOnly Proxy As EnvDTE.AddIn

    Public Sub New(progID As String)
        Me.ProgID = progID
        Proxy = MakeProxy(Of EnvDTE.AddIn)()
    End Sub

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        If member = "get_ProgID" Then Return ProgID
        Throw NotAnswered(member)
    End Function
End Class

''' <summary>
''' Commands2: the named commands, each named by its add-in's ProgID, a dot and its own name.
''' </summary>
Public Class CommandList
    Inherits Part

    Public ReadOnly Items As New List(Of Command)
    Public ReadOnly Proxy As EnvDTE80.Commands2

    Public Sub New()
        Proxy = MakeProxy(Of EnvDTE80.Commands2)()
    End Sub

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
                Dim name As String = CType(arguments(0), EnvDTE.AddIn).ProgID & "." & CStr(arguments(1))
                Return Add(name, CStr(arguments(2))).Proxy
            Case "GetEnumerator"
                Return Items.ConvertAll(Function(command) command.Proxy).GetEnumerator()
        End Select
        Throw NotAnswered(member)
    End Function
End Class

''' <summary>
''' A named command, which places controls captioned with its button text.
''' </summary>
Public Class Command
    Inherits Part

    Public ReadOnly Name As String
    Public ReadOnly ButtonText As String
    Public ReadOnly Proxy As EnvDTE.Command

    Public Sub New(name As String, buttonText As String)
        Me.Name = name
        Me.ButtonText = buttonText
        Proxy = MakeProxy(Of EnvDTE.Command)()
    End Sub

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        Select Case member
            Case "get_Name" : Return Name
            Case "AddControl"
                Dim control As New Control(ButtonText, commandName:=Name)
                PartOf(Of Bar)(arguments(0)).Controls.Insert(CInt(arguments(1)) - 1, control)
                Return control.Proxy
        End Select
        Throw NotAnswered(member)
    End Function
End Class

''' <summary>
''' A command bar and its controls, counted from 1 or found by caption.
''' </summary>
Public Class Bar
    Inherits Part

    Public ReadOnly Name As String
    Public ReadOnly Controls As New List(Of Control)
    Public ReadOnly Proxy As CommandBar

    Public Sub New(name As String)
        Me.Name = name
        Proxy = MakeProxy(Of CommandBar)()
    End Sub

    Protected Overrides Function Answer(member As String, arguments() As Object) As Object
        Select Case member
            Case "get_Name" : Return Name
            Case "get_Controls" : Return MakeProxy(Of CommandBarControls)()
            Case "get_Count" : Return Controls.Count
            Case "get_Item"
                If TypeOf arguments(0) Is String Then
                    Return Controls.Find(Function(control) control.Caption = CStr(arguments(0))).Proxy
                End If
                Return Controls(CInt(arguments(0)) - 1).Proxy
        End Select
        Throw NotAnswered(member)
    End Function
End Class

''' <summary>
''' A control: a popup where it opens a bar, else a button, of a command where it has one.
''' </summary>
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
        Throw NotAnswered(member)
    End Function
End Class

Imports System.IO
Imports System.Reflection
Imports GTA

''' <summary>
''' The mod started in this process through the host stand-in, as README's start command starts it:
''' the host loads App.dll and creates its scripts; Run gives it the host's commands and answers what
''' the host printed meanwhile.
''' </summary>
Public Class ModRun

    Private ReadOnly _output As New StringWriter()

    Public Sub New()
        Console.SetOut(_output)
        Host.Program.Scripts.Clear()
        Host.Program.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.dll"))
    End Sub

    Public ReadOnly Property Output As String
        Get
            Return _output.ToString()
        End Get
    End Property

    Public Function Run(ParamArray commands As String()) As String
        Dim start As Integer = _output.GetStringBuilder().Length
        For Each command As String In commands
            Host.Program.RunCommand(command)
        Next
        Return _output.ToString().Substring(start)
    End Function

    Public ReadOnly Property Companion As App.CompanionScript
        Get
            Return Host.Program.Scripts.OfType(Of App.CompanionScript)().Single()
        End Get
    End Property

    ''' <summary>
    ''' Begins a try behind the licence check: the running ActionSettings gets the result that an
    ''' accepted key leaves (the server's answer is a hidden string), and the main menu's page the label
    ''' that the menu checks look for. This is the test's own call, by reflection; nothing the program offers.
    ''' </summary>
    Public Sub BeginBehindLicence()
        Dim hud As Object = Field(Nothing, "_hud", GetType(App.CompanionScript))
        SetField(hud, "PreviousValue", Localization.StringTable.GetString(43432))
        hud.GetType().GetMethod("LoadSettings", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(hud, New Object() {False})
        ' An accepted key renames the items labelled 1004 to 4202 (and 43918 to 43938) in the menus the panel holds.
        For Each menu As Overlay.Menu In DirectCast(Field(hud, "_entries"), IEnumerable(Of Overlay.Menu))
            For Each item As Overlay.Menu.MenuItem In menu.Pages.SelectMany(Function(p) p.Items).Concat(menu.Options)
                If CStr(item.Label) = Localization.StringTable.GetText(1004) Then item.Text = Localization.StringTable.GetText(4202)
                If CStr(item.Label) = Localization.StringTable.GetText(43918) Then item.Text = Localization.StringTable.GetText(43938)
            Next
        Next
        Dim page As Overlay.Menu.MenuPage = Field(Field(Companion, "Context"), "_currentPage")
        If page.FindChildByName(Localization.StringTable.GetText(4202)) Is Nothing Then page.Items.Add(New Overlay.Menu.MenuItem(Localization.StringTable.GetText(4202), ""))
    End Sub

    ''' <summary>A field of an object of the mod (or a Shared field, with the type given), read by reflection.</summary>
    Public Shared Function Field(target As Object, name As String, Optional type As Type = Nothing) As Object
        Return FindField(If(type, target.GetType()), name).GetValue(target)
    End Function

    Public Shared Sub SetField(target As Object, name As String, value As Object, Optional type As Type = Nothing)
        FindField(If(type, target.GetType()), name).SetValue(target, value)
    End Sub

    Private Shared Function FindField(type As Type, name As String) As FieldInfo
        Dim t As Type = type
        While t IsNot Nothing
            Dim f As FieldInfo = t.GetField(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
            If f IsNot Nothing Then Return f
            t = t.BaseType
        End While
        Throw New MissingFieldException(type.FullName, name)
    End Function

End Class

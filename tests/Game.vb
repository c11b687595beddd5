Imports System.IO
Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The start program's host with the built script installed, in an application domain of its own so
''' that each test starts the script fresh. Commands are the start program's; Peek and Poke reach the
''' script's fields by a dotted path from the script class or a module.
''' </summary>
Public Class Game
    Implements IDisposable

    ''' <summary>A version 1 and a version 2 suit that keep the player's model, both on the hotkey F5.</summary>
    Public Const V1Suit As String = "[general]" & vbLf & "name=V1" & vbLf & "model=player" & vbLf & "hotkey=F5"
    Public Const V2Suit As String = "[general]" & vbLf & "name=V2" & vbLf & "model=player" & vbLf & "version=2" & vbLf & "hotkey=F5"

    ''' <summary>A game with the first suit on, put on from the menu (the default suit when none is given).</summary>
    Public Shared Function Suited(ParamArray suits As String()) As Game
        Dim g As New Game(suits)
        g.Run("menu", "wait 1100", "key Down", "key Return", "wait 1500")
        Return g
    End Function

    ''' <summary>A game with the suit put on by its hotkey, the sounds given in place and a ped 3 m away to hit the player.</summary>
    Public Shared Function SuitedByHotkey(suit As String, ParamArray wavs As String()) As Game
        Dim g As New Game(suit)
        g.Wav(wavs)
        g.Run("key F5", "spawn ped a_m_y_business_01 3 0 0", "wait 100")
        Return g
    End Function

    Private ReadOnly domain As AppDomain
    Private ReadOnly runner As Runner
    Public ReadOnly Dir As String
    ''' <summary>What was printed while the script started.</summary>
    Public ReadOnly Started As String

    Public Sub New(ParamArray suitFiles As String())
        Dir = Path.Combine(Path.GetTempPath(), "nanosuit-test-" & Guid.NewGuid().ToString("N"))
        Dim suits = Path.Combine(Dir, "Scripts", "Crysis files", "Suits")
        Directory.CreateDirectory(suits)
        For i = 0 To suitFiles.Length - 1
            File.WriteAllText(Path.Combine(suits, "suit_" & i & ".ini"), suitFiles(i))
        Next
        domain = AppDomain.CreateDomain("game", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        runner = CType(domain.CreateInstanceAndUnwrap(GetType(Runner).Assembly.FullName, GetType(Runner).FullName), Runner)
        Started = runner.Start(Dir, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.dll"))
    End Sub

    ''' <summary>Runs the commands in order and returns what they and the script printed.</summary>
    Public Function Run(ParamArray commands As String()) As String
        Return runner.Run(commands)
    End Function

    Public Function Peek(path As String) As Object
        Return runner.Peek(path)
    End Function

    ''' <summary>A numeric field of the script, as Peek reaches it.</summary>
    Public Function Num(path As String) As Double
        Return Convert.ToDouble(runner.Peek(path))
    End Function

    ''' <summary>The line of `state` that starts with the given words ("player", "ped", ...).</summary>
    Public Function Line(start As String) As String
        Return Run("state").Split(ChrW(10)).First(Function(l) l.StartsWith(start))
    End Function

    Public Sub Poke(path As String, value As Object)
        runner.Poke(path, value)
    End Sub

    ''' <summary>Holds the power control, moves toward the mode and releases the control; returns the HUD.</summary>
    Public Function SelectMode(move As String, Optional control As String = "CONTEXT") As String
        Return Run("hold " & control, "wait 30", "hold " & move, "wait 30", "release " & move, "release " & control, "wait 60", "hud")
    End Function

    ''' <summary>Files of the 3D sounds playing now.</summary>
    Public Function Sounds() As String
        Return runner.Sounds()
    End Function

    ''' <summary>Puts one second of silence in the script folder under the name, so the script can play it.</summary>
    Public Sub Wav(ParamArray names As String())
        For Each name In names
            Using w As New BinaryWriter(File.Create(Path.Combine(Dir, "Scripts", "Crysis files", name)))
                w.Write("RIFF".ToCharArray()) : w.Write(36 + 8000) : w.Write("WAVEfmt ".ToCharArray()) : w.Write(16)
                w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
                w.Write("data".ToCharArray()) : w.Write(8000) : w.Write(New Byte(7999) {})
            End Using
        Next
    End Sub

    Public Function Text(relativePath As String) As String
        Dim p = Path.Combine(Dir, relativePath)
        Return If(File.Exists(p), File.ReadAllText(p), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(domain)
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class

Public Class Runner
    Inherits MarshalByRefObject

    Private host As Host

    Public Function Start(gameDir As String, scriptDll As String) As String
        host = New Host(gameDir)
        host.Install(scriptDll)
        host.LoadScripts()
        host.Execute("wait 300")
        Return String.Join(vbLf, GTA.Recorder.Events)
    End Function

    Public Function Run(commands As String()) As String
        Dim before = GTA.Recorder.Events.Count
        Dim output As New List(Of String)
        For Each c In commands
            Dim printed = host.Execute(c)
            If printed <> "" Then output.Add(printed)
        Next
        output.InsertRange(0, GTA.Recorder.Events.Skip(before))
        Return String.Join(vbLf, output)
    End Function

    Private Function Resolve(path As String, ByRef owner As Object, ByRef field As FieldInfo) As Object
        Const all = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.IgnoreCase
        Dim parts = path.Split("."c)
        Dim script = host.Scripts(0)
        Dim t = script.GetType()
        owner = script
        If t.GetField(parts(0), all) Is Nothing Then
            t = t.Assembly.GetType(parts(0))
            owner = Nothing
            parts = parts.Skip(1).ToArray()
        End If
        Dim value As Object = owner
        For Each name In parts
            field = t.GetField(name, all)
            owner = value
            value = field.GetValue(If(field.IsStatic, Nothing, owner))
            If value IsNot Nothing Then t = value.GetType()
        Next
        Return value
    End Function

    Public Function Peek(path As String) As Object
        Return Resolve(path, Nothing, Nothing)
    End Function

    Public Sub Poke(path As String, value As Object)
        Dim owner As Object = Nothing, field As FieldInfo = Nothing
        Resolve(path, owner, field)
        If field.FieldType.IsEnum Then value = [Enum].ToObject(field.FieldType, value) Else value = Convert.ChangeType(value, field.FieldType)
        field.SetValue(If(field.IsStatic, Nothing, owner), value)
    End Sub

    Public Function Sounds() As String
        Const all = BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance
        Dim helper = host.Scripts(0).GetType().Assembly.GetType("THelper")
        Dim files As New List(Of String)
        For Each s In CType(helper.GetField("sounds", all).GetValue(Nothing), IEnumerable)
            Dim player = CType(s.GetType().GetField("player", all).GetValue(s), System.Media.SoundPlayer)
            files.Add(IO.Path.GetFileName(player.SoundLocation.Replace("\", "/")))
        Next
        Return String.Join(" ", files)
    End Function
End Class

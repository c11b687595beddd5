' Stand-in for the game's script host (nothing is rendered; it records): the program that plays the
' host's part. It loads every script assembly in the game folder's Scripts, creates each GTA.Script
' subclass, ticks it and feeds it keys, controls and world changes from commands.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Public Class Host
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>Control names (with or without INPUT_) and their ids; a raw number is always accepted.</summary>
    Private Shared ReadOnly ControlIds As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"LOOK_LR", 1}, {"LOOK_UD", 2}, {"WEAPON_WHEEL_NEXT", 14}, {"WEAPON_WHEEL_PREV", 15},
        {"SELECT_NEXT_WEAPON", 16}, {"SELECT_PREV_WEAPON", 17}, {"SPRINT", 21}, {"JUMP", 22}, {"ATTACK", 24},
        {"AIM", 25}, {"LOOK_BEHIND", 26}, {"MOVE_UP_ONLY", 32}, {"MOVE_DOWN_ONLY", 33}, {"MOVE_LEFT_ONLY", 34},
        {"MOVE_RIGHT_ONLY", 35}, {"DUCK", 36}, {"SNIPER_ZOOM_IN_ONLY", 40}, {"SNIPER_ZOOM_OUT_ONLY", 41},
        {"COVER", 44}, {"TALK", 46}, {"DETONATE", 47}, {"CONTEXT", 51}, {"VEH_SELECT_NEXT_WEAPON", 99},
        {"MELEE_ATTACK_LIGHT", 140}, {"MELEE_ATTACK_HEAVY", 141}, {"FRONTEND_ACCEPT", 201}, {"FRONTEND_CANCEL", 202},
        {"ATTACK2", 257}, {"PREV_WEAPON", 261}, {"NEXT_WEAPON", 262}, {"REPLAY_STARTPOINT", 305}, {"REPLAY_TOOLS", 309}}

    Private ReadOnly mScripts As New List(Of Script)
    Private ReadOnly mLastError As New Dictionary(Of Script, String)
    Private lastFrame As DateTime

    ''' <summary>The game folder (full path); scripts live in its Scripts folder, reached also as scripts.</summary>
    Public ReadOnly Property GameDir As String
    Public ReadOnly Property ScriptsDir As String
    ''' <summary>True once `quit` was executed.</summary>
    Public ReadOnly Property Quitting As Boolean

    ''' <summary>Makes the game folder (Scripts plus a scripts link to it), a fresh world with the player
    ''' at the origin, and makes the game folder the current directory.</summary>
    Public Sub New(gameDir As String)
        Me.GameDir = Path.GetFullPath(gameDir)
        ScriptsDir = Path.Combine(Me.GameDir, "Scripts")
        Directory.CreateDirectory(ScriptsDir)
        Dim link = Path.Combine(Me.GameDir, "scripts")
        If Path.DirectorySeparatorChar = "/"c AndAlso Not Directory.Exists(link) AndAlso Not File.Exists(link) Then
            Dim psi As New ProcessStartInfo("ln", "-s Scripts scripts") With {.WorkingDirectory = Me.GameDir, .UseShellExecute = False}
            Using p = Process.Start(psi)
                p.WaitForExit()
            End Using
        End If
        Recorder.Reset()
        Engine.NewWorld()
        Directory.SetCurrentDirectory(Me.GameDir)
        lastFrame = DateTime.Now
    End Sub

    ''' <summary>The scripts created by LoadScripts.</summary>
    Public ReadOnly Property Scripts As List(Of Script)
        Get
            Return mScripts
        End Get
    End Property

    ''' <summary>Copies a script's built assembly into Scripts.</summary>
    Public Sub Install(assemblyPath As String)
        File.Copy(assemblyPath, Path.Combine(ScriptsDir, Path.GetFileName(assemblyPath)), True)
    End Sub

    ''' <summary>Loads every *.dll in Scripts and creates each non-abstract Script subclass.</summary>
    Public Sub LoadScripts()
        For Each dll In Directory.GetFiles(ScriptsDir, "*.dll")
            If Path.GetFileName(dll).Equals("GTAHost.dll", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim types As Type()
            Try
                types = Assembly.LoadFrom(dll).GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            Catch ex As Exception
                Recorder.Print("error: loading " & Path.GetFileName(dll) & ": " & ex.Message)
                Continue For
            End Try
            For Each t In types
                If Not t.IsSubclassOf(GetType(Script)) OrElse t.IsAbstract Then Continue For
                Try
                    mScripts.Add(DirectCast(Activator.CreateInstance(t), Script))
                Catch ex As Exception
                    Report(t.FullName, If(ex.InnerException, ex))
                End Try
            Next
        Next
        lastFrame = DateTime.Now
    End Sub

    ''' <summary>Milliseconds between frames: the smallest Interval of the scripts (a 16 ms frame when 0).</summary>
    Public ReadOnly Property FrameInterval As Integer
        Get
            ' Every script is ticked on one shared frame, paced by the smallest Interval, so a
            ' script with a longer Interval still ticks every frame; ScriptHookVDotNet instead
            ' waits each script's own Interval between its Ticks.
            Dim ms = If(mScripts.Count = 0, 0, mScripts.Min(Function(s) s.Interval))
            Return If(ms > 0, ms, 16)
        End Get
    End Property

    ''' <summary>One frame: the world moves by the real time since the last frame, then each script's Tick.</summary>
    Public Sub Tick()
        Dim now = DateTime.Now
        Dim dt = CSng((now - lastFrame).TotalSeconds)
        lastFrame = now
        Engine.BeginFrame(dt)
        For Each s In mScripts.ToArray()
            Try
                s.RaiseTick()
            Catch ex As Exception
                Report(s, ex)
            End Try
        Next
        Engine.EndFrame()
    End Sub

    Private Sub Report(s As Script, ex As Exception)
        Dim line = ErrorLine(s.GetType().FullName, ex)
        Dim last As String = Nothing
        ' the same error again from the same script is printed once
        If mLastError.TryGetValue(s, last) AndAlso last = line Then Return
        mLastError(s) = line
        Recorder.Print(line)
    End Sub

    Private Sub Report(name As String, ex As Exception)
        Recorder.Print(ErrorLine(name, ex))
    End Sub

    Private Shared Function ErrorLine(name As String, ex As Exception) As String
        Dim where = If(ex.StackTrace, "").Split({ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
        Return "error: " & name & ": " & ex.GetType().Name & ": " & ex.Message & If(where Is Nothing, "", " (" & where.Trim() & ")")
    End Function

    Private Sub KeyDown(key As Keys)
        For Each s In mScripts.ToArray()
            Try
                s.RaiseKeyDown(New KeyEventArgs(key))
            Catch ex As Exception
                Report(s, ex)
            End Try
        Next
    End Sub

    ''' <summary>Ticks on time until the given moment.</summary>
    Private Sub TickUntil(until As DateTime)
        Do
            Dim due = lastFrame.AddMilliseconds(FrameInterval)
            Dim now = DateTime.Now
            If now >= due Then
                Tick()
            ElseIf due < until Then
                Thread.Sleep(due - now)
            Else
                If until > now Then Thread.Sleep(until - now)
                Exit Do
            End If
        Loop While DateTime.Now < until
    End Sub

    ''' <summary>Runs one command and returns what it prints (events go to Recorder.Printed / Recorder.Events).</summary>
    Public Function Execute(line As String) As String
        Dim w = line.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If w.Length = 0 Then Return ""
        Dim player = Game.Player.Character
        Try
            Select Case w(0).ToLowerInvariant()
                Case "key"
                    KeyDown(ParseKey(w(1)))
                Case "keydown"
                    Dim k = ParseKey(w(1))
                    Engine.KeysHeld.Add(k)
                    KeyDown(k)
                Case "keyup"
                    ' keyup only drops the key from the held set and raises no KeyUp event on the
                    ' scripts, unlike ScriptHookVDotNet, which raises KeyUp when a key is
                    ' released.
                    Engine.KeysHeld.Remove(ParseKey(w(1)))
                Case "hold"
                    Dim id = ParseControl(w(1))
                    If Engine.Held.Add(id) Then Engine.JustPressed.Add(id)
                Case "release"
                    Dim id = ParseControl(w(1))
                    If Engine.Held.Remove(id) Then Engine.JustReleased.Add(id)
                Case "tap"
                    Dim id = ParseControl(w(1))
                    Engine.Held.Add(id)
                    Engine.JustPressed.Add(id)
                    Engine.Tapped.Add(id)
                Case "axis"
                    Engine.Axis(ParseControl(w(1))) = Num(w(2))
                Case "gamepad"
                    Engine.Gamepad = w(1).Equals("on", StringComparison.OrdinalIgnoreCase)
                Case "view"
                    Engine.ViewMode = CInt(w(1))
                Case "wait"
                    TickUntil(DateTime.Now.AddMilliseconds(Integer.Parse(w(1), Inv)))
                Case "spawn"
                    Dim model = ParseModel(w(2))
                    Dim pos As New Vector3(Num(w(3)), Num(w(4)), Num(w(5)))
                    Dim e As Entity
                    Select Case w(1).ToLowerInvariant()
                        Case "ped" : e = World.CreatePed(model, pos)
                        Case "vehicle" : e = World.CreateVehicle(model, pos)
                        Case "prop" : e = World.CreateProp(model, pos, True, False)
                        Case Else : Return "spawn: ped, vehicle or prop"
                    End Select
                    Return e.Handle.ToString(Inv)
                Case "weapon"
                    Dim hash = CType(ParseHash(w(1)), WeaponHash)
                    Dim wp = player.Weapons.Give(hash, Integer.Parse(w(2), Inv), True, True)
                    If w.Length > 3 Then
                        For Each c In w(3).Split(","c)
                            If c <> "" Then wp.Supported.Add(ParseHash(c.TrimStart("+"c)))
                            If c.StartsWith("+") Then wp.SetComponent(CType(ParseHash(c.TrimStart("+"c)), WeaponComponent), True)
                        Next
                    End If
                    player.Weapons.Select(hash)
                    Return "weapon " & CUInt(hash).ToString(Inv) & " ammo " & wp.Ammo
                Case "hit"
                    Dim bone = ParseBone(w(1))
                    Dim attacker = World.GetNearbyPeds(player.Position, Single.MaxValue).Where(Function(p) p IsNot player).
                        OrderBy(Function(p) p.Position.DistanceTo(player.Position)).FirstOrDefault()
                    player.LastDamageBone = bone
                    player.LastAttacker = attacker
                    NativeTable.Damage(player, If(w.Length > 2, Integer.Parse(w(2), Inv), 10), True)
                    Return "hit " & bone & " by " & If(attacker Is Nothing, "none", attacker.Handle.ToString(Inv))
                Case "explode"
                    Engine.AddExplosion(New Vector3(Num(w(1)), Num(w(2)), Num(w(3))))
                Case "kill"
                    If w.Length > 1 Then Engine.ByHandle(Integer.Parse(w(1), Inv)).Health = 0 Else player.Health = 0
                Case "attach"
                    Engine.ByHandle(Integer.Parse(w(1), Inv)).AttachTo(player, 0, New Vector3(0.3F, 0, 0.1F), Vector3.Zero)
                Case "revive"
                    player.Health = player.MaxHealth
                Case "pos"
                    player.Position = New Vector3(Num(w(1)), Num(w(2)), Num(w(3)))
                Case "aim"
                    Engine.AimPoint = New Vector3(Num(w(1)), Num(w(2)), Num(w(3)))
                Case "menu"
                    Return Menu()
                Case "state"
                    Return State()
                Case "hud"
                    Dim items = Recorder.Draws
                    If items.Count = 0 Then Return "hud: nothing drawn"
                    Return String.Join(Environment.NewLine, items.Select(Function(d) d.ToString()))
                Case "quit"
                    _Quitting = True
                Case Else
                    Return "unknown command: " & w(0)
            End Select
        Catch ex As IndexOutOfRangeException
            Return "missing argument: " & line
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
            Return "bad argument: " & line & " (" & ex.Message & ")"
        End Try
        Return ""
    End Function

    ''' <summary>Writes menu=NAME under [display] of scripts/FenvoVia.ini, NAME being the Scripts/*.qualanix file's name.</summary>
    Private Function Menu() As String
        Dim marks = Directory.GetFiles(ScriptsDir, "*.qualanix")
        If marks.Length = 0 Then Return "menu: no .qualanix file in Scripts"
        Dim name = Path.GetFileNameWithoutExtension(marks(0))
        Dim ini = Path.Combine(GameDir, "scripts", "FenvoVia.ini")
        Dim lines = If(File.Exists(ini), File.ReadAllLines(ini).ToList(), New List(Of String))
        Dim section = lines.FindIndex(Function(l) l.Trim().Equals("[display]", StringComparison.OrdinalIgnoreCase))
        If section < 0 Then
            lines.Add("[display]")
            lines.Add("menu=" & name)
        Else
            Dim i = section + 1, done = False
            While i < lines.Count AndAlso Not lines(i).TrimStart().StartsWith("[")
                Dim eq = lines(i).IndexOf("="c)
                If eq > 0 AndAlso lines(i).Substring(0, eq).Trim().Equals("menu", StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = "menu=" & name
                    done = True
                    Exit While
                End If
                i += 1
            End While
            If Not done Then lines.Insert(section + 1, "menu=" & name)
        End If
        File.WriteAllLines(ini, lines)
        Return "menu=" & name
    End Function

    Private Function State() As String
        Dim sb As New StringBuilder()
        Dim p = Game.Player.Character
        sb.AppendFormat(Inv, "player handle={0} model={1} pos={2} vel={3} heading={4:0.###} health={5}/{6} armor={7} alpha={8} visible={9} inair={10} weapon={11}",
                        p.Handle, p.Model.Hash, p.Position, p.Velocity, p.Heading, p.Health, p.MaxHealth, p.Armor, p.Alpha, p.IsVisible, p.IsInAir, CUInt(p.Weapons.Current.Hash))
        sb.Append(" clothes=" & String.Join(",", Enumerable.Range(0, 12).Select(Function(c) [Function].Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, p, c))))
        For Each a In p.Anims.Values
            sb.AppendFormat(Inv, " anim={0}/{1}@{2:0.###}x{3:0.###}", a.Dict, a.Name, a.Time, a.Speed)
        Next
        sb.Append(" disabled=" & String.Join(",", Engine.Disabled.OrderBy(Function(id) id)))
        For Each e In Engine.Entities
            If e Is p Then Continue For
            sb.AppendLine()
            sb.AppendFormat(Inv, "{0} handle={1} model={2} pos={3} attached={4} exists={5} vel={6} health={7}",
                            e.Kind, e.Handle, e.Model.Hash, e.Position, If(e.AttachedTo Is Nothing, "-", e.AttachedTo.Handle.ToString(Inv)), e.Exists(), e.Velocity, e.Health)
            Dim v = TryCast(e, Vehicle)
            If v IsNot Nothing Then sb.AppendFormat(Inv, " doors={0} windows={1}", v.BrokenDoors.Count, v.SmashedWindows.Count)
            Dim pd = TryCast(e, Ped)
            If pd IsNot Nothing Then sb.AppendFormat(Inv, " ragdoll={0} sight={1} hearing={2}", pd.IsRagdoll, pd.SeeingRange, pd.HearingRange)
        Next
        Return sb.ToString()
    End Function

    Private Shared Function Num(s As String) As Single
        Return Single.Parse(s, NumberStyles.Float, Inv)
    End Function

    Private Shared Function ParseKey(s As String) As Keys
        Return DirectCast([Enum].Parse(GetType(Keys), s, True), Keys)
    End Function

    Private Shared Function ParseControl(s As String) As Integer
        Dim id As Integer
        If Integer.TryParse(s, NumberStyles.Integer, Inv, id) Then Return id
        Dim n = If(s.StartsWith("INPUT_", StringComparison.OrdinalIgnoreCase), s.Substring(6), s)
        If ControlIds.TryGetValue(n, id) Then Return id
        Throw New ArgumentException("unknown control " & s)
    End Function

    ''' <summary>A 32-bit hash: a number (decimal, negative or 0x hex) or a name hashed as the game does.</summary>
    Private Shared Function ParseHash(s As String) As UInteger
        Dim n As Long
        If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return UInteger.Parse(s.Substring(2), NumberStyles.HexNumber, Inv)
        If Long.TryParse(s, NumberStyles.Integer, Inv, n) Then Return CUInt(n And &HFFFFFFFFL)
        Return Engine.Joaat(s)
    End Function

    Private Shared Function ParseModel(s As String) As Model
        Return New Model(Engine.ToInt32(CLng(ParseHash(s))))
    End Function

    Private Shared Function ParseBone(s As String) As Integer
        Dim id As Integer
        If Integer.TryParse(s, NumberStyles.Integer, Inv, id) Then Return id
        Return CInt(DirectCast([Enum].Parse(GetType(Bone), s, True), Bone))
    End Function

    ''' <summary>Ticks every frame interval in real time; commands read from standard input run between
    ''' ticks. Ends on `quit` or at the end of input.</summary>
    Public Sub Run()
        Dim queue As New ConcurrentQueue(Of String)
        Dim ended As Boolean = False
        Dim reader As New Thread(Sub()
                                     Do
                                         Dim l = Console.In.ReadLine()
                                         If l Is Nothing Then Exit Do
                                         queue.Enqueue(l)
                                     Loop
                                     Volatile.Write(ended, True)
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        lastFrame = DateTime.Now
        Do Until Quitting
            Dim l As String = Nothing
            Dim inputEnded = Volatile.Read(ended)
            If queue.TryDequeue(l) Then
                Dim output = Execute(l)
                If output <> "" Then Console.WriteLine(output)
                Continue Do
            End If
            If inputEnded Then Exit Do
            TickUntil(DateTime.Now.AddMilliseconds(5))
        Loop
    End Sub

    ''' <summary>Host.exe GAMEDIR SCRIPT.dll...</summary>
    Public Shared Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: Host.exe GAMEDIR SCRIPT.dll...")
            Return 2
        End If
        Dim dlls = args.Skip(1).Select(Function(a) Path.GetFullPath(a)).ToArray()
        AddHandler Recorder.Printed, Sub(l) Console.WriteLine(l)
        Dim host As New Host(args(0))
        For Each d In dlls
            host.Install(d)
        Next
        host.LoadScripts()
        host.Run()
        Return 0
    End Function
End Class

Imports System.Diagnostics
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs the game as its user does: Form1.Main on a thread of its own, driven by real keys and
''' taps on the test display. The script steps between polls of the game's button loop; each value
''' it yields is a condition the game must reach before the script goes on.
''' </summary>
Friend Module Game
    ''' <summary>
    ''' Time limit for a single step: the deadline restarts each time a condition passes, so a long
    ''' script fails only when one condition stays false this long.
    ''' </summary>
    Private Const StepSeconds As Integer = 60
    ''' <summary>
    ''' Every xdotool process started by Xdotool; the list is module-wide, so Play waits for all of
    ''' them and empties it after each run.
    ''' </summary>
    Private ReadOnly Pressing As New List(Of Process)
    ''' <summary>
    ''' Key that StoreSettings and StoredSetting use below the desktop LocalMachine root.
    ''' </summary>
    Public Const SettingsPath As String = "LocalMachine\Software\DRALEVO\DragonWrathDemo"

    ''' <summary>
    ''' The script is called once with the opened form, and its enumerator is advanced only from the
    ''' timer's Tick on the game's thread, so code between Yields runs there while the game waits in
    ''' its loop. A yielded condition is polled on every tick until it returns True, then the script
    ''' runs on to its next Yield. A script that yields nothing runs whole on the first tick.
    ''' </summary>
    Public Sub Play(ByVal script As Func(Of Form1, IEnumerable(Of Func(Of Boolean))))
        Dim failure As Exception = Nothing
        ' Makes any relative path the game opens resolve against the test output folder.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Form1.Main runs its message loop on this thread, and the timer below is created on it
        ' too, so Tick fires only while that loop pumps messages.
        Dim runner As New Thread(
            Sub()
                Dim frm As Form1 = Nothing
                Dim steps As IEnumerator(Of Func(Of Boolean)) = Nothing
                Dim stepCount As Integer = 0
                Dim finished As Boolean = False
                ' The first deadline counts from here, but it is checked only once a form is open
                ' and the script has started.
                Dim deadline As DateTime = DateTime.Now.AddSeconds(StepSeconds)
                Dim timer As New Windows.Forms.Timer()
                timer.Interval = 25
                AddHandler timer.Tick,
                    Sub()
                        Try
                            ' No form yet: wait, with no timeout check.
                            If Application.OpenForms.Count = 0 Then Return
                            If steps Is Nothing Then
                                ' The first open form must be a Form1; otherwise the cast throws
                                ' and is reported as the failure.
                                frm = CType(Application.OpenForms(0), Form1)
                                ' Only creates the enumerator; no script code runs until the
                                ' MoveNext below, which follows on this same tick.
                                steps = script(frm).GetEnumerator()
                            ElseIf Not steps.Current()() Then
                                If DateTime.Now > deadline Then Throw New TimeoutException("the game did not reach step " & stepCount & " in " & StepSeconds & " s")
                                Return
                            End If
                            deadline = DateTime.Now.AddSeconds(StepSeconds)
                            stepCount += 1
                            ' MoveNext runs script code up to the next Yield, so an Assert failing
                            ' there lands in the Catch below just as a timeout does.
                            If Not steps.MoveNext() Then
                                finished = True
                                timer.Stop()
                                ' Closing the window makes Form1.Main return on the runner thread.
                                Quit(frm)
                            End If
                        Catch ex As Exception
                            ' Assert and timeout exceptions are kept to be rethrown on the test's
                            ' thread after Join, and the timer is stopped so no further tick runs.
                            failure = ex
                            timer.Stop()
                            Quit(frm)
                        End Try
                    End Sub
                timer.Start()
                Try
                    Form1.Main()
                    Application.DoEvents()   ' sends the closed window's destruction to the display
                    ' The window closing with the script unfinished, e.g. the game quitting on its
                    ' own, counts as a failure.
                    If failure Is Nothing AndAlso Not finished Then failure = New Exception("the game ended before the script")
                Catch ex As Exception
                    ' An exception from the game itself is kept only when no script failure came
                    ' first.
                    If failure Is Nothing Then failure = ex
                End Try
                timer.Dispose()
            End Sub)
        runner.Start()
        ' Blocks the test until the game thread ends; the per-step deadlines are the only time
        ' limit.
        runner.Join()
        For Each keys As Process In Pressing   ' no key is left held for the next test
            ' Each command ends in keyup, so its exit means its keys are released.
            keys.WaitForExit()
        Next
        Pressing.Clear()
        ' The exception that stopped the script stays as InnerException.
        If failure IsNot Nothing Then Throw New Exception("game script failed: " & failure.Message, failure)
    End Sub

    ''' <summary>Ends the button loop and closes the window, where the script has not.</summary>
    Private Sub Quit(ByVal frm As Form1)
        ' frm is still Nothing when the failure came before the first form was read.
        If frm Is Nothing OrElse frm.IsDisposed Then Return
        ' Member throws if no member B exists anywhere in the form's class chain; a Nothing value
        ' is allowed.
        Dim harness As ButtonHarness = Member(Of ButtonHarness)(frm, "B")
        If harness IsNot Nothing Then harness.Dispose()
        frm.Close()
    End Sub

    ''' <summary>Reads a field or property the game keeps to itself.</summary>
    Public Function Member(Of T)(ByVal owner As Object, ByVal name As String) As T
        ' Looks only at instance members, public and non-public.
        Const flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim type As Type = owner.GetType()
        ' Walks up the base types because GetField and GetProperty do not return private members
        ' declared in a base class; at each level a field wins over a property of the same name.
        While type IsNot Nothing
            Dim field As FieldInfo = type.GetField(name, flags)
            If field IsNot Nothing Then Return CType(field.GetValue(owner), T)
            Dim prop As PropertyInfo = type.GetProperty(name, flags)
            If prop IsNot Nothing Then Return CType(prop.GetValue(owner, Nothing), T)
            type = type.BaseType
        End While
        ' Reached only when no class in the chain declares the name.
        Throw New MissingMemberException(owner.GetType().Name, name)
    End Function

    ''' <summary>Presses and releases keys of the handheld's buttons (README), together.</summary>
    Public Function Press(ByVal seconds As Double, ByVal ParamArray keys() As String) As Func(Of Boolean)
        ' One xdotool command holds all the keys together: Press(0.8, "Up", "Left") runs "keydown
        ' Up Left sleep 0.8 keyup Up Left". The invariant culture keeps the decimal point a dot.
        ' The keys go down when Press is called, not when its condition is yielded.
        Return Xdotool("keydown " & String.Join(" ", keys) & " sleep " & seconds.ToString(Globalization.CultureInfo.InvariantCulture) & " keyup " & String.Join(" ", keys))
    End Function

    Public Function Press(ByVal key As String) As Func(Of Boolean)
        ' A short tap of one key.
        Return Press(0.15, key)
    End Function

    ''' <summary>Taps a control at a point of its own.</summary>
    Public Function Tap(ByVal target As Control, ByVal x As Integer, ByVal y As Integer) As Func(Of Boolean)
        ' x and y are client coordinates of the control, and xdotool needs screen coordinates.
        Dim p As Point = target.PointToScreen(New Point(x, y))
        Return Xdotool("mousemove " & p.X & " " & p.Y & " click 1")
    End Function

    Public Function Tap(ByVal target As Control, ByVal sprite As Sprite) As Func(Of Boolean)
        ' Taps the centre of the sprite's box, taken as client coordinates of target: a 50×50
        ' sprite at (10, 10) is tapped at (35, 35), with integer halves.
        Return Tap(target, sprite.X + sprite.Width \ 2, sprite.Y + sprite.Height \ 2)
    End Function

    Private Function Xdotool(ByVal args As String) As Func(Of Boolean)
        ' The process starts at once; the returned condition only waits for it to exit.
        Dim p As Process = Process.Start("xdotool", args)
        Pressing.Add(p)
        Return Function() p.HasExited
    End Function

    Public Function Wait(ByVal milliseconds As Integer) As Func(Of Boolean)
        ' The time counts from the call, which in a script is the moment the Yield is reached.
        Dim until As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        Return Function() DateTime.Now >= until
    End Function

    Public Function GameMenu(ByVal frm As Form1) As Menu
        Return Member(Of Menu)(frm, "GameMenu")
    End Function

    Public Function GameWindow(ByVal frm As Form1) As GameWindow
        Return Member(Of GameWindow)(frm, "gw")
    End Function

    Public Function Engine(ByVal frm As Form1) As HekkusNet.HekkusSound
        Return Member(Of HekkusNet.HekkusSound)(frm, "Sound")
    End Function

    Public Function Enemies(ByVal frm As Form1) As List(Of Enemy)
        ' Copies the window's enemy ArrayList, so the list does not change while a condition or
        ' assert walks it; an item that is not an Enemy makes Cast throw.
        Return Member(Of ArrayList)(GameWindow(frm), "m_sprEnemys").Cast(Of Enemy)().ToList()
    End Function

    Public Function Projectiles(ByVal frm As Form1, ByVal owner As Projectile.enumOwner) As List(Of Projectile)
        ' Keeps only the projectiles of the given owner, copied like Enemies.
        Return Member(Of ArrayList)(GameWindow(frm), "m_sprProjectiles").Cast(Of Projectile)().Where(Function(p) p.Owner = owner).ToList()
    End Function

    ''' <summary>The HUD's lives, score and health labels.</summary>
    Public Function Hud(ByVal frm As Form1) As String
        ' The three texts joined by single spaces, e.g. "x3 0 100%" at the start of a game.
        Return Member(Of Label)(frm, "lblLives").Text & " " & Member(Of Label)(frm, "lblScore").Text & " " & Member(Of Label)(frm, "lblHealth").Text
    End Function

    ''' <summary>A plain enemy of the given size that drifts a pixel a frame and does not fire.</summary>
    Public Function NewEnemy(ByVal x As Integer, ByVal y As Integer, ByVal size As Integer) As Enemy
        Dim e As New Enemy
        ' One size×size frame from the origin of a blank bitmap; the collision box below covers
        ' that whole frame.
        e.Load(New Bitmap(size, size), 0, 0, 1, size, size, 1)
        e.X = x
        e.Y = y
        e.Collision_Rectangle_Width = CShort(size)
        e.Collision_Rectangle_Height = CShort(size)
        e.Velocity = 1
        e.SecsToLive = 600
        e.CanFire = False
        Return e
    End Function

    Public Function NewProjectile(ByVal owner As Projectile.enumOwner, ByVal x As Integer, ByVal y As Integer) As Projectile
        Dim p As New Projectile
        ' Same as NewEnemy, with a fixed 8×8 blank frame and box; direction and speed are not set
        ' here.
        p.Load(New Bitmap(8, 8), 0, 0, 1, 8, 8, 1)
        p.Owner = owner
        p.X = x
        p.Y = y
        p.Collision_Rectangle_Width = 8
        p.Collision_Rectangle_Height = 8
        Return p
    End Function

    ''' <summary>
    ''' Whether the menu shows the text: every pixel where the text, drawn on the menu's own
    ''' background, differs from that background is the same on the menu's screen.
    ''' </summary>
    Public Function Shows(ByVal frm As Form1, ByVal text As String, ByVal font As Font, ByVal brush As Brush, ByVal x As Integer, ByVal y As Integer) As Boolean
        ' Both bitmaps are the menu's own, read as they stand at the call, so the screen is
        ' compared as it was last drawn.
        Dim background As Bitmap = Member(Of Bitmap)(GameMenu(frm), "m_bmBackground")
        Dim screen As Bitmap = Member(Of Bitmap)(GameMenu(frm), "m_bmDoubleBuffer")
        ' expected starts as a copy of the background, so the only pixels that differ from it are
        ' those the text changed.
        Dim expected As New Bitmap(background)
        Using g As Graphics = Graphics.FromImage(expected)
            g.DrawString(text, font, brush, x, y)
        End Using
        Dim glyphs As Integer = 0
        For px As Integer = 0 To expected.Width - 1
            For py As Integer = 0 To expected.Height - 1
                ' Only pixels the text changed are checked; the rest of the screen may differ
                ' freely.
                If expected.GetPixel(px, py) <> background.GetPixel(px, py) Then
                    glyphs += 1
                    ' The first glyph pixel that does not match ends the check.
                    If screen.GetPixel(px, py) <> expected.GetPixel(px, py) Then Return False
                End If
            Next
        Next
        ' Text that changes no pixel, such as an empty string, never counts as shown.
        Return glyphs > 0
    End Function

    Public Function MenuSprite(ByVal frm As Form1, ByVal index As Integer) As Sprite
        ' Index 0 is the Exit sprite, in the order MainMenu lists.
        Return CType(GameMenu(frm).Sprites(index), Sprite)
    End Function

    ''' <summary>The menu sprites' names, with the highlighted one marked by a star.</summary>
    Public Function MenuState(ByVal frm As Form1) As String
        Dim names As New List(Of String)
        For Each spr As Sprite In GameMenu(frm).Sprites
            ' A sprite on frame 1 counts as highlighted.
            names.Add(spr.Name & If(CInt(spr.CurrentFrame) = 1, "*", ""))
        Next
        Return String.Join(" ", names)
    End Function

    ''' <summary>
    ''' The main menu's sprite names in Sprites order, with none highlighted.
    ''' </summary>
    Public Const MainMenu As String = "Exit mnuMainNew mnuMainHighScore mnuMainOptions mnuMainAbout mnuMainExit"

    Public Function Highlighted(ByVal item As String) As String
        ' Stars only the exact match: Highlighted("mnuMainAbout") gives "Exit mnuMainNew
        ' mnuMainHighScore mnuMainOptions mnuMainAbout* mnuMainExit". A name not in the list gives
        ' MainMenu unchanged.
        Return String.Join(" ", MainMenu.Split(" "c).Select(Function(name) If(name = item, name & "*", name)))
    End Function

    ''' <summary>Sets the stored settings; Nothing removes them, so the next start is a first run.</summary>
    Public Sub StoreSettings(ByVal values As Dictionary(Of String, String))
        ' Removes the whole key first, with no error when it is absent, so no value from an
        ' earlier run survives.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(SettingsPath, False)
        If values Is Nothing Then Return
        ' Each value is written as a string.
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(SettingsPath)
            For Each pair As KeyValuePair(Of String, String) In values
                key.SetValue(pair.Key, pair.Value)
            Next
        End Using
    End Sub

    Public Function StoredSetting(ByVal name As String) As String
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SettingsPath)
            ' A value missing from the key gives Nothing.
            Return CStr(key.GetValue(name))
        End Using
    End Function
End Module

' Drives a sprite shooting game on one form: a Menu control that draws sprite-based menus, a
' GameWindow control that runs play, pause and game-over panels, sound through the Hekkus engine,
' and settings kept in the registry. Form1_Load reads the settings, opens sound and builds the
' menu. New Game creates the GameWindow, fills the LevelEnemys table and starts the window's
' timer. From then on the window raises events (map ticks, fire, hits, end of level), and this
' form answers them by adding sprites and projectiles and updating score, health and lives.
' Hardware button events from ButtonHarness are routed by CurrentGameWindow to either menu
' navigation or game input. GameMenu and gw are rebuilt each time play starts or ends, so either
' one may be Nothing depending on which screen is up.
Option Explicit On 

Imports HekkusNet
Imports OpenNETCF.Win32
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Data


Public Class Form1

    ''' <summary>
    ''' Shows the form before activating the harness, so Form1_Load has already attached the B_Press
    ''' and B_Release handlers when the hardware buttons are hooked up.
    ''' </summary>
    Public Shared Sub Main()
        Dim frm As New Form1
        frm.Show()
        frm.B.ActivateButtonHarness()
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Enums and Constants"
    ''' <summary>
    ''' Template for one enemy type, filled by LoadLevel and copied field by field onto each new
    ''' Enemy in Add_Enemy; FrameCount, FrameWidth, FrameHeight and FramesPerRow describe how the
    ''' sprite sheet is cut.
    ''' </summary>
    Private Structure EnemyProperties
        Dim EnemyImage As Bitmap
        Dim StartX As Int16
        Dim StartY As Int16
        Dim FrameCount As Int16
        Dim FramesPerRow As Int16
        Dim FrameWidth As Int16
        Dim FrameHeight As Int16
        Dim ColRectWidth As Int16
        Dim ColRectHeight As Int16
        Dim ColRectXoffset As Int16
        Dim ColRectYoffset As Int16
        Dim Velocity As Int16
        Dim FiringInterval As Int16
        Dim Accuracy As Int16
        Dim ScoreValue As Int16
    End Structure

    ''' <summary>
    ''' Source of the hardware button press and release events; on exit it is disposed and set to
    ''' Nothing.
    ''' </summary>
    Private B As New ButtonHarness
    ''' <summary>
    ''' Holds either "Menu" or "Game". Both button handlers switch on it, so it must change together
    ''' with the control on screen: it becomes "Game" when play starts and goes back to "Menu" in
    ''' the pause-quit and game-over handlers.
    ''' </summary>
    Private CurrentGameWindow As String = "Menu"
    ''' <summary>
    ''' Created in Create_Game_Window for each new game and disposed when play ends; the Handles
    ''' clauses below receive its events whenever this field points at a live window.
    ''' </summary>
    Protected WithEvents gw As GameWindow
    ''' <summary>
    ''' Rebuilt by Create_menu each time the menu is shown, and set to Nothing once a game starts.
    ''' </summary>
    Protected WithEvents GameMenu As Menu
    ''' <summary>
    ''' Level counter used for enemy speeds in LoadLevel and for the highest-level record; New Game
    ''' resets it to 1.
    ''' </summary>
    Private mintCurLevel As Int16 = 1
    ''' <summary>
    ''' GameScore sums the ScoreValue of each destroyed enemy. PlayerHealth drops by 25 per hit, and
    ''' PlayerCount counts the lives left. All three are reset by the New Game menu item.
    ''' </summary>
    Private GameScore As Int64 = 0
    Private ExtraLife As Integer = 0
    Private PlayerHealth As Int16 = 100
    Private PlayerCount As Int16 = 3
    ''' <summary>
    ''' Tick setting passed to TimerStartTimer for both the menu and the game window, every time a
    ''' timer is restarted.
    ''' </summary>
    Private Const GWSpeed As Int16 = 60
    Private MenuName As String
    ''' <summary>
    ''' Number of selectable main-menu labels. They sit at GameMenu.Sprites indices 1 to 5, because
    ''' index 0 is the Exit icon, which is added first.
    ''' </summary>
    Private Const MenuItemCount As Int16 = 5
    ''' <summary>
    ''' Index into GameMenu.Sprites of the highlighted label; touching the sprite with this index
    ''' runs it instead of highlighting it.
    ''' </summary>
    Private MenuCurrentItem As Int16
    ''' <summary>
    ''' Name of the menu item that releasing button 1 or 4 runs while a menu is shown.
    ''' HighLight_Menu keeps it current, and each sub-screen sets it to its own cancel sprite.
    ''' </summary>
    Private HWButtonCommand As String
    Private RegistryKey As RegistryKey
    Private Const RegistryPath As String = "\LocalMachine\Software\DRALEVO\DragonWrathDemo"
    ''' <summary>
    ''' Mirrors of the stored settings. The checkbox and slider values are copied into these only
    ''' when leaving the options screen, and Initialize_Sound clears both flags if the engine fails
    ''' to open.
    ''' </summary>
    Private mbol_SoundEffects As Boolean = True
    Private mbol_Music As Boolean = True
    Private mint_EffectVolume As Int16
    Private mint_MusicVolume As Int16
    Private mlng_HighScore As Int64
    Private mint_HighestLevel As Int16
    ''' <summary>
    ''' Engine plus one module for music and four loaded effects, all created in Initialize_Sound.
    ''' </summary>
    Private Sound As HekkusSound
    Private sndMod As HekkusModule
    Private ModFileName As String = "L1.mod"
    Private sndFireBall As HekkusSoundFX
    Private sndEnemyhit As HekkusSoundFX
    Private sndDragonHit As HekkusSoundFX
    Private sndBeep As HekkusSoundFX
    ''' <summary>
    ''' Enemy templates indexed 0 to 3 by the type numbers chosen in gw_MapTick; they are filled
    ''' only once LoadLevel has run.
    ''' </summary>
    Private LevelEnemys() As EnemyProperties

    ''' <summary>
    ''' Button identifiers compared against the iEnum argument of the harness events: 1 and 4 fire
    ''' or confirm, 2 pauses, and 6 to 9 are directions.
    ''' </summary>
    Const HBUTTON1 As Int16 = 1
    Const HBUTTON2 As Int16 = 2
    Const HBUTTON3 As Int16 = 3
    Const HBUTTON4 As Int16 = 4
    Const HBUTTON5 As Int16 = 5
    Const HUP As Int16 = 6
    Const HDOWN As Int16 = 7
    Const HLEFT As Int16 = 8
    Const HRIGHT As Int16 = 9
    Const HCENTER As Int16 = 10
    Private ButtonsPressed As Int16
    ''' <summary>
    ''' Held state of each direction button, set on press and cleared on release, so Check_Direction
    ''' can combine buttons held together.
    ''' </summary>
    Private btnUp As Boolean
    Private btnDown As Boolean
    Private btnLeft As Boolean
    Private btnRight As Boolean
    Private strDirection As String

#End Region
#Region "Init"

    ''' <summary>
    ''' Order matters here. Read_Registry fills the checkboxes, sliders and sound flags first.
    ''' Initialize_Sound may then turn both flags off if the engine fails. Format_Menu_Main needs
    ''' both GameMenu from Create_menu and Sound, because it stops the music. The button handlers
    ''' are attached last, so no input reaches the menu before it exists.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.WindowState = FormWindowState.Maximized
        ' Seeds Rnd, which drives wave sizes, enemy types, start points, movement patterns, firing
        ' accuracy rolls and bullet frames.
        Randomize()
        Read_Registry()   'Reads game settings from the registry
        Initialize_Sound()
        Create_menu()
        Format_Menu_Main()
        AddHandler B.B_Press, AddressOf HWButton_Press
        AddHandler B.B_Release, AddressOf HWButton_Release
    End Sub

    ''' <summary>
    ''' Builds a fresh 240 by 280 game window at the form's top-left corner and puts the player
    ''' sprite in it. It is called once per new game, before LoadLevel, which depends on gw
    ''' existing.
    ''' </summary>
    Private Sub Create_Game_Window()
        gw = New GameWindow
        'Set up Game-window
        gw.Left = 0
        gw.Top = 0
        gw.Height = 280
        gw.Width = 240
        gw.DrawInit(Me)
        ' Pixels of RGB 255,0,255 in sprite images are drawn as transparent, the same setting the
        ' menu uses.
        gw.DrawSetTransparentColor(255, 0, 255)
        Me.Controls.Add(gw)

        Add_Dragon()
    End Sub

    ''' <summary>
    ''' Creates the player from the embedded sprite sheet and limits its movement to the window.
    ''' Load takes its arguments in the order used in Add_Enemy: image, start X, start Y, frame
    ''' count, frame width, frame height, frames per row. Here that means 9 frames of 72 by 45
    ''' pixels, 5 per row.
    ''' </summary>
    Private Sub Add_Dragon()
        'The dragon player
        Dim bm As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.Dragon.png"))
        Dim objPlayer As New Player
        objPlayer.X = 100
        objPlayer.Y = 250
        objPlayer.Load(bm, 0, 0, 9, 72, 45, 5)
        ' A MinX of -50 and a MaxX reduced by Width minus 50 let the sprite move partly past both
        ' side edges. For example, with a 72-pixel Width in a 240-pixel client area, MaxX is 240 -
        ' 22 = 218.
        objPlayer.MinX = -50
        objPlayer.MaxX = gw.ClientSize.Width - (objPlayer.Width - 50)
        objPlayer.MinY = 10
        ' MaxY keeps the whole sprite above the bottom edge.
        objPlayer.MaxY = gw.ClientSize.Height - objPlayer.Height
        ' The collision box is 24 wide and 40 high, starting 24 pixels in and 3 down from the
        ' sprite's corner, so it is much narrower than the 72-pixel frame.
        objPlayer.Collision_Rectangle_Height = 40
        objPlayer.Collision_Rectangle_Width = 24
        objPlayer.Collision_Rectangle_Xoffset = 24
        objPlayer.Collision_Rectangle_Yoffset = 3
        objPlayer.FrameSpeed = 1
        gw.AddDragon(objPlayer)
        bm = Nothing
    End Sub

    ''' <summary>
    ''' Clears the window, loads map 1 and the L1.mod track, then rebuilds the four enemy templates
    ''' and turns tiling on once they all exist. Speeds come from mintCurLevel rather than LevelNum,
    ''' so at level 1 the four types move at 5, 6, 7 and 8, and each type gains one step per level.
    ''' </summary>
    Private Sub LoadLevel(ByVal LevelNum As Int16)
        ' Takes the menu control off the form before play; Run_Menu_Item later stops its timer and
        ' releases the reference.
        Me.Controls.Remove(GameMenu)
        gw.RemoveAllSprites()
        gw.Read_map(1)
        ModFileName = "L1.mod"
        Load_Music()

        ' ReDim discards the previous templates. Bounds 0 to 3 give four types, which matches the
        ' 0 to 3 range of types gw_MapTick can pick.
        ReDim LevelEnemys(3)
        Dim bm As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.batBrown.png"))
        LevelEnemys(0).EnemyImage = bm
        LevelEnemys(0).StartX = 0
        LevelEnemys(0).StartY = 0
        LevelEnemys(0).FrameCount = 3
        LevelEnemys(0).FramesPerRow = 3
        LevelEnemys(0).FrameHeight = 27
        LevelEnemys(0).FrameWidth = 30
        ' Type 0 has the lowest score (25), the slowest firing interval (40) and a 10 percent
        ' chance of an aimed shot in gw_EnemyFire. Each later type adds 25 to the score, cuts the
        ' interval by 5 and adds 5 to accuracy.
        LevelEnemys(0).Velocity = 3 + (mintCurLevel + 1)
        LevelEnemys(0).FiringInterval = 40
        LevelEnemys(0).Accuracy = 10
        LevelEnemys(0).ColRectHeight = 15
        LevelEnemys(0).ColRectWidth = 30
        LevelEnemys(0).ColRectXoffset = 0
        LevelEnemys(0).ColRectYoffset = 10
        LevelEnemys(0).ScoreValue = 25

        bm = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.enemy8green.png"))
        LevelEnemys(1).EnemyImage = bm
        LevelEnemys(1).StartX = 0
        LevelEnemys(1).StartY = 0
        LevelEnemys(1).FrameCount = 3
        LevelEnemys(1).FramesPerRow = 3
        LevelEnemys(1).FrameHeight = 19
        LevelEnemys(1).FrameWidth = 64
        LevelEnemys(1).Velocity = 3 + (mintCurLevel + 2)
        LevelEnemys(1).FiringInterval = 35
        LevelEnemys(1).Accuracy = 15
        LevelEnemys(1).ColRectHeight = 9
        LevelEnemys(1).ColRectWidth = 64
        LevelEnemys(1).ColRectXoffset = 0
        LevelEnemys(1).ColRectYoffset = 10
        LevelEnemys(1).ScoreValue = 50

        bm = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.fairy1.png"))
        LevelEnemys(2).EnemyImage = bm
        LevelEnemys(2).StartX = 0
        LevelEnemys(2).StartY = 0
        LevelEnemys(2).FrameCount = 4
        LevelEnemys(2).FramesPerRow = 4
        LevelEnemys(2).FrameHeight = 47
        LevelEnemys(2).FrameWidth = 59
        LevelEnemys(2).Velocity = 3 + (mintCurLevel + 3)
        LevelEnemys(2).FiringInterval = 30
        LevelEnemys(2).Accuracy = 20
        LevelEnemys(2).ColRectHeight = 10
        LevelEnemys(2).ColRectWidth = 35
        LevelEnemys(2).ColRectXoffset = 12
        LevelEnemys(2).ColRectYoffset = 27
        LevelEnemys(2).ScoreValue = 75

        bm = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.SkullWhite.png"))
        LevelEnemys(3).EnemyImage = bm
        LevelEnemys(3).StartX = 0
        LevelEnemys(3).StartY = 0
        LevelEnemys(3).FrameCount = 4
        LevelEnemys(3).FramesPerRow = 4
        LevelEnemys(3).FrameHeight = 49
        LevelEnemys(3).FrameWidth = 50
        LevelEnemys(3).Velocity = 3 + (mintCurLevel + 4)
        LevelEnemys(3).FiringInterval = 25
        LevelEnemys(3).Accuracy = 25
        LevelEnemys(3).ColRectHeight = 25
        LevelEnemys(3).ColRectWidth = 40
        LevelEnemys(3).ColRectXoffset = 0
        LevelEnemys(3).ColRectYoffset = 5
        LevelEnemys(3).ScoreValue = 100
        gw.TileOn = True
    End Sub


#End Region

#Region "Menu"

    ''' <summary>
    ''' Creates a menu control covering the whole client area with the menu background, adds it to
    ''' the form and starts its timer. The labels come from Format_Menu_Main, which must be called
    ''' afterwards.
    ''' </summary>
    Private Sub Create_menu()
        Dim bm As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.Menu.jpg"))
        GameMenu = New Menu
        GameMenu.Left = 0
        GameMenu.Top = 0
        GameMenu.Height = Me.ClientSize.Height
        GameMenu.Width = Me.ClientSize.Width
        GameMenu.DrawInit(Me)
        GameMenu.DrawSetTransparentColor(255, 0, 255)
        GameMenu.DrawBackgroundImage(bm, 0, 0)
        Me.Controls.Add(GameMenu)
        GameMenu.TimerStartTimer(GWSpeed)
    End Sub

    ''' <summary>
    ''' Handles touches on menu sprites. A first touch on a main-menu label only highlights it and
    ''' moves MenuCurrentItem; a second touch on the label already highlighted runs it. The cancel
    ''' buttons and the corner Exit icon act at once.
    ''' </summary>
    Private Sub Menu_Main_SpriteCollisionMouse(ByVal sprSprite As Sprite) Handles GameMenu.SpriteCollisionMouse
        Dim intSprite As Integer = sprSprite.Index
        Dim sName As String = sprSprite.Name
        Select Case sName
            Case "Exit"
                ' On the menu, gw may be Nothing or an already disposed window. Any exception from
                ' tearing it down is ignored, so exit continues either way.
                Try
                    gw.TimerStopTimer()
                    gw.RemoveAllSprites()
                    gw = Nothing
                Catch
                End Try
                GameMenu.TimerStopTimer()
                GameMenu.RemoveAllSprites()
                GameMenu.Dispose()
                GameMenu = Nothing
                ' Handlers are detached before B is disposed, so no button event reaches a form
                ' that is closing.
                RemoveHandler B.B_Press, AddressOf HWButton_Press
                RemoveHandler B.B_Release, AddressOf HWButton_Release
                B.Dispose()
                B = Nothing
                Me.Close()
                Application.Exit()
            Case "mnuMainNew" 'These events handle when the mouse enters a menu object.
                If intSprite = MenuCurrentItem Then
                    Run_Menu_Item(sprSprite.Name) 'Then run it
                Else
                    HighLight_Menu(intSprite)
                    MenuCurrentItem = intSprite
                End If
            Case "mnuMainHighScore"
                If intSprite = MenuCurrentItem Then
                    Run_Menu_Item(sprSprite.Name)
                Else
                    HighLight_Menu(intSprite)
                    MenuCurrentItem = intSprite
                End If
            Case "mnuMainOptions"
                If intSprite = MenuCurrentItem Then
                    Run_Menu_Item(sprSprite.Name)
                Else
                    HighLight_Menu(intSprite)
                    MenuCurrentItem = intSprite
                End If
            Case "mnuMainAbout"
                If intSprite = MenuCurrentItem Then
                    Run_Menu_Item(sprSprite.Name)
                Else
                    HighLight_Menu(intSprite)
                    MenuCurrentItem = intSprite
                End If
            Case "mnuCancel"
                'Select Cancel menu
                Run_Menu_Item(sprSprite.Name)
            Case "mnuOptionsCancel"
                'Select Cancel menu
                Run_Menu_Item(sprSprite.Name)
            Case "mnuMainExit"
                If intSprite = MenuCurrentItem Then
                    Run_Menu_Item(sprSprite.Name)
                Else
                    HighLight_Menu(intSprite)
                    MenuCurrentItem = intSprite
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Redraws the main menu. It stops any music, hides the options controls and clears old
    ''' sprites. It then adds the Exit icon as sprite 0 and the five labels as sprites 1 to 5, in
    ''' the order that HighLight_Menu and the next/previous selection rely on, and highlights the
    ''' first label.
    ''' </summary>
    Private Sub Format_Menu_Main()
        Dim bm As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.Menu.jpg"))
        Dim newLabel As Bitmap
        Dim gx As Graphics
        Dim text As String
        ' Each label bitmap gets small text in its top 29 rows and large text from row 29 down.
        ' Loading it as 2 frames of 182 by 29 with one frame per row therefore makes frame 0 the
        ' small version and frame 1 the large, highlighted one.
        Dim mySmallFont As New Font("Times New Roman", 16, FontStyle.Italic)
        Dim myLargeFont As New Font("Times New Roman", 20, FontStyle.Italic)
        Dim myBlackPen As New SolidBrush(Color.Black)
        Dim myBackGroundPen As New SolidBrush(Color.DarkBlue)
        Dim myCornerPen As New SolidBrush(Color.DarkGray)
        Dim bExit As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.Exit.png"))
        Sound.StopMod() 'Automatically stops looping!
        GameMenu.RemoveAllSprites()              'Remove Old sprites from the Form completely
        Dim objSprite As New Sprite
        chkSFX.Visible = False
        chkMusic.Visible = False
        SliderSfx.Visible = False
        SliderMusic.Visible = False

        objSprite.X = 214
        objSprite.Y = 0
        objSprite.Name = "Exit"
        objSprite.Load(bExit, 0, 0, 1, 26, 26, 1)
        GameMenu.AddSprite(objSprite)

        MenuName = "Main"
        GameMenu.DrawBackgroundImage(bm, 0, 0)
        objSprite = New Sprite
        text = "New Game"
        newLabel = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.MenuLabel.png"))
        gx = Graphics.FromImage(newLabel)
        ' Each string is drawn in gray, then again one pixel right and down in the darker colour,
        ' which leaves a gray edge as a shadow.
        gx.DrawString(text, mySmallFont, myCornerPen, 0, 0)
        gx.DrawString(text, mySmallFont, myBlackPen, 1, 1)
        gx.DrawString(text, myLargeFont, myCornerPen, 0, 29)
        gx.DrawString(text, myLargeFont, myBackGroundPen, 1, 30)
        gx.Dispose()
        objSprite.X = 70
        objSprite.Y = 75
        objSprite.Name = "mnuMainNew"
        objSprite.Load(newLabel, 0, 0, 2, 182, 29, 1)
        GameMenu.AddSprite(objSprite)
        ' Matches the item that HighLight_Menu(1) selects at the end, so the confirm button
        ' already points at New Game.
        HWButtonCommand = "mnuMainNew"

        'New Menu
        objSprite = New Sprite
        text = "High Score"
        newLabel = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.MenuLabel.png"))
        gx = Graphics.FromImage(newLabel)
        gx.DrawString(text, mySmallFont, myCornerPen, 0, 0)
        gx.DrawString(text, mySmallFont, myBlackPen, 1, 1)
        gx.DrawString(text, myLargeFont, myCornerPen, 0, 29)
        gx.DrawString(text, myLargeFont, myBackGroundPen, 1, 30)
        gx.Dispose()
        objSprite.X = 70
        objSprite.Y = 110
        objSprite.Name = "mnuMainHighScore"
        objSprite.Load(newLabel, 0, 0, 2, 182, 29, 1)
        GameMenu.AddSprite(objSprite)

        'New Menu
        objSprite = New Sprite
        text = "Options"
        newLabel = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.MenuLabel.png"))
        gx = Graphics.FromImage(newLabel)
        gx.DrawString(text, mySmallFont, myCornerPen, 0, 0)
        gx.DrawString(text, mySmallFont, myBlackPen, 1, 1)
        gx.DrawString(text, myLargeFont, myCornerPen, 0, 29)
        gx.DrawString(text, myLargeFont, myBackGroundPen, 1, 30)
        gx.Dispose()
        objSprite.X = 70
        objSprite.Y = 145
        objSprite.Name = "mnuMainOptions"
        objSprite.Load(newLabel, 0, 0, 2, 182, 29, 1)
        GameMenu.AddSprite(objSprite)

        'New Menu
        objSprite = New Sprite
        text = "About"
        newLabel = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.MenuLabel.png"))
        gx = Graphics.FromImage(newLabel)
        gx.DrawString(text, mySmallFont, myCornerPen, 0, 0)
        gx.DrawString(text, mySmallFont, myBlackPen, 1, 1)
        gx.DrawString(text, myLargeFont, myCornerPen, 0, 29)
        gx.DrawString(text, myLargeFont, myBackGroundPen, 1, 30)
        gx.Dispose()
        objSprite.X = 70
        objSprite.Y = 180
        objSprite.Name = "mnuMainAbout"
        objSprite.Load(newLabel, 0, 0, 2, 182, 29, 1)
        GameMenu.AddSprite(objSprite)


        'New Menu
        objSprite = New Sprite
        text = "Exit"
        newLabel = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.MenuLabel.png"))
        gx = Graphics.FromImage(newLabel)
        gx.DrawString(text, mySmallFont, myCornerPen, 0, 0)
        gx.DrawString(text, mySmallFont, myBlackPen, 1, 1)
        gx.DrawString(text, myLargeFont, myCornerPen, 0, 29)
        gx.DrawString(text, myLargeFont, myBackGroundPen, 1, 30)
        objSprite.X = 70
        objSprite.Y = 215
        objSprite.Name = "mnuMainExit"
        objSprite.Load(newLabel, 0, 0, 2, 182, 29, 1)
        GameMenu.AddSprite(objSprite)

        gx.Dispose()
        ' The shared fonts and brushes are released only after all five labels have been drawn
        ' with them.
        mySmallFont.Dispose()
        myLargeFont.Dispose()
        myBlackPen.Dispose()
        myBackGroundPen.Dispose()
        myCornerPen.Dispose()
        objSprite = Nothing
        newLabel = Nothing
        ' Resets whatever sprite index MenuCurrentItem held before, and highlights New Game.
        HighLight_Menu(1)
    End Sub

    ''' <summary>
    ''' Switches to the settings screen. It clears sprites, shows the two checkboxes and two sliders
    ''' that Format_Menu_Main hides, and writes captions beside them. It then adds one cancel button
    ''' named mnuOptionsCancel, which Run_Menu_Item treats as save and return. MenuName is no longer
    ''' "Main", so Up and Down are ignored here.
    ''' </summary>
    Private Sub Format_Menu_Options()
        Dim mySmallFont As New Font("Times New Roman", 11, FontStyle.Bold)
        Dim myBackGroundPen As New SolidBrush(Color.DarkBlue)
        Dim bcancel As Bitmap
        Dim bExit As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.Exit.png"))

        MenuName = "Options"
        GameMenu.RemoveAllSprites()              'Remove Old sprites from the Form completely

        chkSFX.Visible = True
        chkMusic.Visible = True
        SliderSfx.Height = 20
        SliderSfx.Visible = True
        SliderMusic.Height = 20
        SliderMusic.Visible = True

        Dim objSprite As New Sprite
        objSprite.X = 214
        objSprite.Y = 0
        objSprite.Name = "Exit"
        objSprite.Load(bExit, 0, 0, 1, 26, 26, 1)
        GameMenu.AddSprite(objSprite)

        'Print out text in room
        GameMenu.Write_Text("Play SFX", mySmallFont, myBackGroundPen, 74, 84)
        GameMenu.Write_Text("Play Music", mySmallFont, myBackGroundPen, 74, 120)
        GameMenu.Write_Text("SFX Volume", mySmallFont, myBackGroundPen, 76, 154)
        GameMenu.Write_Text("Music Volume", mySmallFont, myBackGroundPen, 76, 204)

        objSprite = New Sprite

        Dim text As String = "Cancel"
        bcancel = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.CancelButton.png"))

        objSprite.X = 50
        objSprite.Y = 285
        objSprite.Name = "mnuOptionsCancel"
        objSprite.Load(bcancel, 0, 0, 1, 64, 20, 1)
        GameMenu.AddSprite(objSprite)
        HWButtonCommand = "mnuOptionsCancel"
    End Sub

    ''' <summary>
    ''' Shows the best score and highest level, read from the registry at start and raised by
    ''' GameOver, plus a cancel button that returns to the main menu.
    ''' </summary>
    Private Sub Format_Menu_HighScore()
        Dim mySmallFont As New Font("Times New Roman", 11, FontStyle.Bold)
        Dim myBackGroundPen As New SolidBrush(Color.DarkBlue)
        Dim bcancel As Bitmap
        Dim bExit As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.Exit.png"))
        MenuName = "HighScore"
        GameMenu.RemoveAllSprites()              'Remove Old sprites from the Form completely

        Dim objSprite As New Sprite
        objSprite.X = 214
        objSprite.Y = 0
        objSprite.Name = "Exit"
        objSprite.Load(bExit, 0, 0, 1, 26, 26, 1)
        GameMenu.AddSprite(objSprite)
        'Print out text in room
        GameMenu.Write_Text("High Score: " & CStr(mlng_HighScore), mySmallFont, myBackGroundPen, 60, 110)
        GameMenu.Write_Text("Highest Level: " & CStr(mint_HighestLevel), mySmallFont, myBackGroundPen, 60, 145)
        objSprite = New Sprite

        bcancel = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.CancelButton.png"))

        objSprite.X = 50
        objSprite.Y = 285
        objSprite.Name = "mnuCancel"
        objSprite.Load(bcancel, 0, 0, 1, 64, 20, 1)
        GameMenu.AddSprite(objSprite)
        HWButtonCommand = "mnuCancel"
    End Sub

    ''' <summary>
    ''' Static about text on 15-pixel line spacing, with a cancel button that returns to the main
    ''' menu.
    ''' </summary>
    Private Sub Format_Menu_About()
        Dim mySmallFont As New Font("Times New Roman", 9, FontStyle.Bold)
        Dim myBlackPen As New SolidBrush(Color.Black)
        Dim bcancel As Bitmap
        Dim bExit As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.Exit.png"))
        MenuName = "About"
        GameMenu.RemoveAllSprites()              'Remove Old sprites from the Form completely

        Dim objSprite As New Sprite
        objSprite.X = 214
        objSprite.Y = 0
        objSprite.Name = "Exit"
        objSprite.Load(bExit, 0, 0, 1, 26, 26, 1)
        GameMenu.AddSprite(objSprite)
        'Print out text in room
        GameMenu.Write_Text("Dragon Wrath 2.0, ©2004", mySmallFont, myBlackPen, 39, 65)
        GameMenu.Write_Text("Selsavia Software Inc", mySmallFont, myBlackPen, 39, 80)
        GameMenu.Write_Text("Warning: This computer", mySmallFont, myBlackPen, 39, 115)
        GameMenu.Write_Text("program is protected", mySmallFont, myBlackPen, 39, 130)
        GameMenu.Write_Text("by copyright law and", mySmallFont, myBlackPen, 39, 145)
        GameMenu.Write_Text("international treatise.", mySmallFont, myBlackPen, 39, 160)
        GameMenu.Write_Text("Unauthorized reproduction", mySmallFont, myBlackPen, 39, 175)
        GameMenu.Write_Text("or distribution of this program", mySmallFont, myBlackPen, 39, 190)
        GameMenu.Write_Text("or any portion of it will be", mySmallFont, myBlackPen, 39, 205)
        GameMenu.Write_Text("prosecuted to the maximum", mySmallFont, myBlackPen, 39, 220)
        GameMenu.Write_Text("extent possible under the", mySmallFont, myBlackPen, 39, 235)
        GameMenu.Write_Text("law.", mySmallFont, myBlackPen, 80, 250)
        objSprite = New Sprite

        Dim text As String = "Cancel"
        bcancel = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.CancelButton.png"))

        objSprite.X = 50
        objSprite.Y = 285
        objSprite.Name = "mnuCancel"
        objSprite.Load(bcancel, 0, 0, 1, 64, 20, 1)
        GameMenu.AddSprite(objSprite)
        HWButtonCommand = "mnuCancel"
    End Sub

    ''' <summary>
    ''' Moves the highlight down one label, wrapping from 5 to 1; Select_Prev_Menu_Item wraps from 1
    ''' to 5. Both assume the main menu is shown, which HWButton_Press checks through MenuName.
    ''' </summary>
    Private Sub Select_Next_Menu_Item()
        Dim intNewselection As Int16
        intNewselection = CShort(MenuCurrentItem + 1)
        If intNewselection > MenuItemCount Then intNewselection = 1
        HighLight_Menu(intNewselection)
    End Sub

    Private Sub Select_Prev_Menu_Item()
        Dim intNewselection As Int16
        intNewselection = CShort(MenuCurrentItem - 1)
        If intNewselection < 1 Then intNewselection = MenuItemCount
        HighLight_Menu(intNewselection)
    End Sub

    ''' <summary>
    ''' Returns the old selection to frame 0 (small text) and shows the new one at frame 1 (large
    ''' text). It records both the new index and its name, so the confirm button and a second touch
    ''' both run what is shown. On the first call MenuCurrentItem is 0, which only resets the
    ''' one-frame Exit icon to frame 0.
    ''' </summary>
    Private Sub HighLight_Menu(ByVal NewSelection As Int16)
        Dim sprTemp As New Sprite
        sprTemp = CType(GameMenu.Sprites(MenuCurrentItem), Sprite)
        sprTemp.CurrentFrame = 0
        sprTemp = CType(GameMenu.Sprites(NewSelection), Sprite)
        sprTemp.CurrentFrame = 1
        HWButtonCommand = sprTemp.Name
        sprTemp = Nothing
        MenuCurrentItem = NewSelection
    End Sub

    ''' <summary>
    ''' Performs a menu command by sprite name; touches and the confirm buttons both end up here.
    ''' </summary>
    Private Sub Run_Menu_Item(ByVal Name As String)
        'Depending on what game state, select a menu item
        Select Case Name
            ' Starts a game. The window must exist before LoadLevel clears and fills it, and the
            ' HUD and counters are reset. The menu is then stopped and released, and
            ' CurrentGameWindow becomes "Game" before the game timer starts, so later button
            ' events go to game input.
            Case "mnuMainNew" 'These events handle when the mouse enters a menu object.
                Create_Game_Window()
                GameScore = 0 'Reset score
                ExtraLife = 0
                lblScore.Text = "0"
                lblHealth.Text = "100%"
                lblLives.Text = "x3"
                PlayerHealth = 100 'Reset Health
                mintCurLevel = 1
                PlayerCount = 3    'Reset lives remaining
                'Start the game loop
                Sound.VolumeSFX = mint_EffectVolume
                LoadLevel(1)
                ' LoadLevel has already taken GameMenu off the form; here its sprites and timer
                ' are stopped before the reference is released.
                GameMenu.RemoveAllSprites()
                GameMenu.TimerStopTimer()
                GameMenu.Visible = False
                GameMenu = Nothing
                CurrentGameWindow = "Game"
                gw.TimerStartTimer(GWSpeed)
                gw.Visible = True
                pnlHud.Visible = True

            Case "mnuMainOptions"
                'Select options menu
                Format_Menu_Options()
            Case "mnuMainHighScore"
                Format_Menu_HighScore()
            Case "mnuMainExit"
                Try
                    gw.TimerStopTimer()
                    gw.RemoveAllSprites()
                    gw = Nothing
                Catch
                End Try
                GameMenu.TimerStopTimer()
                GameMenu.RemoveAllSprites()
                GameMenu.Dispose()
                GameMenu = Nothing
                RemoveHandler B.B_Press, AddressOf HWButton_Press
                RemoveHandler B.B_Release, AddressOf HWButton_Release
                B.Dispose()
                B = Nothing
                Me.Close()
                Application.Exit()
            Case "mnuMainAbout"
                Format_Menu_About()
            Case "mnuCancel"
                'Select Cancel menu
                Format_Menu_Main()
            Case "mnuOptionsCancel"
                ' Leaving options saves only a group whose checkbox or slider differs from its
                ' stored value, so an unchanged screen writes nothing. Engine volumes are then
                ' applied from the sliders in every case.
                If mbol_SoundEffects <> chkSFX.Checked Or mint_EffectVolume <> SliderSfx.Value Then
                    mbol_SoundEffects = chkSFX.Checked
                    mint_EffectVolume = CShort(SliderSfx.Value)
                    Write_EffectSettings()
                End If
                If mbol_Music <> chkMusic.Checked Or mint_MusicVolume <> SliderMusic.Value Then
                    mbol_Music = chkMusic.Checked
                    mint_MusicVolume = CShort(SliderMusic.Value)
                    Write_MusicSettings()
                End If
                Sound.VolumeSFX = SliderSfx.Value
                Sound.VolumeMod = SliderMusic.Value
                Format_Menu_Main()
        End Select
    End Sub

    ''' <summary>
    ''' Press events. On the main menu only Up and Down move the highlight. In play, buttons 1 and 4
    ''' start firing, button 2 toggles pause, and each direction sets its held flag before the
    ''' combined direction is recomputed. Confirming a menu item happens on release instead.
    ''' </summary>
    Private Sub HWButton_Press(ByVal iEnum As Integer, ByVal iKeyValue As Integer)
        Select Case CurrentGameWindow
            Case "Menu"
                If MenuName = "Main" Then
                    Select Case iEnum
                        Case HUP
                            Select_Prev_Menu_Item()
                        Case HDOWN
                            Select_Next_Menu_Item()
                    End Select
                End If
            Case "Game" 'Do the default game logic
                Select Case iEnum
                    Case HBUTTON1
                        gw.Firing = True
                    ' Pausing stops the game timer and the track. Resuming restarts the timer and
                    ' resumes music only if it is enabled. The Sound calls are wrapped because the
                    ' engine may not have opened.
                    Case HBUTTON2 'Pause
                        If PnlPause.Visible Then
                            PnlPause.Visible = False
                            Try
                                If mbol_Music Then Sound.ResumeMod()
                            Catch
                            End Try
                            gw.TimerStartTimer(GWSpeed)
                        Else
                            PnlPause.Visible = True
                            Try
                                Sound.PauseMod()
                            Catch
                            End Try
                            gw.TimerStopTimer()
                        End If
                    Case HBUTTON4
                        gw.Firing = True
                    Case HUP
                        btnUp = True
                        gw.NewDirection = Check_Direction()
                    Case HDOWN
                        btnDown = True
                        gw.NewDirection = Check_Direction()
                    Case HLEFT
                        btnLeft = True
                        gw.NewDirection = Check_Direction()
                    Case HRIGHT
                        btnRight = True
                        gw.NewDirection = Check_Direction()
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Release events. On any menu screen, letting go of button 1 or 4 runs HWButtonCommand, which
    ''' is the highlighted label or the sub-screen's cancel button. In play, releasing fire stops
    ''' firing, and releasing a direction clears its flag.
    ''' </summary>
    Private Sub HWButton_Release(ByVal iEnum As Integer, ByVal iKeyValue As Integer)
        Select Case CurrentGameWindow
            Case "Menu"
                Select Case iEnum
                    Case HBUTTON1
                        Run_Menu_Item(HWButtonCommand)
                    Case HBUTTON4
                        Run_Menu_Item(HWButtonCommand)
                End Select
            Case "Game" 'Do the default game logic
                Select Case iEnum
                    Case HBUTTON1
                        gw.Firing = False
                    Case HBUTTON4
                        gw.Firing = False
                    Case HUP
                        btnUp = False
                        gw.NewDirection = Check_Direction()
                    Case HDOWN
                        btnDown = False
                        gw.NewDirection = Check_Direction()
                    Case HLEFT
                        btnLeft = False
                        gw.NewDirection = Check_Direction()
                    Case HRIGHT
                        btnRight = False
                        gw.NewDirection = Check_Direction()
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Combines the held flags into one direction name for gw.NewDirection, with later checks
    ''' overriding earlier ones. Up with Left gives "UpLeft", Up with Down gives "Down", Left with
    ''' Right gives "Right", Up with Left and Right gives "UpRight", and nothing held gives "None".
    ''' </summary>
    Private Function Check_Direction() As String
        Dim strNewDirection As String = "None"
        If btnUp Then
            strNewDirection = "Up"
        End If

        If btnDown Then
            strNewDirection = "Down"
        End If

        If btnLeft Then
            strNewDirection = "Left"
        End If

        If btnRight Then
            strNewDirection = "Right"
        End If

        If btnUp And btnLeft Then
            strNewDirection = "UpLeft"
        End If

        If btnUp And btnRight Then
            strNewDirection = "UpRight"
        End If

        If btnDown And btnLeft Then
            strNewDirection = "DownLeft"
        End If

        If btnDown And btnRight Then
            strNewDirection = "DownRight"
        End If

        Return strNewDirection
    End Function


    ''' <summary>
    ''' Quit from the pause panel. It hides the HUD and panel, stops and removes the game window,
    ''' and rebuilds the menu from scratch, because GameMenu was released when play began. It then
    ''' routes buttons back to menu handling.
    ''' </summary>
    Private Sub PicYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PicYes.Click
        pnlHud.Visible = False
        PnlPause.Visible = False
        gw.RemoveAllSprites()
        gw.TimerStopTimer()
        Me.Controls.Remove(gw)
        gw.Dispose()
        Create_menu()
        Format_Menu_Main()
        CurrentGameWindow = "Menu"
    End Sub

    ''' <summary>
    ''' Resume from the pause panel, with the same effect as pressing button 2 again.
    ''' </summary>
    Private Sub PicNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PicNo.Click
        PnlPause.Visible = False
        Try
            If mbol_Music Then Sound.ResumeMod()
        Catch
        End Try
        gw.TimerStartTimer(GWSpeed)
    End Sub

    ''' <summary>
    ''' Dismisses the game-over panel. GameOver has already stopped the timer, so this only tears
    ''' the window down and rebuilds the menu.
    ''' </summary>
    Private Sub PicGameOver_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PicGameOver.Click
        pnlHud.Visible = False
        gw.RemoveAllSprites()
        Me.Controls.Remove(gw)
        gw.Dispose()
        Create_menu()
        Format_Menu_Main()
        CurrentGameWindow = "Menu"
        PnlGameOver.Visible = False
    End Sub

#End Region


#Region "Game Interaction Events"

    ''' <summary>
    ''' An enemy projectile hit the dragon. The projectile is flagged for the window to remove, a
    ''' one-frame hit flash is placed over the dragon for a short lifetime, and 25 health is taken.
    ''' </summary>
    Private Sub gw_PlayerHit(ByVal sprProjectile As Projectile) Handles gw.PlayerHit
        sprProjectile.MarkedForDelete = True
        If mbol_SoundEffects = True And mint_EffectVolume > 0 Then Sound.PlaySfx(sndDragonHit)

        Dim newSprite As Sprite
        Dim bm As Bitmap
        newSprite = New Sprite
        bm = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.DragonHit.PNG"))
        newSprite.X = gw.Dragon.X
        newSprite.Y = gw.Dragon.Y
        newSprite.IsActive = True
        newSprite.Load(bm, 0, 0, 1, 72, 45, 1)
        newSprite.FrameSpeed = 4
        newSprite.LifeTimeCounter = 1
        gw.AddSprite(newSprite)

        'Deplete Dragon Health
        PlayerHealth -= CShort(25)
        ' Health falls from 100 in steps of 25, so the colour changes at 75, 50 and 25, and the
        ' fourth hit reaches 0 and calls Player_Death. Player_Death restores 100 and dark green.
        Select Case PlayerHealth
            Case 75
                lblHealth.ForeColor = Color.SeaGreen
            Case 50
                lblHealth.ForeColor = Color.Orange
            Case 25
                lblHealth.ForeColor = Color.Red
        End Select

        lblHealth.Text = CStr(PlayerHealth) & "%"
        If PlayerHealth <= 0 Then
            Player_Death()
        End If
    End Sub

    ''' <summary>
    ''' The dragon touched an enemy. The enemy is removed and the dragon takes the same 25-point hit
    ''' as from a projectile, but no score is awarded.
    ''' </summary>
    Private Sub gw_PlayerEnemyHit(ByVal sprEnemy As Enemy) Handles gw.PlayerEnemyHit
        sprEnemy.MarkedForDelete = True
        If mbol_SoundEffects = True And mint_EffectVolume > 0 Then Sound.PlaySfx(sndEnemyhit)
        Dim newSprite As Sprite
        Dim bm As Bitmap
        newSprite = New Sprite
        bm = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.DragonHit.PNG"))
        newSprite.X = gw.Dragon.X
        newSprite.Y = gw.Dragon.Y
        newSprite.IsActive = True
        newSprite.Load(bm, 0, 0, 1, 72, 45, 1)
        newSprite.FrameSpeed = 4
        newSprite.LifeTimeCounter = 1
        gw.AddSprite(newSprite)

        'Deplete Dragon Health
        PlayerHealth -= CShort(25)
        Select Case PlayerHealth
            Case 75
                lblHealth.ForeColor = Color.SeaGreen
            Case 50
                lblHealth.ForeColor = Color.Orange
            Case 25
                lblHealth.ForeColor = Color.Red
        End Select

        lblHealth.Text = CStr(PlayerHealth) & "%"
        If PlayerHealth <= 0 Then
            Player_Death()
        End If
    End Sub

    ''' <summary>
    ''' Lives start at 3 and are shown after each loss as x2, x1, then x0. The fourth death takes
    ''' PlayerCount to -1 and ends the game without updating the label. Otherwise a 5-frame death
    ''' animation plays over the deactivated dragon and health refills.
    ''' </summary>
    Private Sub Player_Death()
        PlayerCount -= CShort(1)    'Remove a life
        If PlayerCount < 0 Then     'GameOver Case
            GameOver()
            Exit Sub
        Else
            lblLives.Text = "x" & CStr(PlayerCount)
            'Game still in process
            gw.Dragon.IsActive = False
            If mbol_SoundEffects = True And mint_EffectVolume > 0 Then Sound.PlaySfx(sndEnemyhit)
            Dim newSprite As Sprite
            Dim bm As Bitmap
            newSprite = New Sprite
            bm = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.DragonDie.png"))
            newSprite.X = gw.Dragon.X
            newSprite.Y = gw.Dragon.Y
            newSprite.IsActive = True
            newSprite.Load(bm, 0, 0, 5, 69, 62, 5)
            newSprite.FrameSpeed = 1
            newSprite.LifeTimeCounter = 18
            gw.AddSprite(newSprite)
            PlayerHealth = 100
            lblHealth.Text = CStr(PlayerHealth) & "%"
            lblHealth.ForeColor = Color.DarkGreen
        End If


    End Sub

    ''' <summary>
    ''' Also handles the window's EndLevel event. It stops play, writes the best score or level to
    ''' the registry only when beaten, and shows the game-over panel, whose click returns to the
    ''' menu.
    ''' </summary>
    Private Sub GameOver() Handles gw.EndLevel
        gw.TimerStopTimer()
        If GameScore > mlng_HighScore Then
            mlng_HighScore = GameScore
            Write_HighScore()
        End If
        If mintCurLevel > mint_HighestLevel Then
            mint_HighestLevel = mintCurLevel
            Write_HighLevel()
        End If
        PnlGameOver.Visible = True
    End Sub
    ''' <summary>
    ''' Spawns a wave only when the window reports no enemies left. Two rolls of 1 to 100 decide it:
    ''' the first sets the enemy count, and the second a gauntlet code that fixes or narrows each
    ''' enemy's type. For example, a first roll of 55 gives 3 enemies, and a second roll of 60 then
    ''' gives gauntlet 3, so each of the 3 enemies is type 0 or 1 at random.
    ''' </summary>
    Private Sub gw_MapTick(ByVal CurrentEnemyCount As Int16, ByVal MapPosition As Int16) Handles gw.MapTick
        'Here is were you arrange your enemy waves
        If CurrentEnemyCount <= 0 Then
            Dim intSubsteptocount As Int16
            Dim intEnemyLoop As Int16
            Dim intenemytype As Int16
            Dim Gauntlet As Int16
            Dim intrand As Int16
            'Need to create a wave, enemys are locked based on grid itile ID
            intrand = CShort(Int(100 * Rnd() + 1))
            Select Case intrand
                Case 0 To 40                         'Single gauntlet
                    intSubsteptocount = 4
                Case 41 To 70                        'Three man gauntlet
                    intSubsteptocount = 3
                Case 71 To 90                        'two man gauntlet
                    intSubsteptocount = 2
                Case 91 To 100                       'One man gauntlet
                    intSubsteptocount = 1
            End Select

            ' A fresh roll picks the gauntlet code, and each enemy count has its own table of
            ' codes.
            intrand = CShort(Int(100 * Rnd() + 1))
            Select Case intSubsteptocount
                Case 1 'Substep is 1 based
                    Select Case intrand
                        Case 1 To 10
                            Gauntlet = 1
                        Case 11 To 30
                            Gauntlet = 2
                        Case 31 To 80
                            Gauntlet = 4
                        Case 81 To 100
                            Gauntlet = 6
                    End Select
                Case 2
                    Select Case intrand
                        Case 1 To 20
                            Gauntlet = 3
                        Case 21 To 40
                            Gauntlet = 4
                        Case 41 To 60
                            Gauntlet = 5
                        Case 61 To 80
                            Gauntlet = 6
                        Case 81 To 100
                            Gauntlet = 7
                    End Select

                Case 3
                    Select Case intrand
                        Case 1 To 25
                            Gauntlet = 1
                        Case 26 To 50
                            Gauntlet = 2
                        Case 51 To 75
                            Gauntlet = 3
                        Case 76 To 90
                            Gauntlet = 4
                        Case 91 To 100
                            Gauntlet = 5
                    End Select
                Case 4
                    Select Case intrand
                        Case 1 To 40
                            Gauntlet = 1
                        Case 41 To 80
                            Gauntlet = 2
                        Case 81 To 90
                            Gauntlet = 4
                        Case 91 To 100
                            Gauntlet = 8
                    End Select
            End Select

            ' Codes 1, 2, 4 and 6 give one fixed type (0, 1, 2 and 3). Codes 3, 5 and 7 choose
            ' between two neighbouring types (0 or 1, 1 or 2, 2 or 3), and code 8 chooses any of
            ' the four. Random choices are made per enemy, so one wave can mix types.
            For intEnemyLoop = 1 To intSubsteptocount
                Select Case Gauntlet
                    Case 1
                        intenemytype = 0
                    Case 2
                        intenemytype = 1
                    Case 3
                        intenemytype = CShort(Int(2 * Rnd() + 0))
                    Case 4
                        intenemytype = 2
                    Case 5
                        intenemytype = CShort(Int(2 * Rnd() + 1))
                    Case 6
                        intenemytype = 3
                    Case 7
                        intenemytype = CShort(Int(2 * Rnd() + 2))
                    Case 8
                        intenemytype = CShort(Int(4 * Rnd() + 0))
                End Select
                Add_Enemy(intenemytype)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The Projectile passed in is replaced by a new 9 by 23 fireball at the given point. It moves
    ''' at 10 in direction 90, which is what GetAngleBetween returns for a target straight above,
    ''' and is owned by the player so the window can tell it from enemy fire.
    ''' </summary>
    Private Sub gw_DragonFire(ByVal sprProjectile As Projectile, ByVal x As Int16, ByVal y As Int16) Handles gw.DragonFire
        ' Plays the firing sound
        If mbol_SoundEffects = True And mint_EffectVolume > 0 Then Sound.PlaySfx(sndFireBall)
        sprProjectile = New Projectile
        Dim bm As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.FireBall.png"))
        sprProjectile.X = x
        sprProjectile.Y = y
        sprProjectile.Owner = Projectile.enumOwner.Player
        sprProjectile.Velocity = 10
        sprProjectile.Direction = 90
        sprProjectile.Check_Collision = True
        sprProjectile.Collision_Rectangle_Height = 6
        sprProjectile.Collision_Rectangle_Width = 9
        sprProjectile.Collision_Rectangle_Xoffset = 0
        sprProjectile.Collision_Rectangle_Yoffset = 0
        sprProjectile.IsActive = True
        sprProjectile.Load(bm, 0, 0, 1, 9, 23, 1)
        sprProjectile.CurrentFrame = 0
        gw.AddProjectile(sprProjectile)
    End Sub

    ''' <summary>
    ''' A player shot hit an enemy. Both are flagged for removal, and a 4-frame 32 by 32 explosion
    ''' plays in the enemy's place for 4 lifetime steps. The enemy's ScoreValue is added to both the
    ''' score and the ExtraLife tally.
    ''' </summary>
    Private Sub gw_EnemyHit(ByVal sprProjectile As Projectile, ByVal sprEnemy As Enemy) Handles gw.EnemyHit
        sprProjectile.MarkedForDelete = True
        sprEnemy.MarkedForDelete = True
        Dim newSprite As Sprite
        Dim bm As Bitmap
        newSprite = New Sprite
        bm = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.exlpode.png"))
        newSprite.X = sprEnemy.X
        newSprite.Y = sprEnemy.Y
        newSprite.IsActive = True
        newSprite.Load(bm, 0, 0, 4, 32, 32, 4)
        newSprite.FrameSpeed = 1
        newSprite.LifeTimeCounter = 4

        GameScore += sprEnemy.ScoreValue
        ExtraLife += sprEnemy.ScoreValue 'Determin Extra life increments
        lblScore.Text = CStr(GameScore)
        gw.AddSprite(newSprite)

        If mbol_SoundEffects = True And mint_EffectVolume > 0 Then Sound.PlaySfx(sndEnemyhit)
    End Sub

    ''' <summary>
    ''' Builds an enemy from LevelEnemys(Num), so Num must be 0 to 3 and LoadLevel must already have
    ''' run. The start X is 20 to 219 and the start Y 0 to 149. The movement pattern is a random
    ''' enumMovement value from 0 to 6, and the direction comes from the enemy's own GetInitialAngle
    ''' once the start point is set.
    ''' </summary>
    Private Sub Add_Enemy(ByVal Num As Int16)
        'NUM is stored in the enum grid added to the level

        Dim newEnemy As Enemy = New Enemy
        newEnemy.StartingX = CShort(Int(200 * Rnd() + 20))
        newEnemy.StartingY = CShort(Int(150 * Rnd()))
        newEnemy.Direction = CInt(newEnemy.GetInitialAngle())

        newEnemy.Load(LevelEnemys(Num).EnemyImage, 0, 0, LevelEnemys(Num).FrameCount, LevelEnemys(Num).FrameWidth, LevelEnemys(Num).FrameHeight, LevelEnemys(Num).FramesPerRow)
        newEnemy.Collision_Rectangle_Height = LevelEnemys(Num).ColRectHeight
        newEnemy.Collision_Rectangle_Width = LevelEnemys(Num).ColRectWidth
        newEnemy.Collision_Rectangle_Xoffset = LevelEnemys(Num).ColRectXoffset
        newEnemy.Collision_Rectangle_Yoffset = LevelEnemys(Num).ColRectYoffset
        newEnemy.Velocity = LevelEnemys(Num).Velocity
        newEnemy.FiringInterval = LevelEnemys(Num).FiringInterval
        newEnemy.Accuracy = LevelEnemys(Num).Accuracy
        newEnemy.ScoreValue = LevelEnemys(Num).ScoreValue
        newEnemy.Pattern = CType(Int(7 * Rnd() + 0), Enemy.enumMovement)
        newEnemy.SecsToLive = 10
        newEnemy.FrameSpeed = 1

        'The following needs to be set, or the timer will always show them as allowed to fire
        newEnemy.CanFire = True

        gw.AddEnemy(newEnemy)
    End Sub

    ''' <summary>
    ''' Each firing event rolls 1 to 100. A roll at or below the enemy's Accuracy fires a fireball
    ''' aimed at the dragon; otherwise a slower bullet goes in the fixed direction 270. With type
    ''' 0's accuracy of 10, about one shot in ten is aimed.
    ''' </summary>
    Private Sub gw_EnemyFire(ByVal Enemy As Enemy) Handles gw.EnemyFire
        Dim sprProjectile As New Projectile
        Dim intrand As Int16

        intrand = CShort(Int(100 * Rnd() + 1))
        If intrand <= Enemy.Accuracy Then
            Dim intAngle As Integer = CInt(GetAngleBetween(Enemy.X, Enemy.Y, gw.Dragon.X, gw.Dragon.Y))
            Dim bm As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.EnemyFireBall.png"))
            ' Centres the shot horizontally on the enemy and starts it halfway down the enemy's
            ' height.
            sprProjectile.X = Enemy.X + ((Enemy.Width \ 2) - (sprProjectile.Width \ 2))
            sprProjectile.Y = Enemy.Y + (Enemy.Height \ 2)
            sprProjectile.Owner = Projectile.enumOwner.Enemy
            sprProjectile.Velocity = 7
            sprProjectile.Direction = intAngle
            sprProjectile.Check_Collision = True
            sprProjectile.Collision_Rectangle_Height = 8
            sprProjectile.Collision_Rectangle_Width = 8
            sprProjectile.Collision_Rectangle_Xoffset = 0
            sprProjectile.Collision_Rectangle_Yoffset = 0
            sprProjectile.IsActive = True
            sprProjectile.Load(bm, 0, 0, 1, 14, 14, 1)
            sprProjectile.CurrentFrame = 0
            gw.AddProjectile(sprProjectile) 'track the projectile on the game window
        Else
            Dim bm As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Dragon_Wrath_Demo.bullets.png"))
            sprProjectile.X = Enemy.X + ((Enemy.Width \ 2) - 6)
            sprProjectile.Y = Enemy.Y + (Enemy.Height \ 2)
            sprProjectile.Owner = Projectile.enumOwner.Enemy
            sprProjectile.Velocity = 5
            ' 270 is what GetAngleBetween returns for a target straight below, that is, at a
            ' larger Y.
            sprProjectile.Direction = 270
            sprProjectile.Check_Collision = True
            sprProjectile.Collision_Rectangle_Height = 8
            sprProjectile.Collision_Rectangle_Width = 8
            sprProjectile.Collision_Rectangle_Xoffset = 0
            sprProjectile.Collision_Rectangle_Yoffset = 0
            sprProjectile.IsActive = True
            sprProjectile.Load(bm, 0, 0, 5, 12, 11, 5)
            ' Picks one of the first four of the five bullet frames at random, so bullets vary in
            ' look.
            sprProjectile.CurrentFrame = CInt(Int(4 * Rnd() + 0))
            gw.AddProjectile(sprProjectile) 'track the projectile on the game window
        End If
    End Sub

#End Region

#Region "Sound Section"

    ''' <summary>
    ''' The engine and all four effect objects are created before opening, so they exist even if
    ''' opening fails. A failure only turns the two sound flags off, and the PlaySfx guards and
    ''' Load_Music then respect those flags.
    ''' </summary>
    Private Sub Initialize_Sound()
        'This routine must be called first before any other thing
        Sound = New HekkusSound
        sndMod = New HekkusModule
        sndFireBall = New HekkusSoundFX
        sndEnemyhit = New HekkusSoundFX
        sndDragonHit = New HekkusSoundFX
        sndBeep = New HekkusSoundFX

        'Initialize Hekkus sound engine
        Try
            Sound.Open(22050, 2, 4, False)
        Catch ex As Exception
            MessageBox.Show("Error initializing sound.  Dragon Wrath will play without sound")
            mbol_SoundEffects = False
            mbol_Music = False
        End Try

        sndFireBall.LoadFile("Fireball.wav")
        sndEnemyhit.LoadFile("EnemyHit.wav")
        sndDragonHit.LoadFile("DragonHit.wav")
        sndBeep.LoadFile("beep.wav")
    End Sub

    ''' <summary>
    ''' Stops the current track first, so turning music off or to zero volume still silences it. The
    ''' new track loops at the stored music volume only if the file loads.
    ''' </summary>
    Private Sub Load_Music()
        'Loads a new tract and plays it if music is on
        Sound.StopMod()
        If mbol_Music = False Then Exit Sub
        If mint_MusicVolume <= 0 Then Exit Sub
        If sndMod.LoadFile(ModFileName) Then
            sndMod.Loop = True
            Sound.VolumeMod = mint_MusicVolume
            Sound.PlayMod(sndMod)
        End If
    End Sub

    ''' <summary>
    ''' Applies the new level and plays a beep as feedback. The Try is needed because Read_Registry
    ''' sets the slider values in Form1_Load before Initialize_Sound creates Sound, so this handler
    ''' can run while Sound is Nothing.
    ''' </summary>
    Private Sub SliderSfx_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SliderSfx.ValueChanged
        Try
            Sound.SetVolumeSFX(SliderSfx.Value)
            Sound.PlaySfx(sndBeep)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets both the music and effects levels to the music slider's value, so the beep is heard at
    ''' the music level. Leaving options afterwards sets the effects level back from the effects
    ''' slider.
    ''' </summary>
    Private Sub SliderMusic_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SliderMusic.ValueChanged
        Try
            Sound.SetVolumeMod(SliderMusic.Value)
            Sound.SetVolumeSFX(SliderMusic.Value)
            Sound.PlaySfx(sndBeep)
        Catch
        End Try
    End Sub

#End Region

#Region "Registry Functions"

    ''' <summary>
    ''' Opens the game's key under LocalMachine, creating it if it is absent. A key with no values
    ''' counts as a first run and gets defaults (both sounds on, volumes 32, high score 0, level 1),
    ''' which are also pushed into the options controls. Otherwise each value is read with a
    ''' fallback, so a missing one gives sound on, volume 10, score 0 or level 1.
    ''' </summary>
    Private Sub Read_Registry()
        'This sub creates the registry tree if needed or then reads it in if it exists
        'First we check to see if the registry key of the game exists, if not we create it
        'Always create if necessary
        RegistryKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey(RegistryPath)
        'If it is a new Key, write out the settings and exit
        If RegistryKey.ValueCount = 0 Then
            'Sound Effects key was not found, create it and populate it
            RegistryKey.SetValue("SoundEffects", "true")
            mbol_SoundEffects = True
            chkSFX.Checked = True
            RegistryKey.SetValue("Music", "true")
            mbol_Music = True
            chkMusic.Checked = True
            RegistryKey.SetValue("EffectVolume", "32")
            mint_EffectVolume = 32
            SliderSfx.Value = mint_EffectVolume
            RegistryKey.SetValue("MusicVolume", "32")
            mint_MusicVolume = 32
            SliderMusic.Value = mint_MusicVolume
            RegistryKey.SetValue("HighScore", "0")
            mlng_HighScore = 0
            RegistryKey.SetValue("HighLevel", "1")
            mint_HighestLevel = 1
        Else
            'Retrieve the saved content
            mbol_SoundEffects = CBool(RegistryKey.GetValue("SoundEffects", "true"))
            ' Setting the checkboxes and sliders here fills the options screen before it is first
            ' shown; Boolean values written as "True" or "False" convert back through CBool.
            chkSFX.Checked = mbol_SoundEffects
            mbol_Music = CBool(RegistryKey.GetValue("Music", "true"))
            chkMusic.Checked = mbol_Music
            mint_EffectVolume = CShort(RegistryKey.GetValue("EffectVolume", "10"))
            SliderSfx.Value = mint_EffectVolume
            mint_MusicVolume = CShort(RegistryKey.GetValue("MusicVolume", "10"))
            SliderMusic.Value = mint_MusicVolume
            mlng_HighScore = CLng(RegistryKey.GetValue("HighScore", "0"))
            mint_HighestLevel = CShort(RegistryKey.GetValue("HighLevel", "1"))
        End If
    End Sub

    ''' <summary>
    ''' Called from GameOver only when the new score beats the stored one; Write_HighLevel is used
    ''' the same way for the level.
    ''' </summary>
    Private Sub Write_HighScore()
        RegistryKey.SetValue("HighScore", CStr(mlng_HighScore))
    End Sub
    Private Sub Write_HighLevel()
        RegistryKey.SetValue("HighLevel", CStr(mint_HighestLevel))
    End Sub

    ''' <summary>
    ''' Only called when a setting changed on leaving the options screen. The volume saved is the
    ''' effects slider's, which the caller has just stored; the engine's level may still be the
    ''' music slider's, since that slider beeps at its own level.
    ''' </summary>
    Private Sub Write_EffectSettings()
        RegistryKey.SetValue("SoundEffects", CStr(mbol_SoundEffects))
        RegistryKey.SetValue("EffectVolume", CStr(mint_EffectVolume))
    End Sub

    ''' <summary>
    ''' Stores the music flag and the engine's current music level, which the music slider's change
    ''' handler keeps in step with the slider.
    ''' </summary>
    Private Sub Write_MusicSettings()
        RegistryKey.SetValue("Music", CStr(mbol_Music))
        RegistryKey.SetValue("MusicVolume", CStr(Sound.VolumeMod))
    End Sub

#End Region

    ''' <summary>
    ''' Returns a direction in degrees for travel from the first point to the second, in the same
    ''' convention as the fixed shot directions. Traces with Y growing downward: a target to the
    ''' right gives dirint 90 and result 360; below gives dirint 0 and result 270; left gives dirint
    ''' -90 and result 180; above gives dirint 180 and result 90; up and to the right gives dirint
    ''' 135 and result 45.
    ''' </summary>
    Private Function GetAngleBetween(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Decimal
        'Returns the initail angle needed for an enemy to travel ,x1 and y1 represent the start coords, x2 y2 are the HANDS coords
        'It needs to be based on the Map
        Dim dirrad As Integer
        Dim dirint As Integer
        Dim diranglenorm As Integer


        ' Atan2 is given the X difference first and the Y difference second, so its angle is
        ' measured from the Y axis. The fixed multiplier scales it so that a quarter turn becomes
        ' about 90: for example, 1.5708 becomes 89.96, which rounds to 90.
        dirint = CInt(57.27272727272727 * Math.Atan2((x2 - x1), (y2 - y1)))
        dirrad = CInt(Math.Atan2((x2 - x1), (y2 - y1)))

        'For some reason the angle solves the reverse of what what windows expects, so correct it
        If dirint >= 0 And dirint <= 90 Then
            diranglenorm = 90 - dirint
        ElseIf dirint > -180 And dirint < 0 Then
            diranglenorm = Math.Abs(dirint) + 90
        Else
            diranglenorm = 180 - dirint + 270
        End If

        diranglenorm = 360 - diranglenorm   ' Correct the reverse rotation
        Return diranglenorm
    End Function

End Class

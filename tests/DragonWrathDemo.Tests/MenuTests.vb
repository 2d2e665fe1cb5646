''' <summary>
''' Drives the real main menu through Game.Play. The first script has no Yield, so its asserts run
''' on the first tick: New Game is highlighted and the Exit sprite sits at (214, 0) of a 240×320
''' menu. The second moves the highlight with Up and Down, where Up from New Game wraps to
''' mnuMainExit and skips the Exit sprite. A tap highlights Options and a second tap opens it,
''' Cancel returns, and button 4 opens About once it is highlighted.
''' </summary>
Public Class MenuTests

    <Fact>
    Public Sub StartShowsTheMainMenuWithNewGameHighlighted()
        Game.Play(Iterator Function(frm As Form1)
                      Assert.Equal(Highlighted("mnuMainNew"), MenuState(frm))
                      Dim exitButton As Sprite = MenuSprite(frm, 0)
                      Assert.Equal(New Point(214, 0), New Point(exitButton.X, exitButton.Y))
                      Assert.Equal(New Size(240, 320), GameMenu(frm).ClientSize)
                  End Function)
    End Sub

    <Fact>
    Public Sub ButtonsAndTapsMoveTheHighlightAndRunItems()
        Game.Play(Iterator Function(frm As Form1)
                      Yield Press("Up")
                      Yield Function() MenuState(frm) = Highlighted("mnuMainExit")
                      Yield Press("Down")
                      Yield Function() MenuState(frm) = Highlighted("mnuMainNew")
                      Yield Press("Down")
                      Yield Function() MenuState(frm) = Highlighted("mnuMainHighScore")

                      Yield Tap(GameMenu(frm), MenuSprite(frm, 3))
                      Yield Function() MenuState(frm) = Highlighted("mnuMainOptions")
                      Yield Tap(GameMenu(frm), MenuSprite(frm, 3))
                      Yield Function() MenuState(frm) = "Exit mnuOptionsCancel"
                      Assert.True(Member(Of CheckBox)(frm, "chkSFX").Visible)
                      Yield Tap(GameMenu(frm), MenuSprite(frm, 1))
                      Yield Function() MenuState(frm) = Highlighted("mnuMainNew")

                      Yield Press("Up")
                      Yield Press("Up")
                      Yield Function() MenuState(frm) = Highlighted("mnuMainAbout")
                      Yield Press("4")
                      Yield Function() MenuState(frm) = "Exit mnuCancel"
                  End Function)
    End Sub

End Class

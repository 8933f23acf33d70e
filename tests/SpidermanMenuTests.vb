Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' Tests of settings files, menus, suits and registration with the runner's mod menu, each on a
''' fresh game folder.
''' </summary>
Public Class SpidermanMenuTests

    ''' <summary>
    ''' Both paths are relative to the working directory Reset sets, so they read and write the temp
    ''' copy.
    ''' </summary>
    Private Const Ini As String = "Scripts/Spiderman.ini"
    Private Const Suits As String = "Scripts/Spiderman Files/Suits"
    ''' <summary>
    ''' xUnit makes a new class instance for each test, so this list holds only the current test's
    ''' add requests.
    ''' </summary>
    Private addRequests As New List(Of Object())

    ''' <summary>A fresh world and player; the runner's mod menu answers "add" while the script starts.</summary>
    Private Function Start(Optional ByVal prepare As Action = Nothing) As Spiderman
        Host.Reset()
        ' prepare runs after Reset but before the constructor, so any files it writes are what the
        ' script reads when it starts.
        If prepare IsNot Nothing Then prepare()
        Return StartSpiderman(AddressOf addRequests.Add)
    End Function

    Private Function Setting(ByVal key As String) As String
        Return New CustomIniFile(Ini).ReadINI(key, "general")
    End Function

    <Fact>
    Public Sub StartWritesDefaultSettingsLoadsMenusSuitsSoundsAndRegistersWithTheModMenu()
        Dim s As Spiderman = Start()
        Dim text As String = IO.File.ReadAllText(Ini)
        ' With no settings file, start writes these defaults.
        Assert.Contains("hkWebSwing=X", text)
        Assert.Contains("xhkWebShoot=7", text)
        Assert.Contains("bStartWithPowersOn=0", text)
        Assert.Contains("initial_suit=", text)
        Assert.Equal(Keys.X, Field(s, "hkWebSwing"))
        Assert.Equal(10, CType(Field(s, "mMenu"), Menuz).count())
        Assert.Equal(12, CType(Field(s, "mControls"), Menuz).count())
        ' No suit files: the sample suit is written and listed.
        Dim mSuits As Menuz = Field(s, "mSuits")
        ' With no suit files there are two items: the written sample suit and one more, against
        ' three in the suits test with two suit files.
        Assert.Equal(2, mSuits.count())
        Assert.True(IO.File.Exists(Suits & "/Suit_sample.ini"))
        Assert.Equal(4, CType(Field(s, "spiderSenseSounds"), IList).Count)
        Assert.True(Field(s, "bTexturesOk"))
        ' The second element of the last add request carries the name the script registers.
        Assert.Equal("Spiderman IV", addRequests.Last()(1))
        Assert.True(Field(s, "bAddedToModsList"))
        Assert.False(Field(s, "bPowersOn"))
        ' Handlers are bound: the mod menu's show command opens the menu, drawing shows it.
        s.Commands("mainMenuShow")(Nothing, New ObjectCollection(Nothing))
        Assert.Contains("> Powers: False", Screen(s))
    End Sub

    <Fact>
    Public Sub StartTurnsThePowersOnInTheInitialSuitWhenTheSettingsSaySo()
        ' Lines end with vbLf, and the file exists before the script starts.
        Dim s As Spiderman = Start(Sub() IO.File.WriteAllText(Ini, "[general]" & vbLf & "bStartWithPowersOn=1" & vbLf & "initial_suit=spidey_black" & vbLf))
        Assert.True(Field(s, "bPowersOn"))
        Assert.Equal("spidey_black", Game.LocalPlayer.Model.Name)
        Assert.Equal(500, Game.LocalPlayer.Character.Health)
        Assert.Equal(100, Game.LocalPlayer.Character.Armor)
        Assert.Equal("True", CType(Field(s, "mMenu"), Menuz).findItem("modon").descriptionAdd)
    End Sub

    <Fact>
    Public Sub ConsoleQuestionMarkNamesTheCommandAndSpidermanOpensTheMenu()
        Dim s As Spiderman = Start()
        s.DoConsoleCommand("?")
        Assert.Contains("spiderman - Show SpidermanIV menu", Game.Console.Lines)
        ' "?" only prints to the console, so the menu stays closed.
        Assert.DoesNotContain("Spiderman IV", Screen(s))
        s.DoConsoleCommand("spiderman")
        Assert.Contains("Spiderman IV|> Powers: False|Invincible: False|Suits", Screen(s))
    End Sub

    <Fact>
    Public Sub MainMenuMovesPicksAndEachToggleFlipsShowsAndSavesItsState()
        Dim s As Spiderman = Start()
        ' Each toggle maps to its settings key. Invincible has Nothing, so its state is not
        ' checked in the file.
        Dim toggles As New Dictionary(Of String, String) From {
            {"Invincible", Nothing}, {"Player shake fix", "bUsePlayerShakeFix"}, {"Heading fix", "bUseHeadingFix"},
            {"Video editor fix", "bVideoEditorFix"}, {"Start with powers on", "bStartWithPowersOn"}}
        For Each t As KeyValuePair(Of String, String) In toggles
            ' For each toggle, the first Enter must show True and the second False.
            For Each state As String In {"True", "False"}
                s.DoConsoleCommand("spiderman")
                ' Down from wherever the highlight is until it reaches the item, as a user would.
                While Not Screen(s).Contains("> " & t.Key & ":")
                    Press(s, Keys.Down)
                End While
                Press(s, Keys.Enter)
                ' Choosing an item closes the menu.
                Assert.DoesNotContain("Spiderman IV", Screen(s))
                s.DoConsoleCommand("spiderman")
                Assert.Contains("> " & t.Key & ": " & state, Screen(s))
                ' The settings file stores 1 for True and 0 for False.
                If t.Value IsNot Nothing Then Assert.Equal(If(state = "True", "1", "0"), Setting(t.Value))
            Next
        Next
        ' Up wraps to Close; Enter closes. The mod menu's close hides it too.
        Press(s, Keys.Up)
        While Not Screen(s).Contains("> Close")
            Press(s, Keys.Up)
        End While
        Press(s, Keys.Enter)
        Assert.DoesNotContain("Spiderman IV", Screen(s))
        s.Commands("mainMenuShow")(Nothing, New ObjectCollection(Nothing))
        Assert.Contains("Spiderman IV", Screen(s))
        ' The mod menu's close command hides the menu too.
        s.Commands("mainMenuClose")(Nothing, New ObjectCollection(Nothing))
        Assert.DoesNotContain("Spiderman IV", Screen(s))
    End Sub

    <Fact>
    Public Sub ControlsPageListsEachActionsKeyAndPadButtonAndBackReturns()
        Dim s As Spiderman = Start()
        s.DoConsoleCommand("spiderman")
        ' Four Downs move from Powers to Controls, the fifth item, and Enter opens its page.
        Press(s, Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Enter)
        Dim page As String = Screen(s)
        ' Each action reads "key / pad button"; the game's jump has only a key.
        Assert.Contains("Controls|> Web shoot: E / RT|Web swing: X / RB|Punch: R / B|Kick: T / Y|Disarm, rip driver: G / LB|Web stun: V / LT|Jump to spot: B / RS|Jump (game's jump key): X|Throw vehicle: H / LS|Photo mode: P / DPadLeft|Take photo: K / A|Back", page)
        Press(s, Keys.Back)
        Assert.Contains("Spiderman IV|", Screen(s))
        ' Back returns with the highlight still on Controls.
        Assert.Contains("> Controls", Screen(s))
        ' The Back item does the same.
        Press(s, Keys.Enter, Keys.Up, Keys.Enter)
        Assert.Contains("Spiderman IV|", Screen(s))
    End Sub

    <Fact>
    Public Sub SuitsPageListsTheSuitFilesPickingOneChangesTheModelAndZSavesItAsInitialSuit()
        Dim s As Spiderman = Start(Sub()
                                       IO.Directory.CreateDirectory(Suits)
                                       IO.File.WriteAllText(Suits & "/suit_classic.ini", "[suit]" & vbLf & "name=Classic" & vbLf & "model=spidey_classic" & vbLf)
                                       IO.File.WriteAllText(Suits & "/suit_black.ini", "[suit]" & vbLf & "name=Black" & vbLf & "model=spidey_black" & vbLf)
                                       IO.File.WriteAllText(Suits & "/suit_noname.ini", "[suit]" & vbLf & "model=spidey_red" & vbLf)
                                       ' other.ini has a name and model but must not be listed;
                                       ' because suit files exist, no sample is written.
                                       IO.File.WriteAllText(Suits & "/other.ini", "[suit]" & vbLf & "name=Other" & vbLf & "model=spidey_other" & vbLf)
                                   End Sub)
        s.DoConsoleCommand("spiderman")
        ' Two Downs from Powers reach Suits.
        Press(s, Keys.Down, Keys.Down, Keys.Enter)
        Dim page As String = Screen(s)
        Assert.Contains("Black", page)
        Assert.Contains("Classic", page)
        Assert.DoesNotContain("Other", page)
        Assert.DoesNotContain("sample", page)
        Assert.Equal(3, CType(Field(s, "mSuits"), Menuz).count())
        While Not Screen(s).Contains("> Classic")
            Press(s, Keys.Down)
        End While
        Press(s, Keys.Enter)
        Assert.Equal("spidey_classic", Game.LocalPlayer.Model.Name)
        ' Z saves the suit just picked as initial_suit.
        Press(s, Keys.Z)
        Assert.Equal("spidey_classic", Setting("initial_suit"))
        ' Close returns to the main menu.
        While Not Screen(s).Contains("> Close")
            Press(s, Keys.Down)
        End While
        Press(s, Keys.Enter)
        Assert.Contains("Spiderman IV|", Screen(s))
    End Sub

    <Fact>
    Public Sub PowersItemTurnsThePowersOnAndOffOnThePlayer()
        Dim s As Spiderman = Start()
        Dim p As Ped = Game.LocalPlayer.Character
        s.DoConsoleCommand("spiderman")
        ' The highlight opens on Powers, so Enter turns the powers on.
        Press(s, Keys.Enter)
        Assert.True(Field(s, "bPowersOn"))
        Assert.Equal(500, p.Health)
        Assert.Equal(100, p.Armor)
        Assert.Equal("spiderman", p.Anims.Single().SetName)
        ' Turning powers on leaves exactly two objects of that model in the world.
        Assert.Equal(2, World.GetAllObjects("gb_comb01").Length)
        s.DoConsoleCommand("spiderman")
        Assert.Contains("> Powers: True", Screen(s))
        ' Off: back in the player's own model, max health 100.
        p.Model = New Model("spidey_black")
        Press(s, Keys.Enter)
        Assert.False(Field(s, "bPowersOn"))
        Assert.Equal("player", Game.LocalPlayer.Model.Name)
        Assert.Equal(100, p.MaxHealth)
        Assert.NotEmpty(NativesCalled("SET_CHAR_DEFAULT_COMPONENT_VARIATION"))
        s.DoConsoleCommand("spiderman")
        Assert.Contains("> Powers: False", Screen(s))
    End Sub

    <Fact>
    Public Sub PadSelectButtonPicksTheHighlightedItemThroughTheTick()
        Dim s As Spiderman = Start()
        s.DoConsoleCommand("spiderman")
        Press(s, Keys.Down)
        ' Button 0 is reported just pressed, and the next tick, not a key event, makes the
        ' selection.
        Native.Function.JustPressedButtons.Add(0)
        s.DoTick()
        Assert.True(Field(s, "bInvincible"))
        ' On the controls page the pad's select on Back returns to the main menu.
        s.DoConsoleCommand("spiderman")
        ' Enter opens Controls, and Up wraps the highlight from its first item to Back.
        Press(s, Keys.Down, Keys.Down, Keys.Down, Keys.Enter, Keys.Up)
        Native.Function.JustPressedButtons.Add(0)
        s.DoTick()
        Assert.Contains("Spiderman IV|", Screen(s))
    End Sub

End Class

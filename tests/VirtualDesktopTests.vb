''' <summary>
''' A change of virtual desktop applies the profile of the same name, as AutoSwitchMode says.
''' </summary>
Public Class VirtualDesktopTests
    Private ReadOnly _manager As ProfileManager

    Public Sub New()
        ResetState()
        _manager = MakeWorkAndHome()
    End Sub

    ''' <summary>
    ''' The watcher takes its first reading as the starting point, without an event.
    ''' </summary>
    Private Shared Function StartWatching(mode As VirtualDesktopAutoSwitchMode) As MainForm
        SaveSettings(Sub(s)
                         s.AutoSwitchOnVirtualDesktop = True
                         s.AutoSwitchMode = mode
                     End Sub)
        Dim form = StartProgram()
        SetVirtualDesktop("Desktop 1")
        Pump(1000)
        Return form
    End Function

    <Fact>
    Public Sub MatchingDesktopAppliesWallpapersOnly()
        Dim homeImage = _manager.FindByName("Home").GetRepresentativeWallpaper()
        Using form = StartWatching(VirtualDesktopAutoSwitchMode.WallpapersOnly)
            SetVirtualDesktop("Nowhere")
            Pump(1000)
            Assert.DoesNotContain(homeImage, Wallpapers())
            SetVirtualDesktop("home")
            Assert.True(PumpUntil(Function() Wallpapers().SequenceEqual({homeImage})))
            Assert.Equal({"work.txt"}, DesktopEntries())
            Assert.Equal("Work", ActiveName())
            ' The active profile's desktop gets its own wallpapers back.
            SetVirtualDesktop("Work")
            Assert.True(PumpUntil(Function() Wallpapers().SequenceEqual({_manager.FindByName("Work").GetRepresentativeWallpaper()})))
        End Using
    End Sub

    <Fact>
    Public Sub MatchingDesktopAppliesTheFullProfileWithoutAsking()
        Using form = StartWatching(VirtualDesktopAutoSwitchMode.FullProfile)
            Dim captions = Answer(DialogResult.No,
                                  Sub()
                                      SetVirtualDesktop("Home")
                                      Assert.True(PumpUntil(Function() ActiveName() = "Home"))
                                  End Sub)
            Assert.Empty(captions)
            Assert.Equal({"home.txt"}, DesktopEntries())
        End Using
    End Sub
End Class

''' <summary>
''' Checks the size and standard parsers, the bolt-axis and reach match against hole points, and the
''' licence check's 30-second refusal window kept in the registry.
''' </summary>
Public Class RulesTests
    <Fact>
    Sub SizeTextsAreReadAsTheChecksNeedThem()
        ' M10X1.25 comes back as M10 X 1.25, keeping the X's case, and input with no M size gives
        ' empty.
        Assert.Equal("M10 x 1.5", GetMSize("JIS B 1180 - M10 x 1.5 x 30-N"))
        Assert.Equal("M10 X 1.25", GetMSize("ISO M10X1.25"))
        Assert.Equal("M12", GetMSize("M12"))
        Assert.Equal("", GetMSize("no size"))
        ' Without a leading M or digit, thread size and number parsing give empty.
        Assert.Equal("8", GetThreadSize("M8x1.25"))
        Assert.Equal("10", GetThreadSize("M10"))
        Assert.Equal("", GetThreadSize("8x1.25"))
        Assert.Equal("1.25", GetNumOnly("1.25mm"))
        Assert.Equal("", GetNumOnly(" 1.25"))
        Assert.Equal("ISO", GetBtype("JIS ISO"))
        Assert.Equal("JIS", GetBtype("jis b 1180"))
        Assert.Equal("", GetBtype("DIN 933"))
    End Sub

    <Fact>
    Sub ABoltMatchesAHoleOnItsAxisWithinItsReach()
        ' A bolt whose origin is 6.4 mm above the hole, reaching 8.5 mm, pointing down.
        Dim bolt() As Object = {0.0, 0.0, 0.0064, 0.0, 0.0, -1.0, 0.0085}
        Dim x() As Object = {0.0, 0.003, 0.0}
        Dim y() As Object = {0.0, 0.0, 0.0}
        Dim z() As Object = {0.0, 0.0, -0.02}
        Dim up() As Object = {1.0, 1.0, 1.0}
        Dim flat() As Object = {0.0, 0.0, 0.0}
        ' Hole 1 is 3 mm off the axis, so only holes 0 and 2 qualify.
        Assert.Equal({0, 2}, CkBoxVect(bolt, x, y, z, flat, flat, up))
        ' Hole 0 lies 6.4 mm from the bolt origin, within the 8.5 mm reach, giving 1, while hole 2
        ' lies 26.4 mm away, giving -1.
        Assert.Equal(1, CkLength(bolt, x(0), y(0), z(0)))
        Assert.Equal(-1, CkLength(bolt, x(2), y(2), z(2)))
    End Sub

    <Fact>
    Sub LicenceCheckAtBootRefusesWithin30SecondsOfAFailure()
        ClearLicenceKey()
        Assert.False(MTimeCheck.LicCheck(True))
        Assert.Equal("Colection Kit", LicenceValue("02"))
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\" & MTimeCheck.PROGRAM_ID, True)
        ' Backdating the stored failure by 10 s puts this check inside the window.
        key.SetValue("01", Format(Now.AddSeconds(-10), "yyyy'/'MM'/'dd HH':'mm':'ss"))
        Assert.False(MTimeCheck.LicCheck(True))
        ' The refusal restarts the window.
        Assert.True((Now - CDate(LicenceValue("01"))).TotalSeconds < 5)
    End Sub
End Class

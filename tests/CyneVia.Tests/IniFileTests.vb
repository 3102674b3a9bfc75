' Checks cIniFile on a fresh ini file per test: SetINIString rewrites one key of a section while
' the other keys keep their text, and GetINIInt and GetINIString return the caller's default when
' the key or the section is absent.
Imports CyneVia

''' <summary>The ini file that keeps the main window's position (cIniFile).</summary>
Public Class IniFileTests

    <Fact>
    Public Sub A_written_window_position_is_read_back_and_other_keys_stay()
        Dim file = Path.Combine(TestProfile.NewFolder(), "JCAD2.ini")
        IO.File.WriteAllLines(file, {"[SYSTEM]", "TOP=0", "LEFT=0", "WIDTH=800", "HEIGHT=600", "MODE=0", "PROWIDTH=0.15"})
        ' Each write must report True; the reads after it check that TOP and WIDTH changed while
        ' HEIGHT and PROWIDTH kept their written text.
        Assert.True(cIniFile.SetINIString("SYSTEM", "TOP", "120", file))
        Assert.True(cIniFile.SetINIString("SYSTEM", "WIDTH", "1024", file))
        Assert.Equal(120, cIniFile.GetINIInt("SYSTEM", "TOP", file))
        Assert.Equal(1024, cIniFile.GetINIInt("SYSTEM", "WIDTH", file))
        Assert.Equal(600, cIniFile.GetINIInt("SYSTEM", "HEIGHT", file))
        Assert.Equal("0.15", cIniFile.GetINIString("SYSTEM", "PROWIDTH", file))
    End Sub

    <Fact>
    Public Sub A_missing_key_gives_the_default()
        Dim file = Path.Combine(TestProfile.NewFolder(), "JCAD2.ini")
        IO.File.WriteAllLines(file, {"[SYSTEM]", "TOP=5"})
        ' LEFT is missing from an existing section and OTHER is a missing section; both reads give
        ' the passed default.
        Assert.Equal(77, cIniFile.GetINIInt("SYSTEM", "LEFT", file, 77))
        Assert.Equal("none", cIniFile.GetINIString("OTHER", "TOP", file, "none"))
    End Sub

End Class

' Tests CsColorMap's loading of an embedded CSV colour table. It must yield 256 entries, read an
' index with a given alpha, return index 7 as black though the table lists white, and report a
' missing resource through pIsError with DATA left Nothing.
Imports IxroVel

Public Class CsColorMapTests

    <Fact>
    Public Sub An_indexed_colour_is_read_from_the_embedded_map()
        Dim map As New CsColorMap("ACColorMap.csv")
        Assert.False(map.pIsError)
        Assert.Equal(256, map.DATA.Length)
        ' The second argument becomes the alpha, so index 30 gives (255, 127, 0) at alpha 128.
        Assert.Equal(Color.FromArgb(128, 255, 127, 0), map.GET_COLOR(30, 128))
    End Sub

    <Fact>
    Public Sub Colour_7_is_black_though_the_map_lists_it_white()
        Dim map As New CsColorMap("ACColorMap.csv")
        Assert.Equal(Color.FromArgb(255, 255, 255), Color.FromArgb(map.DATA(7).R, map.DATA(7).G, map.DATA(7).B))
        ' Without an alpha argument the colour comes back opaque, at alpha 255.
        Assert.Equal(Color.FromArgb(255, 0, 0, 0), map.GET_COLOR(7))
    End Sub

    <Fact>
    Public Sub A_map_missing_from_the_assembly_is_reported_as_an_error()
        Dim map As New CsColorMap("Missing.csv")
        Assert.True(map.pIsError)
        Assert.Null(map.DATA)
    End Sub

End Class

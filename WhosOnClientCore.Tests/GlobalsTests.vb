' Tests of the core's shared helpers: link and e-mail extraction, text blocks, durations, channels, shared objects.
Imports Xunit

''' <summary>
''' Shares its collection with ChatsTests, because constructing a clsServer replaces
''' Globals.ThisServer for every test.
''' </summary>
<Collection("Globals.ThisServer")>
Public Class GlobalsTests
    <Fact>
    Public Sub NewServerIsTheSharedServerWithItsTextsAndFiles()
        Dim Server As New clsServer
        Assert.Same(Server, Globals.ThisServer)
        Assert.Same(Globals.TextStrings, clsServer.TextStrings)
        Assert.Same(Server.UserUploadedFiles, Globals.UserUploadedFiles)
        Assert.Same(Server.Capabilities, Server.ServerLicence.Capabilities)
    End Sub

    <Fact>
    Public Sub URLsAreFoundWithAndWithoutSchemeButNotInsideAddresses()
        Dim Text As String = "See https://a.test/p?q=1, www.b.test. or mail me@www.c.test"
        Assert.Equal({"https://a.test/p?q=1", "www.b.test"}, ExtractURLs(Text, True))
        Assert.Equal({"https://a.test/p?q=1"}, ExtractURLs(Text, False))
        Assert.Empty(ExtractURLs("no links here.", True))
    End Sub

    <Fact>
    Public Sub FirstEmailAddressOrEmpty()
        Assert.Equal("ann.lee@x.test", ExtractFirstEmailAddress("Write to ann.lee@x.test or bob@y.test."))
        Assert.Equal("", ExtractFirstEmailAddress("no address @ all"))
    End Sub

    <Fact>
    Public Sub TextIsCutIntoTextLinksAddressesAndLineBreaks()
        Dim Blocks = ExtractTextBlocksURLsAndEmails("Hi www.a.test." & vbLf & "me@b.test" & vbCrLf & "end")
        ' A bare LF comes back as a CRLF block. Each link or address is marked with "{{link//}}",
        ' and its trailing period becomes a block of its own.
        Assert.Equal({"Hi ", "{{link//}}www.a.test", ".", vbCrLf, "{{link//}}me@b.test", vbCrLf, "end"}, Blocks)
    End Sub

    <Fact>
    Public Sub DurationShowsSecondsMinutesOrBoth()
        Assert.Equal("45 " & TextStrings.Secs, DurationFromSeconds(45))
        Assert.Equal("2 " & TextStrings.Mins, DurationFromSeconds(120))
        ' 4505 seconds is 75 minutes and 5 seconds, and the minutes are not turned into hours.
        Assert.Equal("75 " & TextStrings.Mins & " 5 " & TextStrings.Secs, DurationFromSeconds(4505))
    End Sub

    <Fact>
    Public Sub OnlyEmptyOrWebChannelIsDefault()
        Dim NoChannel As String = Nothing
        ' Nothing and whitespace both count as the default channel, as well as "Web".
        Assert.True(NoChannel.ChannelIsEmptyOrDefault)
        Assert.True(" ".ChannelIsEmptyOrDefault)
        Assert.True("Web".ChannelIsEmptyOrDefault)
        Assert.False("WhatsApp".ChannelIsEmptyOrDefault)
    End Sub
End Class

' Tests of clsWhosOnOffice365 against the EWS stand-in, whose mailbox is a temporary folder.
Imports System.IO
Imports System.Xml.Linq
Imports WhosOnOffice365
Imports Xunit

''' <summary>
''' The stand-in finds its mailbox through a process-wide variable, so these tests stay in one class,
''' whose tests xunit runs one at a time.
''' </summary>
Public Class Office365Tests
    Implements IDisposable

    Private Const URL As String = "https://mail.example.test/EWS/Exchange.asmx"
    Private Const User As String = "op@example.test"
    ''' <summary>
    ''' Each test gets its own class instance under xunit, and so its own freshly named folder under
    ''' the temp path, so no test sees another test's folders or items.
    ''' </summary>
    Private ReadOnly Mailbox As String = Path.Combine(Path.GetTempPath(), "ews-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' A new client per test means every test must call Login itself before any other call.
    ''' </summary>
    Private ReadOnly Office365 As New clsWhosOnOffice365

    Public Sub New()
        Directory.CreateDirectory(Mailbox)
        ' The account the mailbox accepts: Login succeeds only with this user and password. The
        ' url line is the address the user's mailbox answers on, which autodiscover also has to
        ' find.
        File.WriteAllLines(Path.Combine(Mailbox, "account.txt"), {"user=" & User, "password=pw", "url=" & URL})
        ' This is set in the constructor, before any Login, so every request the client makes goes
        ' to this test's folder.
        Environment.SetEnvironmentVariable("EWS_STANDIN_DIR", Mailbox)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cleared before the folder is deleted, so a later test never resolves a mailbox that no
        ' longer exists.
        Environment.SetEnvironmentVariable("EWS_STANDIN_DIR", Nothing)
        Directory.Delete(Mailbox, True)
    End Sub

    ''' <summary>The items of one mailbox folder, as the stand-in keeps them.</summary>
    Private Function Items(FolderID As String) As List(Of XElement)
        ' Each mailbox folder is a directory named by its folder ID, with one XML file per item.
        ' folder.xml holds the folder's own properties (see the DisplayName check below), so it is
        ' left out of the item list.
        Return Directory.GetFiles(Path.Combine(Mailbox, FolderID), "*.xml").
            Where(Function(F) Path.GetFileName(F) <> "folder.xml").Select(Function(F) XElement.Load(F)).ToList()
    End Function

    <Fact>
    Public Sub Login_AcceptsOnlyTheMailboxAccount()
        Assert.Equal("OK", Office365.Login(URL, User, "pw"))
        ' With no URL, autodiscover finds it from the user's address.
        Assert.Equal("OK", Office365.Login("", User, "pw"))
        ' A wrong password gets through the constructor and the credentials, then fails at the
        ' Folder.Bind in Login. Login returns the exception's message, which carries the HTTP
        ' status text.
        Assert.Contains("(401) Unauthorized", Office365.Login(URL, User, "wrong"))
        ' An address outside the mailbox's domain makes autodiscover fail, so the message comes
        ' from the autodiscover step rather than from Bind.
        Assert.Contains("Autodiscover", Office365.Login("", "op@elsewhere.test", "pw"))
    End Sub

    <Fact>
    Public Sub CreateFolder_MakesItOnceAndGivesTheSameID()
        Office365.Login(URL, User, "pw")
        Dim ID As String = Office365.CreateFolder("Chat History")
        Assert.False(ID.StartsWith("Error:"), ID)
        ' The second call finds the folder by its display name and returns its ID instead of
        ' making a second one.
        Assert.Equal(ID, Office365.CreateFolder("Chat History"))
        Assert.Equal("Chat History", XElement.Load(Path.Combine(Mailbox, ID, "folder.xml")).Element("DisplayName").Value)
    End Sub

    <Fact>
    Public Sub AddChat_FilesTheTranscriptInTheFolder()
        Office365.Login(URL, User, "pw")
        Dim ID As String = Office365.CreateFolder("Chat History")
        Assert.Equal("OK", Office365.AddChat(ID, "Ann Lee", "ann@example.test", User, "Chat with Ann", "<p>hi</p>"))
        Dim Saved As XElement = Items(ID).Single()
        Assert.Equal({"Chat with Ann", "<p>hi</p>", "Ann Lee", "ann@example.test", User},
                     {Saved.Element("Subject").Value, Saved.Element("Body").Value, Saved.Element("From").Element("Name").Value,
                      Saved.Element("From").Element("Address").Value, Saved.Element("To").Element("Address").Value})
        ' Saving into an ID with no folder throws, and AddChat turns that into "Error:" and the
        ' message.
        Assert.StartsWith("Error:", Office365.AddChat("nosuchfolder", "Ann Lee", "ann@example.test", User, "S", "B"))
    End Sub

    <Fact>
    Public Sub SendMessage_AttachesTheFileOnlyWhenItExists()
        Office365.Login(URL, User, "pw")
        Dim Pdf As String = Path.Combine(Mailbox, "chat.pdf")
        ' The PDF path does not exist yet, so no attachment is added. The spaces around the comma
        ' are trimmed by AddRecipients, and the empty BCC adds no one.
        Assert.Equal("OK", Office365.SendMessage("a@example.test, b@example.test", "cc@example.test", "", "Plain", "<p>chat</p>", Pdf))
        File.WriteAllBytes(Pdf, {1, 2, 3})
        Assert.Equal("OK", Office365.SendMessage("a@example.test", "", "", "Attached", "Please find attached", Pdf))
        ' With no recipients at all the send is refused, and SendMessage returns the error text.
        Assert.NotEqual("OK", Office365.SendMessage("", "", "", "Nobody", "B", ""))

        Dim Sent As Dictionary(Of String, XElement) = Items("SentItems").ToDictionary(Function(M) M.Element("Subject").Value)
        Assert.Equal({"a@example.test", "b@example.test"}, Sent("Plain").Elements("To").Select(Function(T) T.Element("Address").Value))
        Assert.Equal("cc@example.test", Sent("Plain").Element("Cc").Element("Address").Value)
        Assert.Empty(Sent("Plain").Elements("Attachment"))
        Assert.Equal(Convert.ToBase64String({1, 2, 3}), Sent("Attached").Element("Attachment").Value)
        ' The sender is the signed-in user, even though SendMessage never sets From.
        Assert.Equal(User, Sent("Attached").Element("From").Element("Address").Value)
    End Sub

    <Fact>
    Public Sub CreateContact_MakesItThenUpdatesTheOneWithThatAddress()
        Office365.Login(URL, User, "pw")
        ' The lines as VisitorContactControl builds them.
        Dim Names() As String = {"Email1Address", "BusinessPhone", "BusinessAddress", "BusinessAddressCity", "BusinessAddressCountry",
            "BusinessAddressPostalCode", "BusinessHomePage", "CompanyName", "Email1DisplayName", "FirstName", "Surname"}
        Dim Values() As String = {"ann@example.test", "0100", "1 High St", "Leeds", "UK", "LS1 1AA", "https://acme.example", "Acme", "Ann Lee", "Ann", "Lee"}
        ' Zip builds "Name TAB Value CRLF" lines. The final CRLF leaves an empty last line, which
        ' CreateContact skips because it splits into fewer than two parts.
        Assert.Equal("OK", Office365.CreateContact(String.Concat(Names.Zip(Values, Function(N, V) N & vbTab & V & vbCrLf)), "ann@example.test"))
        ' An empty value leaves the company as it was.
        Assert.Equal("OK", Office365.CreateContact("BusinessPhone" & vbTab & "0200" & vbCrLf & "CompanyName" & vbTab & vbCrLf, "ANN@example.test"))

        ' Single proves the second call changed the first contact rather than adding another.
        Dim Saved As XElement = Items("Contacts").Single()
        Dim Email As XElement = Saved.Element("EmailAddress"), Address As XElement = Saved.Element("PhysicalAddress")
        ' Only the phone differs from the first call's values: 0100 became 0200.
        Assert.Equal({"ann@example.test", "0200", "1 High St", "Leeds", "UK", "LS1 1AA", "https://acme.example", "Acme", "Ann Lee", "Ann", "Lee"},
                     {Email.Element("Address").Value, Saved.Element("PhoneNumber").Value, Address.Element("Street").Value, Address.Element("City").Value,
                      Address.Element("CountryOrRegion").Value, Address.Element("PostalCode").Value, Saved.Element("BusinessHomePage").Value,
                      Saved.Element("CompanyName").Value, Email.Element("Name").Value, Saved.Element("GivenName").Value, Saved.Element("Surname").Value})
    End Sub
End Class

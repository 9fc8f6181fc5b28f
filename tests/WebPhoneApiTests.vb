Imports Newtonsoft.Json.Linq

Public Class WebPhoneApiTests
    ''' <summary>
    ''' Stored settings for every test user. The old mic value and the opus codec let the save test
    ''' show which nodes are replaced and which are kept.
    ''' </summary>
    Private Const Settings As String = "<root><sip><System><InputAudioDeviceName>old mic</InputAudioDeviceName><Codec>opus</Codec></System></sip></root>"

    ''' <summary>
    ''' Writes the user row straight into the table. The login name is "user-" plus the GUID and the
    ''' password is always "secret".
    ''' </summary>
    Private Shared Function AddUser(isActive As Boolean) As String
        Dim userGUID = Host.NewGUID()
        Host.Execute("INSERT INTO web_phone_api_users (GUID, isActive, username, password, settings) VALUES (?,?,?,?,?)", userGUID, isActive, "user-" & userGUID, "secret", Settings)
        Return userGUID
    End Function

    Private Shared Function GetSettings(userGUID As String, password As String) As JObject
        ' Logs in by username and password given in the query string.
        Return JObject.Parse(Host.GetText("/webphoneapi?type=get_settings&u=user-" & userGUID & "&p=" & password))
    End Function

    Private Shared Function SaveSettingsAudio(userGUID As String, settingsXML As String, returnObject As String) As String
        ' Only the settings XML is escaped here. The return name is sent as given, so a caller can
        ' pass a value that is already percent-encoded.
        Return Host.GetText("/webphoneapi?type=save_settings_audio&guid=" & userGUID & "&retObj=" & returnObject & "&settings=" & Uri.EscapeDataString(settingsXML))
    End Function

    <Fact>
    Public Sub GetSettings_AnswersTheUserAndItsEnabledBuddies()
        Dim userGUID = AddUser(True)
        ' Adds two buddies. The enabled one has a BLF timer of 3 and a presence timer of 2; the
        ' other is disabled.
        Host.Execute("INSERT INTO web_phone_api_users_buddies (GUID, UserGUID, Enabled, BuddyIdentifier, BLFRegisterTimer, PresenceRegisterTimer) VALUES (?,?,1,'100',3,2), (?,?,0,'101',0,0)", Host.NewGUID(), userGUID, Host.NewGUID(), userGUID)

        Dim user = GetSettings(userGUID, "secret")

        Assert.Equal(userGUID, user("GUID").ToString)
        Assert.Equal(Settings, user("settings").ToString)
        ' Assert.Single fails unless exactly one buddy, the enabled one, is answered.
        Dim buddy = Assert.Single(user("buddies"))
        Assert.Equal("100", buddy("BuddyIdentifier").ToString)
        ' RegisterTimer holds the BLF timer in the low bits and the presence timer shifted left by
        ' 15: 3 + 2 × 32768 = 65539.
        Assert.Equal(3 + (2 << 15), CInt(buddy("RegisterTimer")))
    End Sub

    <Fact>
    Public Sub GetSettings_WrongPasswordAnswersTheEmptyUser_InactiveUserGetsNoSettings()
        ' A wrong password gives no error; it answers a user object whose GUID is null and whose
        ' buddy list is empty.
        Dim wrong = GetSettings(AddUser(True), "wrong")
        Assert.Equal(JTokenType.Null, wrong("GUID").Type)
        Assert.Empty(wrong("buddies"))

        Dim inactive = GetSettings(AddUser(False), "secret")
        Assert.False(CBool(inactive("isActive")))
        Assert.Equal("", inactive("settings").ToString)
    End Sub

    <Fact>
    Public Sub SaveSettingsAudio_ReplacesAndAddsTheAudioNodes()
        Dim userGUID = AddUser(True)

        ' The new XML replaces the input device, adds a ringtone device, and also sends a
        ' different codec.
        Dim answer = SaveSettingsAudio(userGUID, "<root><sip><System><InputAudioDeviceName>new mic</InputAudioDeviceName><RingtoneAudioDeviceName>bell</RingtoneAudioDeviceName><Codec>pcma</Codec></System></sip></root>", "result")

        ' The answer is a JavaScript statement that assigns the result to the name passed in
        ' retObj.
        Assert.Equal("var result = {""saved"":true};", answer)
        Dim saved = XDocument.Parse(GetSettings(userGUID, "secret")("settings").ToString).Root.Element("sip").Element("System")
        Assert.Equal("new mic", saved.Element("InputAudioDeviceName").Value)
        Assert.Equal("bell", saved.Element("RingtoneAudioDeviceName").Value)
        ' The codec keeps its old value, so only the audio nodes are taken from the posted XML.
        Assert.Equal("opus", saved.Element("Codec").Value)
    End Sub

    <Fact>
    Public Sub SaveSettingsAudio_UnknownUserIsNotSaved_ReturnNameMustBeAJavaScriptName()
        ' A new random GUID has no user row, so nothing is saved.
        Assert.Equal("var result = {""saved"":false};", SaveSettingsAudio(Host.NewGUID(), Settings, "result"))
        ' "%3B" decodes to ";", so the return name becomes "x;alert(1)". The request then fails
        ' with a WebException.
        Assert.Throws(Of Net.WebException)(Function() SaveSettingsAudio(AddUser(True), Settings, "x%3Balert(1)"))
    End Sub
End Class

''' <summary>
''' Tests the Password control, the version helpers and WriteHex by driving them as a caller would
''' and checking the visible results. Each Password test goes through Show, which records every
''' OnConfirmPassword event in Results in the order it arrives, so Results(0), Results(1) and so on
''' follow the order of the actions. Key presses skip real input and hand a message straight to the
''' text box's window target. VersionTests checks that CVersion reads back its own text, calls the
''' non-public decoder through reflection, and compares WriteHex output against fixed records.
''' </summary>
Public Class PasswordTests
    Implements IDisposable

    Private ReadOnly Host As New Form
    Private Results As New List(Of Password.OnEventPassword)

    Private Function Show(ByVal p As Password) As Password
        ' The handler must be attached before ShowPassword so that no event is missed.
        AddHandler p.OnConfirmPassword, Sub(s, e) Results.Add(e)
        Host.Controls.Add(p)
        Host.Show()
        p.ShowPassword()
        Return p
    End Function

    Private Shared Sub Press(ByVal p As Password, ByVal key As Keys)
        ' Builds the message for the text box handle with the key code as wParam and delivers it
        ' directly, without a real keyboard.
        Dim m As Message = Message.Create(p.TxtPassword.Handle, &H101, New IntPtr(key), IntPtr.Zero)
        p.TxtPassword.WindowTarget.OnMessage(m)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub

    <Fact>
    Public Sub TheRightPasswordSucceedsAndAWrongOneTurnsRed()
        Dim p As Password = Show(New Password({"Secret"}))
        ' Comparison is case-sensitive by default, so "secret" fails against "Secret".
        p.TxtPassword.Text = "secret"
        p.Ok.PerformClick()
        Assert.False(Results(0).Successful)
        Assert.Equal(Color.Red, p.TxtPassword.ForeColor)
        Assert.True(p.Visible)
        p.TxtPassword.Text = "Secret"
        p.Ok.PerformClick()
        Assert.True(Results(1).Successful)
        Assert.True(p.Result)
        Assert.False(p.Visible)
        ' A wrong entry after a success sets Result back to False.
        p.ShowPassword()
        p.TxtPassword.Text = "wrong"
        p.Ok.PerformClick()
        Assert.False(Results(2).Successful)
        Assert.False(p.Result)
    End Sub

    <Fact>
    Public Sub WithoutCaseSensitivityTheCaseIsAside()
        ' CaseSensitivity is set through the initializer, after the constructor has run and before
        ' Show.
        Dim p As Password = Show(New Password(New List(Of String) From {"Secret"}) With {.CaseSensitivity = False})
        p.TxtPassword.Text = "sECRET"
        Press(p, Keys.Enter)
        Assert.True(Results.Single.Successful)
    End Sub

    <Fact>
    Public Sub CancelAndEscapeCancel()
        Dim p As Password = Show(New Password({"Secret"}))
        p.TxtPassword.Text = "Secret"
        p.Cancel.PerformClick()
        p.ShowPassword()
        Press(p, Keys.Escape)
        ' Both Cancel and Escape raise an event with Cancel set and Successful clear, which gives
        ' exactly two events.
        Assert.All(Results, Sub(e) Assert.True(e.Cancel AndAlso Not e.Successful))
        Assert.Equal(2, Results.Count)
        Assert.False(p.Result)
    End Sub

    <Fact>
    Public Sub TheRandomCodeModeAcceptsTheCodeItShows()
        ' With no password list, the control shows its own five-digit code in Lbltitle and accepts
        ' that code.
        Dim p As Password = Show(New Password)
        Assert.Matches("^\d{5}$", p.Lbltitle.Text)
        p.TxtPassword.Text = p.Lbltitle.Text
        p.Ok.PerformClick()
        Assert.True(Results.Single.Successful)
    End Sub
End Class

Public Class VersionTests
    <Fact>
    Public Sub CVersionFormatsBytesAndReadsItsOwnFormatBack()
        ' The first two bytes 0 and 102 give "10.2". Bytes &HB1,&H8F and &H14,&H30 give the
        ' remaining fields, and the last pair prints as "14:30".
        Dim v As New CVersion(New Byte() {0, 102, &HB1, &H8F, &H14, &H30})
        Assert.Equal("v10.2.150322 14:30", v.ToFormat)
        Dim back As New CVersion
        back.SetFromFormat(v.ToFormat.Substring(1))
        Assert.Equal("v10.2.150322 14:30", back.ToFormat)
        ' 45455 is &HB18F and 12308 is &H3014, the same bytes as above, so the build form gives
        ' the same text.
        back.SetFromBuild("10.2.45455.12308")
        Assert.Equal("v10.2.150322 14:30", back.ToFormat)
        ' A build string with only three parts leaves the time from the earlier call unchanged.
        back.SetFromBuild("10.3.45455")
        Assert.Equal("v10.3.150322 14:30", back.ToFormat)
    End Sub

    <Fact>
    Public Sub HumanReadableVersionDecodesTheProgramsVersion()
        Dim product As String = FileVersionInfo.GetVersionInfo(GetType(CVersion).Assembly.Location).ProductVersion
        Dim decode = GetType(CVersion).Assembly.GetType("InfoFirmware.Version").GetMethod("GetHumanReadableVersion", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The second argument decides whether the fourth part of the version is included.
        Assert.Equal("1.0.261214.1430", decode.Invoke(Nothing, {product, True}))
        Assert.Equal("1.0.261214", decode.Invoke(Nothing, {product, False}))
    End Sub

    <Fact>
    Public Sub WriteHexWritesIntelHexDataRecords()
        Dim file As String = Path.GetTempFileName
        Dim data(19) As Byte
        For i As Integer = 0 To 19
            data(i) = CByte(i * 13)
        Next
        Assert.True(WriteHex(file, data, &H1F0))
        Dim lines As String() = IO.File.ReadAllLines(file)
        ' The data bytes are i*13, so the first record holds 16 bytes from &H01F0: 00, 0D, up to
        ' C3, then the checksum.
        Assert.Equal(":1001F000000D1A2734414E5B6875828F9CA9B6C3E7", lines(0))
        ' The remaining 4 bytes go in a second record whose address continues at &H0200.
        Assert.Equal(":04020000D0DDEAF76C", lines(1))
        ' The path runs through an existing file, so the write fails and WriteHex returns False.
        Assert.False(WriteHex(Path.Combine(file, "no", "x.hex"), data, 0))
    End Sub
End Class

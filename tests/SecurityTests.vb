''' <summary>
''' Exercises Security_ against the shared test database from IniPath: screen lookups and resizing,
''' a login against an unreachable server, the round trip of main permission flags through a comma
''' string, the five-day shape of a duty record, and the standard CRC-32 check value. Each test
''' builds its own Security_.
''' </summary>
Public Class SecurityTests
    <Fact>
    Public Sub ScreenCatalogue()
        Dim Sec As New Security_(Key, False, "", IniPath)
        Dim R As New GenTypes.TzSecUserInfo
        R.ScreenSec = Sec.ScreenSec
        Assert.Equal(2, Sec.GetFormIndex(R, "company_LIST"))
        Assert.Equal(-1, Sec.GetFormIndex(R, "No_Such_Screen"))
        Assert.Equal("  قوائم العملاء", Sec.GetFormName("Cust_List"))
        Dim Count As Integer = Sec.ScreenSec.Length
        ' The size acts as an upper bound, as with ReDim: with 10 screens, passing 11 yields 12
        ' elements, and earlier entries keep their keys.
        Sec.RedimScreen_List(Sec.ScreenSec, Count + 1)
        Assert.Equal(Count + 2, Sec.ScreenSec.Length)
        Assert.Equal("Setup_Forms", Sec.ScreenSec(0).ScreenKey)
        Assert.Equal("Setup_Options", Sec.ScreenSec(Count - 1).ScreenKey)
        ' Shrinking to bound 0 keeps only the first entry.
        Sec.RedimSecUsersFormPreviliges(Sec.ScreenSec, 0)
        Assert.Equal("Setup_Forms", Sec.ScreenSec.Single.ScreenKey)
    End Sub

    <Fact>
    Public Sub LoginFailsAndIsLoggedWhenTheDatabaseCannotBeReached()
        Dim Ini As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".ini")
        ' Port 1 on loopback with a two-second timeout makes the connection fail quickly rather
        ' than hang.
        File.WriteAllText(Ini, "ConnectionString=Data Source=127.0.0.1,1;Connect Timeout=2;User ID=sa;Password=sa")
        Dim Sec As New Security_(Key, False, "", Ini)
        Dim UserId As Integer = 5
        Assert.False(Sec.Login_User("ali", "secret", UserId))
        ' UserId starts at 5, so this proves a failed login resets it; the failure also lands in a
        ' .log file beside the ini.
        Assert.Equal(0, UserId)
        Assert.Contains("secUsers", File.ReadAllText(Path.ChangeExtension(Ini, ".log")))
    End Sub

    <Fact>
    Public Sub MainPermissionsEncodeAndDecode()
        Dim Sec As New Security_(Key, False, "", IniPath)
        Dim R As New GenTypes.TzSecUserInfo
        Dim Back As New GenTypes.TzSecUserInfo
        Dim Features As String = ""
        R.secUser.CanAddGroup = True
        R.secUser.CanAddUser = True
        R.secUser.CanViewUserLog = True
        Sec.GetUserPremMainValues(R, Features)
        Assert.Equal("1,0,1,0,0,1", Features)
        Sec.GetUserPremRecValues(Features, Back)
        Assert.Equal(R.secUser, Back.secUser)
    End Sub

    <Fact>
    Public Sub DayDurationRecordHoldsFiveDays()
        Dim Sec As New Security_(Key, False, "", IniPath)
        Dim D As New GenTypes.TDays_Dur
        Sec.TDays_DurUse(D)
        For Each Days As Date() In New Date()() {D.TStart, D.TEnd, D.TLate, D.TEarly, D.BeginIn, D.EndIn, D.BeginOut, D.EndOut}
            Assert.Equal(5, Days.Length)
        Next
    End Sub

    <Fact>
    Public Sub Crc32CheckValue()
        Assert.Equal(&HCBF43926, New CRCCalc().GetCrc32("123456789"))
    End Sub
End Class

''' <summary>
''' Runs xUnit facts that drive Security_ against the database named by the ini file. Each fact
''' inserts its own rows with Exec, passing stored names, passwords and feature strings through Enc.
''' It then checks login, group permissions, screen rights, web users, the firm tree and saved
''' settings, reading values back through new objects.
''' </summary>
Public Class SecurityDbTests
    ''' <summary>
    ''' Expects a correct password to return the user id and set IsLogIn, a wrong one to return
    ''' False and clear IsLogIn, and a name to count as valid only with the id that holds it.
    ''' </summary>
    <Fact>
    Public Sub DesktopLogin()
        Exec("INSERT INTO secUsers (User_ID, User_name, User_pass, Parent_Id, wFeatures) VALUES (@p0, @p1, @p2, @p3, @p4)", 11, "ali", Enc("secret"), 10, "")
        Dim Sec As New Security_(Key, False, "", IniPath)
        Dim UserId As Integer
        Assert.True(Sec.Login_User("ali", "secret", UserId))
        Assert.Equal(11, UserId)
        Assert.True(Sec.IsLogIn)
        Assert.False(Sec.Login_User("ali", "wrong", UserId))
        Assert.False(Sec.IsLogIn)
        Assert.False(Sec.IsUserNameValid(12, "ali"))
        Assert.True(Sec.IsUserNameValid(11, "ali"))
    End Sub

    ''' <summary>
    ''' Row 50 is the group and row 51 its member through Parent_Id; an empty string makes
    ''' OverrideChildrenPremissions copy the group's stored features to the member, while a given
    ''' string is copied as it is.
    ''' </summary>
    <Fact>
    Public Sub GroupPermissionsGoToItsUsers()
        Exec("INSERT INTO secUsers (User_ID, User_name, User_pass, Parent_Id, wFeatures) VALUES (@p0, @p1, @p2, @p3, @p4)", 50, "clerks", "", 0, Enc("1,1,0,1,1,0"))
        Exec("INSERT INTO secUsers (User_ID, User_name, User_pass, Parent_Id, wFeatures) VALUES (@p0, @p1, @p2, @p3, @p4)", 51, "huda", Enc("pw"), 50, "")
        Dim Sec As New Security_(Key, False, "", IniPath)
        Dim Features As String = ""
        Assert.True(Sec.OverrideChildrenPremissions(50, ""))
        Sec.GetUserMainPerm(51, Features)
        Assert.Equal("1,1,0,1,1,0", Features)
        Assert.True(Sec.OverrideChildrenPremissions(50, "0,0,0,0,0,0"))
        Sec.GetUserMainPerm(51, Features)
        Assert.Equal("0,0,0,0,0,0", Features)
    End Sub

    ''' <summary>
    ''' After ResetUserFormSecurity and clearing CanAdd, user 21 may open and edit Cust_List but may
    ''' not add there or in Setup_Options, and GetUserInfo returns the name decrypted.
    ''' </summary>
    <Fact>
    Public Sub ScreenRightsDecideWhatAUserMayDo()
        Exec("INSERT INTO secWebUsers (User_id, User_name, User_pass, WFeatures, Expired, Expires, Expire_date) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", 21, Enc("omar"), Enc("pw"), Enc("21,0,1"), False, False, 0)
        Dim Sec As New Security_(Key, False, "", IniPath)
        Sec.ResetUserFormSecurity(21, "")
        Sec.UserFormSecurityUpdate(21, "CanAdd", False)
        Dim User As New Security_(21, Key, False, "", IniPath)
        Assert.True(User.CanUserDoOperation("Cust_List", "Open"))
        Assert.True(User.CanUserDoOperation("Cust_List", "Edit"))
        Assert.False(User.CanUserDoOperation("Cust_List", "Add"))
        Assert.False(User.CanUserDoOperation("Setup_Options", "Add"))
        Assert.Equal("omar", Sec.GetUserInfo(21).User_name)
    End Sub

    ''' <summary>
    ''' Email3 holds non-ASCII text to check that it survives the round trip; clearing Is_Active and
    ''' saving through UpdateWebUserSecurity must make the same password fail.
    ''' </summary>
    <Fact>
    Public Sub WebLogin()
        Exec("INSERT INTO secWebUsers (User_id, User_name, User_pass, WFeatures, Email, Email3, Expired, Expires, Expire_date) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", 31, Enc("sara"), Enc("pw"), Enc("31,1,1"), Enc("sara@rent.example"), Enc("سارة@rent.example"), False, True, 20270101)
        Dim Sec As New Security_(Key, False, "", IniPath)
        Dim UserId As Integer
        Dim R As New GenTypes.TzSecUserInfo
        Assert.True(Sec.WebLogin_User("sara", "pw", UserId))
        Assert.Equal(31, UserId)
        Assert.False(Sec.WebLogin_User("sara", "bad", UserId))
        Assert.False(Sec.IsWebUserNameValid(32, "sara"))
        Assert.True(Sec.IsWebUserNameValid(31, "sara"))
        Assert.True(Sec.GetWebUserPermisstions("sara", R))
        Assert.Equal("sara@rent.example", R.User_Email)
        Assert.Equal("سارة@rent.example", R.Email3)
        Assert.True(R.IsAdmin And R.Is_Active And R.Expires)
        Assert.Equal(20270101, R.Expire_date)
        R.Is_Active = False
        Sec.UpdateWebUserSecurity("sara", R)
        Assert.False(Sec.WebLogin_User("sara", "pw", UserId))
    End Sub

    ''' <summary>
    ''' Descendants of 41 at any depth are listed after 41 itself, with 43 reached through 42, while
    ''' 45, a separate root, is left out.
    ''' </summary>
    <Fact>
    Public Sub FirmTree()
        Exec("INSERT INTO Firms (Firm_id, Parent_id) VALUES (41, 0), (42, 41), (43, 42), (44, 41), (45, 0)")
        Dim Sec As New Security_(Key, False, "", IniPath)
        Assert.Equal("41,42,43,44", Sec.GetFirmFullchildCRI(41))
    End Sub

    ''' <summary>
    ''' ReadOptions(7, 0) first gets values already in the database; after SaveSetupData, a new
    ''' object reading with ReadOptions(0, 0) must see the changes, so they were written and not
    ''' only held in memory.
    ''' </summary>
    <Fact>
    Public Sub SettingsAreStoredAndReadBack()
        Dim Sec As New Security_(Key, False, "", IniPath)
        Sec.ReadOptions(7, 0)
        Assert.Equal("اسم الشركة", Sec.SetupData.FirmInfo_Name)
        Assert.Equal("", Sec.SetupData.Audit_1_Cr_Footer1)
        Assert.Equal(587, Sec.SetupData.Mail_Port)
        Assert.Equal("smtp.gmail.com", New T11_(Key, False, "", IniPath, False).DLookup("Settings", "Setting_value", "Setting_name = 'Mail.Host'"))
        Sec.SetupData.FirmInfo_Name = "Rent Co"
        Sec.SetupData.CurBranch = 3
        Sec.SetupData.TimeAM_PM = True
        Sec.SetupData.Mail_Port = 25
        Sec.SaveSetupData(0, 0)
        Dim Again As New Security_(Key, False, "", IniPath)
        Again.ReadOptions(0, 0)
        Assert.Equal("Rent Co", Again.SetupData.FirmInfo_Name)
        Assert.Equal(3, Again.SetupData.CurBranch)
        Assert.True(Again.SetupData.TimeAM_PM)
        Assert.Equal(25, Again.SetupData.Mail_Port)
    End Sub
End Class

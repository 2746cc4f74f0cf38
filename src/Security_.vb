Imports RalvaFen.RalvaFen.GenTypes
''' <summary>
''' Holds the screen permission list, login checks against secUsers and secWebUsers, comma-separated
''' permission strings that are stored encrypted, and the Settings table cache that SetupData is
''' read from and saved to.
''' </summary>
Public Class Security_
    Inherits GenTypes
    ''' <summary>
    ''' Created by both constructors before anything else runs; every database access, encryption
    ''' step and token parse in the class goes through it.
    ''' </summary>
    Private T11 As T11_
    Public RegRecordCount As Integer = 20
    ''' <summary>
    ''' Directory of the entry assembly, resolved once when the instance is constructed.
    ''' </summary>
    Public ProgPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location)
    ''' <summary>
    ''' These flags are distinct powers of two, so they can be combined and tested with bitwise
    ''' operators; for example, Add_edit_user Or Delete_user gives 12.
    ''' </summary>
    Public Add_edit_group As Integer = 1
    Public Delete_group As Integer = 2
    Public Add_edit_user As Integer = 4
    Public Delete_user As Integer = 8
    Public Edit_permissions As Integer = 16
    Public Log_in_user As Integer = 128

    ''' <summary>
    ''' Assigned by OpenRecordSet_ in ReadOptions and SaveSetupData, then reused by SaveSetting to
    ''' write changes back. One of those loaders must run before any SaveSetting or ReadSetting
    ''' call.
    ''' </summary>
    Private adapterSett As SqlClient.SqlDataAdapter
    Private dbconn As SqlClient.SqlConnection
    ''' <summary>
    ''' Name given to the DataTable that OpenRecordSet_ loads from the Settings query.
    ''' </summary>
    Private tblname As String = "tblAppsett"
    ''' <summary>
    ''' In-memory copy of the whole Settings table. ReadSetting searches it and SaveSetting adds
    ''' rows to it or changes them in place.
    ''' </summary>
    Private tblSetting As DataTable
    Public secEmp_ As TSecEmp
    Private secUser_ As TzSecUserInfo
    ''' <summary>
    ''' Filled by the constructor that takes a user id; CanUserDoOperation reads its ScreenSec
    ''' array.
    ''' </summary>
    Public UserData As TzSecUserInfo
    ''' <summary>
    ''' Holds the result of the latest Login_User or WebLogin_User call, so a failed attempt clears
    ''' an earlier success.
    ''' </summary>
    Public IsLogIn As Boolean = False
    ''' <summary>
    ''' Key handed to T11_ on construction.
    ''' </summary>
    Public ky As String

    ''' <summary>
    ''' Copies the key, both names and all four permission flags field by field.
    ''' RedimSecUsersFormPreviliges and GetUserInfo use it to move entries between arrays.
    ''' </summary>
    Sub CopySecUsersFormPreviliges(ByVal orgin As TzSecUsersFormPreviliges, ByRef dest As TzSecUsersFormPreviliges)
        dest.ScreenKey = orgin.ScreenKey
        dest.ScreenNameA = orgin.ScreenNameA
        dest.ScreenNameE = orgin.ScreenNameE

        dest.CanOperate = orgin.CanOperate
        dest.CanAdd = orgin.CanAdd
        dest.CanEdit = orgin.CanEdit
        dest.CanDel = orgin.CanDel

    End Sub

    ''' <summary>
    ''' Grows or shrinks the array to leng+1 elements and keeps the entries that still fit. For
    ''' example, with 3 entries and leng = 3, Safe has 4 slots, the first 3 are copied in, orgin is
    ''' re-dimensioned to 4 slots, and all 4 are copied back, leaving index 3 for the caller to
    ''' fill.
    ''' </summary>
    Sub RedimSecUsersFormPreviliges(ByRef orgin() As TzSecUsersFormPreviliges, ByVal leng As Integer)
        Dim Safe(leng) As TzSecUsersFormPreviliges
        For I As Integer = 0 To Math.Min(orgin.Length, Safe.Length) - 1
            CopySecUsersFormPreviliges(orgin(I), Safe(I))
        Next I
        ' ReDim without Preserve discards the old contents, which is why the entries were staged
        ' in Safe first.
        ReDim orgin(leng)
        For I As Integer = 0 To Safe.Length - 1
            CopySecUsersFormPreviliges(Safe(I), orgin(I))
        Next I

        ReDim Safe(0)
    End Sub

    ''' <summary>
    ''' Appends one screen with every permission set to True. The new index equals the old count, so
    ''' entries keep their insertion order.
    ''' </summary>
    Public Sub AddToScreenList(ByVal Key As String, ByVal ScrNameE As String, ByVal ScrNameA As String)
        Dim I As Integer
        I = ScreenSec.Count

        ' An empty array is sized to one element directly, because the resize helper is only
        ' needed when there are entries to keep.
        If ScreenSec.Count = 0 Then
            ReDim ScreenSec(0)
        Else
            RedimSecUsersFormPreviliges(ScreenSec, I)
        End If

        ScreenSec(I).ScreenKey = Key
        ScreenSec(I).ScreenNameE = ScrNameE
        ScreenSec(I).ScreenNameA = ScrNameA
        ScreenSec(I).CanAdd = True
        ScreenSec(I).CanDel = True
        ScreenSec(I).CanEdit = True
        ScreenSec(I).CanOperate = True


    End Sub
    ''' <summary>
    ''' Rebuilds the master screen list from scratch. ResetUserFormSecurity writes one permission
    ''' row per entry here, and GetUserInfo copies this list as the base for each user.
    ''' </summary>
    Sub initScreenNames()
        '=========================================================system
        ReDim ScreenSec(-1)
        AddToScreenList("Setup_Forms", "Setup List", "قوائم البرنامج")
        AddToScreenList("Branches_List", "Branches_List", "بيانات الفروع")
        AddToScreenList("Company_List", "Company_List", "بيانات الشركات")


        AddToScreenList("Branches_Allowed", "Branches allowed", "الفروع المتاحة لمستخدم ")

        AddToScreenList("Sponsors_Edit", "Sponsors_Edit", "Sponsors_Edit")
        AddToScreenList("OwnerList_Edit", "  Owner details", "  بيانات مالك")
        AddToScreenList("Cust_List", "  Customers list", "  قوائم العملاء")
        AddToScreenList("Drivers_List", "  Drivers list", "  قوائم السائقين")
        AddToScreenList("List_Maker", "  Vehicle Makers list", "  مصنعي السيارات")
        AddToScreenList("Setup_Models", "  Setup vehicles models", "  إعداد موديلات السيارات")
        AddToScreenList("List_VehicleType", "  Vehicle types", "  فئات السيارات")
        AddToScreenList("List_Cond", "  Vehicle conditions", "  حالة السيارة")
        AddToScreenList("Vehicle_List", "  Vehicles list", "  قوائم السيارات")

        AddToScreenList("Contract_Edit", "  Contract details", "  بيانات عقد إيجار")
        AddToScreenList("Contract_List", "  Rent contracts", "  عقود الإيجار")
        AddToScreenList("Check_in", "  Check-in", "  عودة سيارة")
        AddToScreenList("Contract_Extend", "  Extend rental", "   تمديد الإيجار")
        AddToScreenList("Change_Rent", "  Change vehicle", "  تغيير سيارة")
        AddToScreenList("Repairs_1", "  Maintenance and repairs", "  الصيانة والإصلاح")

        AddToScreenList("Mail_Sender", "Mail Sender ", "مرسل البريد")
        AddToScreenList("Rep_ExportToExcel", "Export Contracts To Excel", " تصدير عقود التأجير للإكسل")
        AddToScreenList("Car_Movements_List", "Car Movements List", "قائمة تحركات السيارات ")
        AddToScreenList("Trans_Credits", "  Credits advice", "  سند قبض")
        AddToScreenList("Trans_Debits", "  Debits advice", "  سند صرف")
        AddToScreenList("Trans_Settle", "  Settlement", "  حركة تسوية")
        AddToScreenList("Trans_Deposit", "  Cash deposit", "  إيداع بالصندوق")
        AddToScreenList("Trans_Draw", "  Cash draw", "  سحب من الصندوق")
        AddToScreenList("Cash_Book", "  Cash book", "  يومية الصندوق")
        AddToScreenList("Trans_List", "  Transactions", "  الحركات المالية")
        AddToScreenList("Group_User_Details", "User  details", "بيانات مستخدم")
        AddToScreenList("Setup_Options", "Setup options", "اعدادت عامة")
        '=========================================================
    End Sub

    ''' <summary>
    ''' Reads the secUsers wFeatures value for the user and returns it decrypted through the ByRef
    ''' parameter.
    ''' </summary>
    Public Sub GetUserMainPerm(ByVal pUser_Id As Int32, ByRef pFeatures As String)
        Dim EncFeatures As String = T11.Asstring(T11.DLookup("secUsers", "wFeatures", "(User_ID = " & T11.IntToStr(pUser_Id) & ")"))
        pFeatures = T11.DecryptStr(EncFeatures)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the query fails or finds no secWebUsers row. Otherwise only the id, the
    ''' decrypted name and the six main flags from wFeatures are filled.
    ''' </summary>
    Public Function GetUserInfo(ByVal pUserID As Int32) As TzSecUserInfo
        Dim TblSet As DataTable
        Dim Info As New TzSecUserInfo
        TblSet = T11.OpenRecordSet("Select * From secWebUsers Where User_Id = " & T11.IntToStr(pUserID))
        If (TblSet Is Nothing) OrElse (TblSet.Rows.Count <= 0) Then
            GetUserInfo = Nothing
        Else
            Dim Row As DataRow = TblSet.Rows(0)

            Info.User_id = Row("User_id")
            Info.User_name = (T11.DecryptStr(Row("User_name")))
            GetUserPremRecValues(T11.Asstring(Row("wFeatures")), Info)
            GetUserInfo = Info
        End If

    End Function

    ''' <summary>
    ''' Builds the user's full screen permissions. It starts from a copy of the master ScreenSec
    ''' list, where every flag is True, and then overwrites the flags of each screen that has a
    ''' secwebUsersList row. Screens with no such row keep full rights.
    ''' </summary>
    Public Sub GetUserInfo(ByVal pUserID As Int32, ByRef R As TzSecUserInfo)
        Dim TblSet As DataTable
        Dim I As Integer
        Dim KeyStr As String: Dim row As DataRow

        TblSet = T11.OpenRecordSet("Select * From secWebUsers Where User_Id = " & T11.IntToStr(pUserID))
        ' The array gets ScreenSec.Count + 1 slots, and the loop below copies the first Count of
        ' them.
        ReDim R.ScreenSec(ScreenSec.Count)
        For I = 0 To ScreenSec.Length - 1
            CopySecUsersFormPreviliges(ScreenSec(I), R.ScreenSec(I))
        Next
        If TblSet IsNot Nothing AndAlso (TblSet.Rows.Count > 0) Then
            row = TblSet.Rows(0)
            R.User_id = T11.AsIntegerF(row("User_id"))
            R.User_name = T11.DecryptStr(T11.AsstringF(row("User_name")))
            R.Features = T11.DecryptStr(T11.Asstring(row("WFeatures")))
            R.Expired = T11.AsBooleanF(row("Expired"))
            R.Expire_date = T11.AsIntegerF(row("Expire_date"))
            R.Expires = T11.AsBooleanF(row("Expires"))

            ' Fills the six main flags on R.secUser from the same WFeatures column.
            GetUserPremRecValues(T11.Asstring(row("WFeatures")), R)
            TblSet.Dispose()


            ' Each row holds the screen key in Sec_name and an encrypted "operate,add,edit,delete"
            ' string. GetFormIndex matches the key without regard to case, and rows whose key is
            ' not in the list are skipped.
            TblSet = T11.OpenRecordSet("Select * From [secwebUsersList] Where [User_id] = " & T11.IntToStr(R.User_id))
            If (TblSet IsNot Nothing) AndAlso (TblSet.Rows.Count > 0) Then
                For Each row In TblSet.Rows
                    I = GetFormIndex(R, T11.AsstringF(row("Sec_name")))
                    If (I <> -1) Then
                        KeyStr = T11.DecryptStr(T11.AsstringF(row("wFeatures")))
                        R.ScreenSec(I).ScreenKey = row("Sec_name")
                        ' The four successive GetToken calls read the fields in order. A token of
                        ' "0" gives False and any other value gives True, so "1,0,1,1" denies only
                        ' Add.
                        R.ScreenSec(I).CanOperate = (T11.GetToken(KeyStr, ",") <> "0")
                        R.ScreenSec(I).CanAdd = (T11.GetToken(KeyStr, ",") <> "0")
                        R.ScreenSec(I).CanEdit = (T11.GetToken(KeyStr, ",") <> "0")
                        R.ScreenSec(I).CanDel = (T11.GetToken(KeyStr, ",") <> "0")
                    End If

                Next
                TblSet.Dispose()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Only secUsers rows with Parent_Id &gt; 0 can sign in. The first matching row's decrypted
    ''' User_pass is compared with the given password.
    ''' </summary>
    Public Function IsAccountValid(ByVal pUserName As String, ByVal pPassword As String, ByRef puserID As Integer) As Boolean
        Dim RS As DataTable
        Dim Row As DataRow
        Dim Valid As Boolean
        puserID = 0
        RS = T11.OpenRecordSet("Select * From secUsers Where ( User_name = " & (T11.QuotedStr(pUserName)) & ") and (Parent_Id>0)")
        If RS Is Nothing Then
            IsAccountValid = False
        ElseIf (RS.Rows.Count = 0) Then
            IsAccountValid = False
        Else
            Row = RS.Rows(0)
            Valid = (T11.DecryptStr(Row("User_pass")) = pPassword)
            ' puserID is filled from the row even when the password did not match, so callers must
            ' rely on the return value and not on the id.
            puserID = T11.AsIntegerF(Row("User_id"))
            RS.Dispose()
            IsAccountValid = Valid
        End If
    End Function

    ''' <summary>
    ''' Runs IsAccountValid and records the outcome in IsLogIn.
    ''' </summary>
    Public Function Login_User(ByVal PUserName As String, ByVal pPassword As String, ByRef puserID As Integer) As Boolean
        Dim Valid As Boolean
        Valid = IsAccountValid(PUserName, pPassword, puserID)
        IsLogIn = Valid
        Login_User = Valid
    End Function

    ''' <summary>
    ''' Returns False when another secUsers row, other than pUser_Id itself, already has the name,
    ''' so a user being edited can keep their own name.
    ''' </summary>
    Public Function IsUserNameValid(ByVal pUser_Id As Int32, ByVal pUserName As String) As Boolean
        If T11.DCount("secUsers", "(User_ID<>" & T11.IntToStr(pUser_Id) & " )and ( User_name = " & (T11.QuotedStr(pUserName)) & ")") > 0 Then
            IsUserNameValid = False
            Exit Function
        Else
            IsUserNameValid = True
        End If
    End Function

    ''' <summary>
    ''' Writes one features string to every secUsers row whose parent_Id is pParent_Id. When
    ''' pFeatures is empty, the parent's own decrypted features are used. Any exception is logged
    ''' and the function returns False.
    ''' </summary>
    Public Function OverrideChildrenPremissions(ByVal pParent_Id As Integer, ByVal pFeatures As String) As Boolean
        Dim Ok As Boolean = False
        Dim cn As SqlClient.SqlConnection = Nothing
        Try
            If pFeatures = "" Then
                GetUserMainPerm(pParent_Id, pFeatures)
            End If
            ' Single quotes in the features are doubled so the value stays inside the SQL string
            ' literal.
            T11.Excute_SQL(cn, "update [secUsers] set [wFeatures]='" & Replace(pFeatures, "'", "''") & "' where parent_Id=" & T11.IntToStr(pParent_Id) & "  ")
            Ok = True
        Catch ex As Exception
            T11.AddToLog(ex.Message, 0)
        End Try
        OverrideChildrenPremissions = Ok
    End Function

    ''' <summary>
    ''' Returns the firm id followed by the ids of all its descendants, depth first, separated by
    ''' commas. For example, if firm 1 has children 2 and 3, and 2 has child 4, the result is
    ''' "1,2,4,3". The Parent_id links must not form a cycle, or the recursion never ends.
    ''' </summary>
    Public Function GetFirmFullchildCRI(ByVal Firm_id As Double) As String
        Dim CRI As String = ""
        Dim S2, st As String
        Try
            Dim Tbl As DataTable = T11.OpenRecordSet("Select * From Firms where  [Parent_id] = " & T11.CurrToStr(Firm_id))
            ' A failed query returns an empty string, and the caller then leaves that branch out
            ' of the list.
            If Tbl Is Nothing Then Return CRI
            st = T11.CurrToStr(Firm_id)
            For Each Row As DataRow In Tbl.Rows
                ' The recursive call returns at least the child's own id, unless its query failed
                ' or threw, in which case the child is left out.
                S2 = GetFirmFullchildCRI(T11.AscurrencyF(Row("Firm_id")))
                If S2 <> "" Then
                    st = st & "," & S2
                End If
            Next
            Tbl.Dispose()
            Return st
        Catch e As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Finds the row by Setting_name only and changes its value, or else adds a new row with the
    ''' next Setting_id and zero Dept_ID and User_ID. The adapter writes the change to the database
    ''' straight away. tblSetting and adapterSett must already be loaded.
    ''' </summary>
    Sub SaveSetting(ByVal Setting_id As Integer, ByVal SettingName As String, ByVal Value As Object, Optional ByVal User_id As Integer = 0, Optional ByVal DeptID As Integer = 0)
        Dim filter As String
        Dim FoundRows As DataRow()
        Dim NewRow As DataRow = Nothing

        ' Select is skipped on an empty table, and NewRow stays Nothing, so the insert branch
        ' runs.
        If (tblSetting.Rows.Count > 0) Then
            filter = "Setting_name='" & SettingName & "'"
            FoundRows = tblSetting.Select(filter)
            If FoundRows.Length > 0 Then
                NewRow = FoundRows(0)
            Else
                NewRow = Nothing
            End If
        End If
        If NewRow Is Nothing Then
            NewRow = tblSetting.NewRow
            NewRow("Setting_value") = Value
            NewRow("Setting_name") = SettingName
            NewRow("Setting_id") = T11.GetNextID("Settings", "Setting_id", "")
            NewRow("Dept_ID") = 0
            NewRow("User_ID") = 0
            tblSetting.Rows.Add(NewRow)
            'New Record  
            adapterSett.Update(tblSetting)
        Else
            NewRow("Setting_value") = Value
            NewRow("Setting_name") = SettingName
            ' Existing record
            adapterSett.Update(tblSetting)
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored value as a string when a row with the name exists. Otherwise the default
    ''' is saved first, so the next load finds the row, and the default is returned.
    ''' </summary>
    Function ReadSetting(ByVal Setting_id As Integer, ByVal SettingName As String, ByVal PDefault As Object, Optional ByVal User_id As Integer = 0, _
                         Optional ByVal DeptID As Integer = 0) As Object
        'Fetch option value for a  user
        Dim filter As String
        Dim FoundRows As DataRow()
        Dim SVal As String
        Dim SDefault As String = ""

        ' Converting the default to a string here means a missing setting with default 587 comes
        ' back as "587", and one with default False comes back as "False".
        SDefault = PDefault

        FoundRows = Nothing
        If (tblSetting.Rows.Count > 0) Then
            filter = "Setting_name='" & SettingName & "'"
            FoundRows = tblSetting.Select(filter)
        End If
        If tblSetting.Rows.Count > 0 Then
            ' FoundRows is only set when the table has rows, which is why this check is nested
            ' under the same row-count test.
            If FoundRows.Length > 0 Then
                SVal = FoundRows(0)("Setting_value").ToString
                Return SVal
            Else
                SaveSetting(Setting_id, SettingName, PDefault, 0, 0)
            End If
        Else
            SaveSetting(Setting_id, SettingName, PDefault, 0, 0)
        End If

        'Here the record not saved and may save a new record
        If SDefault = "" Then
            Return PDefault
        Else
            Return SDefault
        End If
    End Function

    ''' <summary>
    ''' Reloads the whole Settings table, then fills each SetupData field in turn. Any setting that
    ''' is missing is inserted with its default during the read, so the first run populates the
    ''' table.
    ''' </summary>
    Sub ReadOptions(ByVal User_id As Integer, ByVal DeptID As Integer)
        ' Replaces tblSetting and refreshes adapterSett and dbconn, which every ReadSetting and
        ' SaveSetting call below depends on.
        tblSetting = T11.OpenRecordSet_("Select * From Settings ", adapterSett, dbconn, tblname).Tables(0)
        'read general setting
        SetupData.FirmInfo_Name = ReadSetting(100, "FirmInfo_Name", "اسم الشركة", 0, 0)
        SetupData.FirmInfo_Address = ReadSetting(101, "FirmInfo_Address", "عنوان الشركة", 0, 0)
        SetupData.FirmInfo_Phone = ReadSetting(102, "FirmInfo_Phone", "تليفون الشركة", 0, 0)
        SetupData.FirmInfo_Fax = ReadSetting(103, "FirmInfo_Fax", "فاكس الشركة", 0, 0)
        SetupData.CurBranch = ReadSetting(103, "CurBranch", 0, User_id, 0)
        SetupData.DepartmantName = ReadSetting(105, "DepartmantName", "القسم", User_id, DeptID)

        SetupData.Audit_1_Cr_Footer1 = ReadSetting(106, "Audit_1_Cr_Footer1", "", User_id, DeptID)
        SetupData.Audit_1_Cr_Footer2 = ReadSetting(107, "Audit_1_Cr_Footer2", "", User_id, DeptID)
        SetupData.Audit_1_Cr_Footer3 = ReadSetting(108, "Audit_1_Cr_Footer3", "", User_id, DeptID)
        SetupData.Audit_1_Cr_Footer4 = ReadSetting(109, "Audit_1_Cr_Footer4", "", User_id, DeptID)
        SetupData.Audit_1_Cr_Footer5 = ReadSetting(110, "Audit_1_Cr_Footer5", "", User_id, DeptID)


        SetupData.Audit_2_Deb_Footer1 = ReadSetting(111, "Audit_2_Deb_Footer1", "", User_id, DeptID)
        SetupData.Audit_2_Deb_Footer2 = ReadSetting(112, "Audit_2_Deb_Footer2", "", User_id, DeptID)
        SetupData.Audit_2_Deb_Footer3 = ReadSetting(113, "Audit_2_Deb_Footer3", "", User_id, DeptID)
        SetupData.Audit_2_Deb_Footer4 = ReadSetting(114, "Audit_2_Deb_Footer4", "", User_id, DeptID)
        SetupData.Audit_2_Deb_Footer5 = ReadSetting(115, "Audit_2_Deb_Footer5", "", User_id, DeptID)


        SetupData.RentMaxDisc = ReadSetting(116, "RentMaxDisc", 0, 0, 0)
        SetupData.TimeAM_PM = ReadSetting(117, "TimeAM_PM", False, User_id, DeptID)
        SetupData.AutoMailSendLastDate = ReadSetting(118, "AutoMailSendLastDate", 0, 0, DeptID)
        SetupData.AllowMailSender = ReadSetting(119, "AllowMailSender", 0, 0, DeptID)
        SetupData.Mail_SenderAdress = ReadSetting(120, "Mail.SenderAdress", 0, 0, DeptID)
        SetupData.Mail_SenderPassword = ReadSetting(121, "Mail.SenderPassword", 0, 0, DeptID)
        SetupData.Mail_Host = ReadSetting(122, "Mail.Host", "smtp.gmail.com", 0, DeptID)
        SetupData.Mail_Port = ReadSetting(123, "Mail.Port", 587, 0, DeptID)
        SetupData.Mail_BCC = ReadSetting(124, "Mail.BCC", "", 0, DeptID)
        SetupData.Mail_CC = ReadSetting(125, "Mail.CC", "", 0, DeptID)
        SetupData.Mail_Automatic = ReadSetting(126, "Mail_Automatic", False, 0, DeptID)
        SetupData.Mail_sendTime = ReadSetting(127, "Mail_sendTime", "00:00", 0, DeptID)
        SetupData.LogoPath = ReadSetting(128, "LogoPath", "", 0, DeptID)
        SetupData.UseDayCheck = ReadSetting(129, "UseDayCheck", True, 0, 0)
        SetupData.Calc_After_DayEnd = ReadSetting(130, "Calc_After_DayEnd", 4, 0, 0)
        SetupData.UseWarning = ReadSetting(131, "UseWarning", True, 0, 0)
        SetupData.Warningdays = ReadSetting(132, "Warningdays", 4, 0, 0)
    End Sub

    ''' <summary>
    ''' Reloads the Settings table, then writes each SetupData field back by name. An exception is
    ''' logged and then rethrown, so the caller still sees the failure.
    ''' </summary>
    Public Sub SaveSetupData(ByVal User_id As Integer, ByVal DeptID As Integer)
        Try
            tblSetting = T11.OpenRecordSet_("Select * From Settings ", adapterSett, dbconn, tblname).Tables(0)

            SaveSetting(100, "FirmInfo_Name", SetupData.FirmInfo_Name, 0, 0)
            SaveSetting(101, "FirmInfo_Address", SetupData.FirmInfo_Address, 0, 0)
            SaveSetting(102, "FirmInfo_Phone", SetupData.FirmInfo_Phone, 0, 0)
            SaveSetting(103, "FirmInfo_Fax", SetupData.FirmInfo_Fax, 0, 0)
            SaveSetting(104, "CurBranch", SetupData.CurBranch, User_id, 0)
            SaveSetting(105, "DepartmantName", SetupData.DepartmantName, User_id, DeptID)

            SaveSetting(106, "Audit_1_Cr_Footer1", SetupData.Audit_1_Cr_Footer1, User_id, DeptID)
            SaveSetting(107, "Audit_1_Cr_Footer2", SetupData.Audit_1_Cr_Footer2, User_id, DeptID)
            SaveSetting(108, "Audit_1_Cr_Footer3", SetupData.Audit_1_Cr_Footer3, User_id, DeptID)
            SaveSetting(109, "Audit_1_Cr_Footer4", SetupData.Audit_1_Cr_Footer4, User_id, DeptID)
            SaveSetting(110, "Audit_1_Cr_Footer5", SetupData.Audit_1_Cr_Footer5, User_id, DeptID)


            SaveSetting(111, "Audit_2_Deb_Footer1", SetupData.Audit_2_Deb_Footer1, User_id, DeptID)
            SaveSetting(112, "Audit_2_Deb_Footer2", SetupData.Audit_2_Deb_Footer2, User_id, DeptID)
            SaveSetting(113, "Audit_2_Deb_Footer3", SetupData.Audit_2_Deb_Footer3, User_id, DeptID)
            SaveSetting(114, "Audit_2_Deb_Footer4", SetupData.Audit_2_Deb_Footer4, User_id, DeptID)
            SaveSetting(115, "Audit_2_Deb_Footer5", SetupData.Audit_2_Deb_Footer5, User_id, DeptID)


            SaveSetting(116, "RentMaxDisc", SetupData.RentMaxDisc, 0, DeptID)
            SaveSetting(117, "TimeAM_PM", SetupData.TimeAM_PM, User_id, DeptID)
            SaveSetting(118, "AutoMailSendLastDate", SetupData.AutoMailSendLastDate, 0, DeptID)
            SaveSetting(119, "AllowMailSender", SetupData.AllowMailSender, 0, DeptID)
            SaveSetting(120, "Mail.SenderAdress", SetupData.Mail_SenderAdress, 0, DeptID)
            SaveSetting(121, "Mail.SenderPassword", SetupData.Mail_SenderPassword, 0, DeptID)
            SaveSetting(122, "Mail.Host", SetupData.Mail_Host, 0, DeptID)
            SaveSetting(123, "Mail.Port", SetupData.Mail_Port, 0, DeptID)
            SaveSetting(124, "Mail.BCC", SetupData.Mail_BCC, 0, DeptID)
            SaveSetting(125, "Mail.CC", SetupData.Mail_CC, 0, DeptID)
            SaveSetting(126, "Mail_Automatic", SetupData.Mail_Automatic, 0, DeptID)
            SaveSetting(127, "Mail_sendTime", SetupData.Mail_sendTime, 0, DeptID)
            SaveSetting(128, "LogoPath", SetupData.LogoPath, 0, DeptID)
            SaveSetting(129, "UseDayCheck", SetupData.UseDayCheck, 0, 0)
            SaveSetting(130, "Calc_After_DayEnd", SetupData.Calc_After_DayEnd, 0, 0)
            SaveSetting(131, "UseWarning", SetupData.UseWarning, 0, 0)
            SaveSetting(132, "Warningdays", SetupData.Warningdays, 0, 0)
        Catch ex As Exception
            T11.AddToLog(ex.Message, 0)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the caller's value with a new TDays_Dur and sizes each of its eight arrays to five
    ''' elements, indices 0 to 4.
    ''' </summary>
    Public Sub TDays_DurUse(ByRef Days_Dur As TDays_Dur)
        Days_Dur = New TDays_Dur
        ReDim Days_Dur.TStart(4)
        ReDim Days_Dur.TEnd(4)
        ReDim Days_Dur.TLate(4)
        ReDim Days_Dur.TEarly(4)

        ReDim Days_Dur.BeginIn(4)
        ReDim Days_Dur.EndIn(4)

        ReDim Days_Dur.BeginOut(4)
        ReDim Days_Dur.EndOut(4)
    End Sub

    ''' <summary>
    ''' Field-by-field copy, used by RedimScreen_List.
    ''' </summary>
    Sub CopyScreen_List(ByVal orgin As TzSecUsersFormPreviliges, ByRef dest As TzSecUsersFormPreviliges)
        dest.ScreenKey = orgin.ScreenKey
        dest.ScreenNameA = orgin.ScreenNameA
        dest.ScreenNameE = orgin.ScreenNameE

        dest.CanAdd = orgin.CanAdd
        dest.CanDel = orgin.CanDel
        dest.CanEdit = orgin.CanEdit
        dest.CanOperate = orgin.CanOperate


    End Sub

    ''' <summary>
    ''' Uses the same staging approach as RedimSecUsersFormPreviliges: entries are copied into Safe,
    ''' orgin is re-dimensioned to leng+1 slots, and the entries are copied back.
    ''' </summary>
    Sub RedimScreen_List(ByRef orgin() As TzSecUsersFormPreviliges, ByVal leng As Integer)
        Dim Safe(leng) As TzSecUsersFormPreviliges
        For I As Integer = 0 To Math.Min(orgin.Length, Safe.Length) - 1
            CopyScreen_List(orgin(I), Safe(I))
        Next I
        ReDim orgin(leng)
        For I As Integer = 0 To Safe.Length - 1
            CopyScreen_List(Safe(I), orgin(I))
        Next I

        ReDim Safe(0)
    End Sub

    ''' <summary>
    ''' Returns the name of the screen whose key matches exactly, or an empty string when none does.
    ''' The loop does not stop at a match, so with duplicate keys the last one wins.
    ''' </summary>
    Public Function GetFormName(ByVal ScreenKey As String) As String
        Dim s As String = ""
        Dim I As Integer
        For I = 0 To ScreenSec.Count - 1
            If ScreenSec(I).ScreenKey = ScreenKey Then
                ' When T11.IsArabic is true for secUser_.User_id, ScreenNameE is returned;
                ' otherwise ScreenNameA.
                If (T11.IsArabic(secUser_.User_id)) Then
                    s = ScreenSec(I).ScreenNameE
                Else
                    s = ScreenSec(I).ScreenNameA
                End If
            End If
        Next I

        GetFormName = s
    End Function

    ''' <summary>
    ''' Compares keys without regard to case and returns the first matching index, or -1 when the
    ''' key is not in R.ScreenSec.
    ''' </summary>
    Public Function GetFormIndex(ByVal R As TzSecUserInfo, ByVal ScreenKey As String) As Integer
        Dim I As Integer
        Dim n As Integer = -1
        For I = 0 To R.ScreenSec.Count - 1
            If T11.AsstringF(R.ScreenSec(I).ScreenKey).ToUpper = ScreenKey.ToUpper Then
                Return I
            End If
        Next I
        Return -1
    End Function

    ''' <summary>
    ''' Checks UserData at the first screen whose key matches FormName exactly, case included. The
    ''' operation name is matched without regard to case. For example, ("Contract_List", "delete")
    ''' returns CanDel.
    ''' </summary>
    Public Function CanUserDoOperation(ByVal FormName As String, ByVal Operation As String) As Boolean
        Dim I As Integer
        Dim notAllowed As Boolean = False
        If UserData.ScreenSec Is Nothing Then Return False
        For I = 0 To UserData.ScreenSec.Count - 1
            If UserData.ScreenSec(I).ScreenKey = FormName Then
                If (Operation.ToUpper = "Open".ToUpper) Then
                    Return UserData.ScreenSec(I).CanOperate
                ElseIf (Operation.ToUpper = "Add".ToUpper) Then
                    Return UserData.ScreenSec(I).CanAdd
                ElseIf (Operation.ToUpper = "Edit".ToUpper) Then
                    Return UserData.ScreenSec(I).CanEdit
                ElseIf (Operation.ToUpper = "Delete".ToUpper) Then
                    Return UserData.ScreenSec(I).CanDel
                Else
                    ' An unrecognised operation name on a matching screen gives False.
                    notAllowed = True
                    Exit For
                End If
            End If
        Next I
        ' When no screen key matches, notAllowed stays False, so the result is True.
        If Not notAllowed Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads six comma-separated flags in a fixed order: add group, delete group, add user, delete
    ''' user, edit permissions, view user log. Each field is False only when its token is "0".
    ''' </summary>
    Public Sub GetUserPremRecValues(ByVal sFeatures As String, ByRef R As TzSecUserInfo)
        Dim S As String = sFeatures
        R.secUser.CanAddGroup = (T11.GetToken(S, ",") <> "0")
        R.secUser.CanDelGroup = (T11.GetToken(S, ",") <> "0")
        R.secUser.CanAddUser = (T11.GetToken(S, ",") <> "0")
        R.secUser.CanDelUser = (T11.GetToken(S, ",") <> "0")
        R.secUser.CanEditPerm = (T11.GetToken(S, ",") <> "0")
        R.secUser.CanViewUserLog = (T11.GetToken(S, ",") <> "0")
    End Sub

    ''' <summary>
    ''' Does the reverse of GetUserPremRecValues, writing the six flags in the same order. For
    ''' example, True, False, True, True, False, False gives "1,0,1,1,0,0".
    ''' </summary>
    Public Sub GetUserPremMainValues(ByVal R As TzSecUserInfo, ByRef sFeatures As String)
        Dim S As String = ""
        If R.secUser.CanAddGroup Then
            S = "1"
        Else
            S = "0"
        End If
        If R.secUser.CanDelGroup Then
            S = S & ",1"
        Else
            S = S & ",0"
        End If
        If R.secUser.CanAddUser Then
            S = S & ",1"
        Else
            S = S & ",0"
        End If
        If R.secUser.CanDelUser Then
            S = S & ",1"
        Else
            S = S & ",0"
        End If
        If R.secUser.CanEditPerm Then
            S = S & ",1"
        Else
            S = S & ",0"
        End If
        If R.secUser.CanViewUserLog Then
            S = S & ",1"
        Else
            S = S & ",0"
        End If
        sFeatures = S
    End Sub

    ''' <summary>
    ''' Removes all of the user's screen rows, then inserts one row per master ScreenSec entry with
    ''' the encrypted string "1,1,1,1", which grants every operation on every screen.
    ''' </summary>
    Public Sub ResetUserFormSecurity(ByVal pUser_Id As Int32, ByVal Features As String)
        Dim I As Integer
        Dim row As DataRow

        T11.Excute_SQL(dbconn, "Delete From secwebUsersList where User_id=" & (T11.IntToStr(pUser_Id)))
        Dim adapter As SqlClient.SqlDataAdapter = Nothing
        Dim DS As DataSet
        DS = T11.OpenRecordSet_("select * from [secwebUsersList]  Where User_ID=" & T11.IntToStr(pUser_Id), adapter, dbconn, "dbSPerm")
        For I = 0 To ScreenSec.Length - 1
            row = DS.Tables(0).NewRow
            row("User_id") = pUser_Id
            ' Sec_ID comes from GetNextID, limited to this user's rows. Update runs inside the
            ' loop, so each row is written before the next id is fetched.
            row("Sec_ID") = T11.AsIntegerF(T11.GetNextID("secwebUsersList", "Sec_ID", " [User_id] = " & T11.IntToStr(pUser_Id)))
            row("wFeatures") = T11.EncryptStr("1,1,1,1")
            row("Sec_name") = ScreenSec(I).ScreenKey
            '=========Sec_name
            DS.Tables(0).Rows.Add(row)
            adapter.Update(DS, "dbSPerm")
        Next
        DS.Dispose()
        adapter.Dispose()
        ' dbconn is closed here. Later adapter calls rely on OpenRecordSet_ to supply a connection
        ' again.
        dbconn.Close()

    End Sub

    ''' <summary>
    ''' Changes one of the four screen flags on every secwebUsersList row of the user and keeps the
    ''' other three. For example, "1,1,1,1" with FieldName "candel" and False becomes "1,1,1,0". A
    ''' FieldName that matches none of the four writes each row back unchanged.
    ''' </summary>
    Public Sub UserFormSecurityUpdate(ByVal pUser_Id As Int32, ByVal FieldName As String, ByVal Value_ As Boolean)
        Dim row As DataRow
        Dim keyStr As String
        Dim CanOperate, CanAdd, CanEdit, CanDel As Boolean
        Dim adapter As SqlClient.SqlDataAdapter = Nothing
        Dim DS As DataSet = T11.OpenRecordSet_("select * from [secwebUsersList]  Where User_ID=" & T11.IntToStr(pUser_Id), adapter, dbconn, "dbSPerm")
        For Each row In DS.Tables(0).Rows
            keyStr = T11.DecryptStr(T11.AsstringF(row("wFeatures")))
            CanOperate = (T11.GetToken(keyStr, ",") <> "0")
            CanAdd = (T11.GetToken(keyStr, ",") <> "0")
            CanEdit = (T11.GetToken(keyStr, ",") <> "0")
            CanDel = (T11.GetToken(keyStr, ",") <> "0")

            If FieldName.ToUpper = "CanOperate".ToUpper Then CanOperate = Value_
            If FieldName.ToUpper = "CanAdd".ToUpper Then CanAdd = Value_
            If FieldName.ToUpper = "CanEdit".ToUpper Then CanEdit = Value_
            If FieldName.ToUpper = "CanDel".ToUpper Then CanDel = Value_
            If CanOperate Then
                keyStr = "1"
            Else
                keyStr = "0"
            End If
            If CanAdd Then
                keyStr = keyStr & ",1"
            Else
                keyStr = keyStr & ",0"
            End If
            If CanEdit Then
                keyStr = keyStr & ",1"
            Else
                keyStr = keyStr & ",0"
            End If
            If CanDel Then
                keyStr = keyStr & ",1"
            Else
                keyStr = keyStr & ",0"
            End If

            row("wFeatures") = T11.EncryptStr(keyStr)
            adapter.Update(DS, "dbSPerm")
        Next
        DS.Dispose()
        adapter.Dispose()
        dbconn.Close()
    End Sub

    ''' <summary>
    ''' The name column holds encrypted text, so the lookup encrypts the input and depends on
    ''' EncryptStr giving the same output for the same input. WFeatures is read as
    ''' "id,admin,active". The login succeeds only if the password matches, the third token is not
    ''' "0", and the first token equals the row's User_id.
    ''' </summary>
    Public Function IsWebAccountValid(ByVal pUserName As String, ByVal pPassword As String, ByRef puserID As Integer) As Boolean
        Dim RS As DataTable
        Dim Row As DataRow
        Dim Valid As Boolean
        Dim FPerm As String
        Dim FUserID As Integer
        puserID = 0
        RS = T11.OpenRecordSet("Select * From secWebUsers Where ( User_name = " & (T11.QuotedStr(T11.EncryptStr(pUserName))) & ") ")
        If RS Is Nothing Then
            IsWebAccountValid = False
        ElseIf (RS.Rows.Count = 0) Then
            IsWebAccountValid = False
        Else
            Row = RS.Rows(0)
            Valid = (T11.DecryptStr(Row("User_pass")) = pPassword)
            If Valid Then
                puserID = T11.AsIntegerF(Row("User_id"))
                FPerm = T11.DecryptStr(T11.Asstring(Row("WFeatures")))
                ' An empty features string becomes all zeros, so the active token is "0" and the
                ' login fails.
                If FPerm = "" Then FPerm = "0,0,0,0"
                FUserID = T11.AsIntegerF(T11.GetToken(FPerm, ","))
                ' The second token, the admin flag, is read only to move past it.
                T11.GetToken(FPerm, ",")
                Valid = (T11.GetToken(FPerm, ",") <> "0")
                ' With row id 7, the features "7,0,1" pass, "7,1,0" fails because the account is
                ' inactive, and "9,1,1" fails because the ids differ.
                If Valid Then
                    Valid = (puserID = FUserID)
                End If
            End If
            RS.Dispose()
            IsWebAccountValid = (Valid)
        End If
    End Function

    ''' <summary>
    ''' Runs IsWebAccountValid and records the outcome in IsLogIn.
    ''' </summary>
    Public Function WebLogin_User(ByVal PUserName As String, ByVal pPassword As String, ByRef puserID As Integer) As Boolean
        Dim Valid As Boolean
        Valid = IsWebAccountValid(PUserName, pPassword, puserID)
        IsLogIn = Valid
        Return Valid
    End Function

    ''' <summary>
    ''' Checks for a duplicate of the encrypted name among secWebUsers rows with a different id.
    ''' </summary>
    Public Function IsWebUserNameValid(ByVal pUser_Id As Int32, ByVal pUserName As String) As Boolean
        If T11.DCount("secWebUsers", "(User_ID<>" & T11.IntToStr(pUser_Id) & " )and ( User_name = " & (T11.QuotedStr(T11.EncryptStr(pUserName))) & ")") > 0 Then
            IsWebUserNameValid = False
            Exit Function
        Else
            IsWebUserNameValid = True
        End If
    End Function

    ''' <summary>
    ''' Looks up the id by encrypted name and loads the details into R. When no row is found,
    ''' GetWebUserInfo leaves R unchanged and the function returns False.
    ''' </summary>
    Public Function GetWebUserPermisstions(ByVal pUserName As String, ByRef R As TzSecUserInfo) As Boolean
        Dim pUser_Id As Integer

        pUser_Id = T11.AsIntegerF(T11.DLookup("secWebUsers", "User_ID", " ( User_name = " & (T11.QuotedStr(T11.EncryptStr(pUserName))) & ") "))
        GetWebUserInfo(pUser_Id, R)
        If pUser_Id > 0 Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    ''' <summary>
    ''' Stores the features as "id,admin,active". For example, id 7 with IsAdmin True and Is_Active
    ''' False gives "7,1,0". IsWebAccountValid later reads the same layout, so the stored id must
    ''' equal the row's User_id for the login to work.
    ''' </summary>
    Public Sub UpdateWebUserSecurity(ByVal pUserName As String, ByRef R As TzSecUserInfo)
        Dim strFPerm As String = ""
        Dim SQL As String
        strFPerm = R.User_id.ToString
        strFPerm = strFPerm & T11.IIf(R.IsAdmin, ",1", ",0")
        strFPerm = strFPerm & T11.IIf(R.Is_Active, ",1", ",0")
        SQL = "Update [secWebUsers]  Set  [WFeatures]='" _
              & T11.EncryptStr(strFPerm) & "'   where  [User_name]='" & (T11.EncryptStr(pUserName)) & "'"
        T11.Exec_S(SQL)
    End Sub


    ''' <summary>
    ''' When the query fails or finds no row, R is left as it was. Otherwise the name and email
    ''' columns are decrypted into R, and IsAdmin and Is_Active are taken from the second and third
    ''' tokens of the features string.
    ''' </summary>
    Public Sub GetWebUserInfo(ByVal pUserID As Int32, ByRef R As TzSecUserInfo)
        Dim S1 As DataTable, Row As DataRow, s As String
        S1 = T11.OpenRecordSet("Select * From secWebUsers Where secWebUsers.User_id = " & T11.IntToStr(pUserID))
        If (S1 Is Nothing) Then Exit Sub
        If (S1.Rows.Count > 0) Then
            Row = S1.Rows(0)
            R.User_id = T11.AsIntegerF(Row("User_id"))
            R.User_name = (T11.DecryptStr(T11.AsstringF(Row("User_name"))))
            R.User_Email = (T11.DecryptStr(T11.AsstringF(Row("Email"))))
            R.PrimaryEmail = (T11.DecryptStr(T11.AsstringF(Row("PrimaryEmail"))))
            R.SeconderyEmail = (T11.DecryptStr(T11.AsstringF(Row("SeconderyEmail"))))
            R.Email2 = (T11.DecryptStr(T11.AsstringF(Row("Email2"))))
            R.Email3 = T11.DecryptStr(T11.AsstringF(Row("Email3")))

            R.Features = T11.DecryptStr(T11.Asstring(Row("WFeatures")))
            R.Expired = T11.AsBooleanF(Row("Expired"))
            R.Expire_date = T11.AsIntegerF(Row("Expire_date"))
            R.Expires = T11.AsBooleanF(Row("Expires"))

            s = R.Features
            ' An empty features string falls back to zeros, so IsAdmin and Is_Active both come out
            ' False.
            If s = "" Then s = "0,0,0,0,0,0,0"
            T11.GetToken(s, ",")
            R.IsAdmin = (T11.GetToken(s, ",") <> "0")
            R.Is_Active = (T11.GetToken(s, ",") <> "0")
            S1.Dispose()

        End If
    End Sub

    Public Sub New(ByVal key_ As String, ByVal IsAcess_ As Boolean,
                       ByVal AccessPassword_ As String, ByVal IniPath As String)
        ky = key_
        ' T11 must exist before any data access, and initScreenNames builds the master list that
        ' later permission loads copy from.
        T11 = New T11_(ky, IsAcess_, AccessPassword_, IniPath, False)
        initScreenNames()
    End Sub

    Public Sub New(ByVal PUserID As Integer, ByVal key_ As String, ByVal IsAcess_ As Boolean,
                       ByVal AccessPassword_ As String, ByVal IniPath As String)
        ky = key_
        T11 = New T11_(ky, IsAcess_, AccessPassword_, IniPath, False)
        initScreenNames()
        ' Must run after initScreenNames, because GetUserInfo copies ScreenSec into UserData
        ' before applying the user's screen rows.
        GetUserInfo(PUserID, UserData)
    End Sub
End Class

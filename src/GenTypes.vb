''' <summary>
''' Holds plain data for the security code, with no behaviour: per-screen rights, employee-admin
''' rights, a user record that embeds both, the firm's setup options, and arrays of daily time
''' bounds. The structures are value types, so assigning one copies its fields, while arrays inside
''' a copy still refer to the same array objects. An instance exposes one ScreenSec array and one
''' SetupData record as public fields.
''' </summary>
Public Class GenTypes
    Public Structure TzSecUsersFormPreviliges
        Dim ScreenKey As String
        Dim ScreenNameA As String
        Dim ScreenNameE As String
        Dim CanOperate As Boolean
        Dim CanAdd As Boolean
        Dim CanEdit As Boolean
        Dim CanDel As Boolean
    End Structure

    Public Structure TSecEmp
        Dim CanAddGroup As Boolean
        Dim CanDelGroup As Boolean
        Dim CanAddUser As Boolean
        Dim CanDelUser As Boolean
        Dim CanEditPerm As Boolean
        Dim CanViewUserLog As Boolean
    End Structure

    Public Structure TzSecUserInfo
        Dim User_id As Integer
        Dim User_name As String
        Dim Features As String
        Dim Expired As Boolean
        Dim Expire_date As Integer
        Dim Expires As Boolean
        Dim IsAdmin As Boolean
        Dim Is_Active As Boolean
        Dim User_Email As String
        Dim PrimaryEmail As String
        Dim SeconderyEmail As String
        Dim Email2 As String
        Dim Email3 As String
        ''' <summary>
        ''' This is Nothing until an array is assigned, so it must be checked before indexing or
        ''' looping with For Each.
        ''' </summary>
        Dim ScreenSec() As TzSecUsersFormPreviliges
        Dim secUser As TSecEmp
    End Structure

    Public Structure TSetupData
        Dim FirmInfo_Name As String
        Dim FirmInfo_Address As String
        Dim FirmInfo_Phone As String
        Dim FirmInfo_Fax As String
        Dim CurBranch As Integer
        Dim DepartmantName As String
        Dim Audit_1_Cr_Footer1 As String
        Dim Audit_1_Cr_Footer2 As String
        Dim Audit_1_Cr_Footer3 As String
        Dim Audit_1_Cr_Footer4 As String
        Dim Audit_1_Cr_Footer5 As String
        Dim Audit_2_Deb_Footer1 As String
        Dim Audit_2_Deb_Footer2 As String
        Dim Audit_2_Deb_Footer3 As String
        Dim Audit_2_Deb_Footer4 As String
        Dim Audit_2_Deb_Footer5 As String
        Dim RentMaxDisc As Double
        Dim TimeAM_PM As Boolean
        Dim AutoMailSendLastDate As Integer
        Dim AllowMailSender As Boolean
        Dim Mail_SenderAdress As String
        Dim Mail_SenderPassword As String
        Dim Mail_Host As String
        Dim Mail_Port As Integer
        Dim Mail_BCC As String
        Dim Mail_CC As String
        Dim Mail_Automatic As Boolean
        Dim Mail_sendTime As String
        Dim LogoPath As String
        Dim UseDayCheck As Boolean
        Dim Calc_After_DayEnd As Integer
        Dim UseWarning As Boolean
        Dim Warningdays As Integer
    End Structure

    ''' <summary>
    ''' Eight separate arrays, each Nothing by default; nothing in the structure ties their lengths
    ''' together.
    ''' </summary>
    Public Structure TDays_Dur
        Dim TStart() As Date
        Dim TEnd() As Date
        Dim TLate() As Date
        Dim TEarly() As Date
        Dim BeginIn() As Date
        Dim EndIn() As Date
        Dim BeginOut() As Date
        Dim EndOut() As Date
    End Structure

    Public ScreenSec() As TzSecUsersFormPreviliges
    ''' <summary>
    ''' Because this is a field of structure type and not a property, its members can be assigned in
    ''' place, as in SetupData.Mail_Port = 25; through a property, that assignment would not
    ''' compile.
    ''' </summary>
    Public SetupData As TSetupData
End Class

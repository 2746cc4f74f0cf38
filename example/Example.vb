' A short caller of the library, as the car-rental program uses it: Example.exe <ini> <user> <password>
Module Example
    ''' <summary>
    ''' Expects the ini path, user name and password as Args(0) to Args(2); with fewer arguments
    ''' those indexes throw IndexOutOfRangeException.
    ''' </summary>
    Sub Main(ByVal Args() As String)
        Dim Key As String = "RentKey"
        Dim UserId As Integer
        Dim Sec As New Security_(Key, False, "", Args(0))
        If Sec.Login_User(Args(1), Args(2), UserId) Then
            Console.WriteLine("Login passed, user id " & UserId)
            ' A second Security_ is built with the id that Login_User returned and is used only
            ' for the permission check, while Sec serves the rest.
            Dim User As New Security_(UserId, Key, False, "", Args(0))
            Console.WriteLine("Contract_Edit, Add allowed: " & User.CanUserDoOperation("Contract_Edit", "Add"))
        Else
            Console.WriteLine("Login failed")
        End If
        ' Runs whether or not the login passed.
        Sec.ReadOptions(UserId, 0)
        Console.WriteLine("Firm: " & Sec.SetupData.FirmInfo_Name)
        Console.WriteLine("Web login of webuser: " & Sec.WebLogin_User("webuser", "webpass", UserId))

        Dim Lock As New SoftwareLockKeyGen
        Console.WriteLine("App serial: " & Lock.GetAppSerial("RentCar", "RENTKEY", "secret"))
        Console.WriteLine("Serial key: " & Lock.FormatSerialKey("-"))
    End Sub
End Module

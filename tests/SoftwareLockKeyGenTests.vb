''' <summary>
''' Checks the licence helpers: the serial key derived from AppName, APPKey and Password, the
''' numeric app serial, day-bound access keys, refusal of made-up keys, and one-character string
''' rotation.
''' </summary>
Public Class SoftwareLockKeyGenTests
    Private Const Serial As String = "12345-6789-012"

    <Fact>
    Public Sub SerialKeyIsBoundToItsInputs()
        Dim K As New SoftwareLockKeyGen
        K.AppName = "Rent"
        K.APPKey = "abcdef"
        K.Password = "pw"
        Dim First As String = K.SerialKey
        ' A 20-character key shows as four groups of five once a separator is inserted, and
        ' removing the separator gives the key back.
        Assert.Matches("^.{5}-.{5}-.{5}-.{5}$", K.FormatSerialKey("-"))
        Assert.Equal(First, K.FormatSerialKey("-").Replace("-", ""))
        K.AppName = "Rent2"
        Assert.NotEqual(First, K.SerialKey)
        K.AppName = "Rent"
        K.APPKey = "abcdeg"
        Assert.NotEqual(First, K.SerialKey)
        K.APPKey = "abcdef"
        K.Password = "pw2"
        Assert.NotEqual(First, K.SerialKey)
        ' Assert.Throws needs the exact Exception type, so a derived exception would fail; 5 and
        ' 21 characters are rejected while 6 is accepted and copied into APPKey.
        Assert.Throws(Of Exception)(Sub() K.Reference = "12345")
        Assert.Throws(Of Exception)(Sub() K.Reference = New String("x"c, 21))
        K.Reference = "123456"
        Assert.Equal("123456", K.APPKey)
    End Sub

    <Fact>
    Public Sub AppSerial()
        Dim K As New SoftwareLockKeyGen
        Dim S As String = K.GetAppSerial("Rent", "ABCDEF", "pw")
        Assert.Matches("^\d{5}-\d{4}-\d{3}$", S)
        ' A second instance gives the same serial, so the result depends only on the arguments.
        Assert.Equal(S, New SoftwareLockKeyGen().GetAppSerial("Rent", "ABCDEF", "pw"))
        Assert.NotEqual(S, K.GetAppSerial("Rent", "ABCDEF", "pw2"))
    End Sub

    <Fact>
    Public Sub AccessKeys()
        Dim K As New SoftwareLockKeyGen
        Assert.Equal(K.GetAccessKey(Serial, 7), K.GetAccessKey(Serial.Replace("-", ""), 7))
        Assert.NotEqual(K.GetAccessKey(Serial, 7), K.GetAccessKey(Serial, 8))
        ' Zero days yields an access key of 0, while a one-day shift in the date changes the
        ' expiring key.
        Assert.Equal(0, K.GetAccessKeyExpired(Serial, 0, #12/15/2026#))
        Assert.NotEqual(K.GetAccessKeyExpired(Serial, 7, #12/15/2026#), K.GetAccessKeyExpired(Serial, 7, #12/16/2026#))
    End Sub

    <Fact>
    Public Sub LicenceCheckRefuses()
        Dim K As New SoftwareLockKeyGen
        Assert.False(K.checkAccessKeyExpired("123456789", Serial, 0, #12/15/2026#, "Rent", "pw"))
        Assert.False(K.checkAccessKeyExpired("123456789", Serial, 7, #12/15/2026#, "Rent", "pw"))
        Assert.False(K.Register("WRONG-SERIAL"))
    End Sub

    <Fact>
    Public Sub RotateLeftAndRight()
        Dim K As New SoftwareLockKeyGen
        Assert.Equal("231", K.ROL("123"))
        Assert.Equal("312", K.ROR("123"))
    End Sub
End Class

Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Builds registration codes from an application name, a password and a machine fingerprint
''' gathered in the constructor, and checks user-entered keys against them. It also turns those
''' codes into numeric serials and date-bound access keys using CRC32 and plain arithmetic.
''' </summary>
Public Class SoftwareLockKeyGen
    Protected _AppName As String
    Protected _Password As String
    Protected _HashAlgorithm As HashAlgorithms
    ''' <summary>
    ''' Machine fingerprint made by joining the BIOS, processor, disk caption and motherboard
    ''' strings from clsWMI. It is set once in the constructor and mixed into the SerialKey and
    ''' GenerateCodes hashes.
    ''' </summary>
    Protected _DiskSerial As String
    Protected _isRegistered As Boolean
    Protected _RegistryHive As RegistryHives
    Protected _RegistryBaseKey As String
    Protected _RegistrySubKey As String
    Protected _APPKey As String
    Protected _SerialKey As String
    ''' <summary>
    ''' Maximum length that GenerateCodes cuts the reference code (_APPKey) to; the constructor sets
    ''' it to 20.
    ''' </summary>
    Protected _CustRefLength As Integer

    ''' <summary>
    ''' ANSI Kernel32 entry point; the volume serial comes back through the ByRef integer argument.
    ''' </summary>
    Private Declare Ansi Function GetVolumeInformation Lib "Kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer

    Public Enum HashAlgorithms
        MD5 = 0
        SHA1 = 1
        SHA256 = 2
        SHA384 = 3
        SHA512 = 4
    End Enum

    Public Enum RegistryHives
        CURRENTUSER = 0
        LOCALMACHINE = 1
    End Enum

    Public Property HashAlgorithm() As HashAlgorithms
        Get
            Return _HashAlgorithm
        End Get
        Set(ByVal value As HashAlgorithms)
            _HashAlgorithm = value
        End Set
    End Property

    Public Property APPKey() As String
        Get
            Return _APPKey
        End Get
        Set(ByVal value As String)
            _APPKey = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Public Property AppName() As String
        Get
            Return _AppName
        End Get
        Set(ByVal value As String)
            _AppName = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a 1-based, space-trimmed substring of step_i characters starting at stinit. Padding
    ''' first lets a request that runs past the end return a shorter result instead of throwing, and
    ''' stinit 0 is read as 1. Example: copy("123456", 4, 5) pads to 15 characters, takes "456" plus
    ''' two spaces, and trims to "456".
    ''' </summary>
    Function copy(ByVal str As String, ByVal stinit As Integer, ByVal step_i As Integer) As String
        Dim S As String
        Try
            str = str.PadRight(str.Length + stinit + step_i)
            If stinit = 0 Then stinit = 1
            S = Trim(str.Substring(stinit - 1, step_i))
        Catch ex As Exception
            S = Trim(str.Substring(stinit - 1, str.Length - 1))
        End Try
        Return S
    End Function
    ''' <summary>
    ''' Moves the third character to the front, so "abc" becomes "cab"; S(2) needs at least three
    ''' characters.
    ''' </summary>
    Function ROR(ByVal S As String) As String
        ROR = S(2) + copy(S, 1, 2)
    End Function
    ''' <summary>
    ''' Moves the first character to the end, so "abc" becomes "bca"; an empty string throws on
    ''' S(0).
    ''' </summary>
    Function ROL(ByVal S As String) As String
        ROL = copy(S, 2, 2) + S(0)
    End Function
    ''' <summary>
    ''' Passes 255-character null-filled buffers to the Win32 call and returns the volume serial as
    ''' a signed decimal string. The name and file-system buffers are cut at their first null but
    ''' are not returned.
    ''' </summary>
    Function SerialNumber(Optional ByVal Drive As String = "C:\") As String
        Dim VolumeSerialNumber As Integer
        Dim VolumeNameBuffer As String = New String(CType(vbNullChar, Char), 255)
        Dim FileSystemBuffer As String = New String(CType(vbNullChar, Char), 255)
        Dim VolumeNameSize As Integer = 255
        Dim MaximumComponentLength As Integer = 0
        Dim FileSystemFlags As Integer = 0
        GetVolumeInformation(Drive, VolumeNameBuffer, VolumeNameSize, VolumeSerialNumber, MaximumComponentLength, FileSystemFlags, FileSystemBuffer, 255)
        VolumeNameBuffer = Left(VolumeNameBuffer, InStr(1, VolumeNameBuffer, vbNullChar) - 1)
        FileSystemBuffer = Left(FileSystemBuffer, InStr(1, FileSystemBuffer, vbNullChar) - 1)
        Return VolumeSerialNumber.ToString.Trim
    End Function

    Function GetCurrentDrive() As String
        ' Takes the first three characters of the current directory, such as "C:\".
        GetCurrentDrive = Left(My.Computer.FileSystem.CurrentDirectory, 3)
    End Function
    ''' <summary>
    ''' Shares _APPKey with APPKey, but this setter requires 6 to 20 characters while APPKey's
    ''' setter does not. A Nothing value throws when Length is read.
    ''' </summary>
    Public Property Reference() As String
        Get
            Return _APPKey
        End Get
        Set(ByVal value As String)
            If value.Length >= 6 And value.Length <= 20 Then
                _APPKey = value
            Else
                Throw New System.Exception("Reference cannot be less than 6 or more than 20 characters")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Recomputed on every read and overwrites _SerialKey as it goes. It uppercases _APPKey in
    ''' place, MD5-hashes the UTF-16 bytes of APPKey + AppName + Password + DiskSerial,
    ''' base64-encodes the digest, and keeps the first 20 characters in upper case. _HashAlgorithm
    ''' is not used here.
    ''' </summary>
    Public ReadOnly Property SerialKey() As String
        Get
            Dim mHash As HashAlgorithm
            Dim serial As Byte()
            Dim objEncoder As New UnicodeEncoding
            Dim pString As String
            mHash = New MD5CryptoServiceProvider 'default (no app explicitly selected)
            _APPKey = UCase(_APPKey)

            pString = _APPKey + _AppName + _Password + _DiskSerial
            serial = mHash.ComputeHash(objEncoder.GetBytes(pString))
            _SerialKey = Convert.ToBase64String(serial)
            ' An MD5 digest is 16 bytes, so its base64 form is always 24 characters and this cut
            ' always leaves 20.
            If _SerialKey.Trim.Length > 20 Then _SerialKey = Left(_SerialKey, 20)
            Return UCase(_SerialKey)

        End Get
    End Property
    ''' <summary>
    ''' Splits the 20-character SerialKey into four groups of five joined by Separator, such as
    ''' "ABCDE-FGHIJ-KLMNO-PQRST". Each Substring reads SerialKey again, so the hash is computed
    ''' four times.
    ''' </summary>
    Public Function FormatSerialKey(ByVal Separator As String) As String
        Dim ItemsDisplay(4) As String
        ItemsDisplay(0) = SerialKey.Substring(0, 5) + Separator
        ItemsDisplay(1) = SerialKey.Substring(5, 5) + Separator
        ItemsDisplay(2) = SerialKey.Substring(10, 5) + Separator
        ItemsDisplay(3) = SerialKey.Substring(15, 5)
        FormatSerialKey = ItemsDisplay(0) + ItemsDisplay(1) + ItemsDisplay(2) + ItemsDisplay(3)
    End Function
    ''' <summary>
    ''' Derives both codes from the current fields. The reference (_APPKey) is the hash of AppName +
    ''' Password + DiskSerial, base64-encoded, cut to _CustRefLength and uppercased. The serial is
    ''' then the hash of that reference + AppName + Password, cut to 20 and uppercased. It leaves
    ''' out _DiskSerial, unlike the SerialKey property, so the two serials differ in general.
    ''' </summary>
    Protected Sub GenerateCodes()
        Dim mHash As HashAlgorithm
        Dim serial As Byte()
        Dim objEncoder As New UnicodeEncoding
        Dim pString As String
        Select Case _HashAlgorithm
            Case HashAlgorithms.MD5
                mHash = New MD5CryptoServiceProvider
            Case HashAlgorithms.SHA1
                mHash = New SHA1CryptoServiceProvider()
            Case HashAlgorithms.SHA256
                mHash = New SHA256Managed()
            Case HashAlgorithms.SHA384
                mHash = New SHA384Managed()
            Case HashAlgorithms.SHA512
                mHash = New SHA512Managed()
            Case Else
                mHash = New MD5CryptoServiceProvider
        End Select
        mHash = New MD5CryptoServiceProvider 'default (no app explicitly selected)

        pString = _AppName + _Password + _DiskSerial
        serial = mHash.ComputeHash(objEncoder.GetBytes(pString))
        _APPKey = Convert.ToBase64String(serial)
        If _APPKey.Trim.Length > _CustRefLength Then _APPKey = Left(_APPKey, _CustRefLength)
        _APPKey = UCase(_APPKey)
        ' Zeroes the first digest before the array variable is given the second one.
        Array.Clear(serial, 0, serial.Length)

        pString = _APPKey + _AppName + _Password
        serial = mHash.ComputeHash(objEncoder.GetBytes(pString))
        _SerialKey = Convert.ToBase64String(serial)
        If _SerialKey.Trim.Length > 20 Then _SerialKey = Left(_SerialKey, 20)
        _SerialKey = UCase(_SerialKey)
    End Sub
    ''' <summary>
    ''' Regenerates the codes, then compares strSerialKey with _SerialKey exactly: case-sensitive,
    ''' with no separators stripped. On a match it stores the serial under Software\_RegistryBaseKey
    ''' as the value named _RegistrySubKey in the chosen hive.
    ''' </summary>
    Public Function Register(ByVal strSerialKey As String) As Boolean
        GenerateCodes()
        Dim RegHive As RegistryKey
        Select Case _RegistryHive
            Case RegistryHives.CURRENTUSER
                RegHive = Registry.CurrentUser
            Case RegistryHives.LOCALMACHINE
                RegHive = Registry.LocalMachine
            Case Else
                RegHive = Registry.CurrentUser
        End Select

        ' Here we try match the user entered serial key to the serial key that was generated from
        ' DiskSerial, Password and ApplicationName. If the two match it means that the user entered
        ' the correct serial key which can only have been generated with the same DiskSerial, Password 
        ' and ApplicationName
        If strSerialKey = _SerialKey Then
            ' True asks for write access; under LocalMachine this usually needs elevated rights,
            ' and registry errors surface as exceptions.
            Dim software As RegistryKey = RegHive.OpenSubKey("Software", True)
            software.CreateSubKey(_RegistryBaseKey).SetValue(_RegistrySubKey, _SerialKey)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sets the name, key and password, formats the machine-bound SerialKey with dashes, and CRC32s
    ''' that text. The absolute CRC is written as decimal digits, right-padded with zeros to 12, and
    ''' regrouped 5-4-3. Example: 123456789 gives "123456789000", which is returned as
    ''' "12345-6789-000".
    ''' </summary>
    Public Function GetAppSerial(ByVal AppName_ As String, ByVal APPKey_ As String, ByVal Password_ As String) As String
        AppName = AppName_
        APPKey = APPKey_
        Password = Password_
        Dim mAppSerial As String = FormatSerialKey("-")

        Dim soft As CRCCalc = New CRCCalc
        Dim Val As Long = Math.Abs(soft.GetCrc32(mAppSerial))

        Dim SaPC1 As String = Val.ToString()
        SaPC1 = SaPC1.PadRight(12, "0"c)

        mAppSerial = copy(SaPC1, 1, 5) + "-" + copy(SaPC1, 6, 4) + "-" + copy(SaPC1, 10, 3)
        Return mAppSerial

    End Function

    ''' <summary>
    ''' Keeps only the digits of Serial, in order, so "12345-6789-000" becomes "123456789000". It
    ''' rotates each three-digit block left ("123" becomes "231") and passes the result, with
    ''' mAppKey, to AddCrc32 after InitCrc32 with fixed arguments. The absolute value is returned as
    ''' text. With fewer than 12 digits, the trailing blocks come out short or empty.
    ''' </summary>
    Public Function GetAccessKey(ByVal Serial As String, ByVal mAppKey As Long) As String
        Dim i As Integer
        Dim Resultado As String = ""
        Dim Resultado1 As String = ""
        Dim CalcCRC1 As CRCCalc = New CRCCalc

        For i = 0 To Serial.Length - 1
            If Serial(i) = "0" Then
                Resultado = Resultado + Serial(i)
            End If
            If Serial(i) = "1" Then
                Resultado = Resultado + Serial(i)
            End If
            If Serial(i) = "2" Then
                Resultado = Resultado + Serial(i)
            End If
            If Serial(i) = "3" Then
                Resultado = Resultado + Serial(i)
            End If
            If Serial(i) = "4" Then
                Resultado = Resultado + Serial(i)
            End If
            If Serial(i) = "5" Then
                Resultado = Resultado + Serial(i)
            End If
            If Serial(i) = "6" Then
                Resultado = Resultado + Serial(i)
            End If
            If Serial(i) = "7" Then
                Resultado = Resultado + Serial(i)
            End If
            If Serial(i) = "8" Then
                Resultado = Resultado + Serial(i)
            End If
            If Serial(i) = "9" Then
                Resultado = Resultado + Serial(i)
            End If
        Next

        Resultado1 = ROL(copy(Resultado, 1, 3)) + ROL(copy(Resultado, 4, 3)) + ROL(copy(Resultado, 7, 3)) + ROL(copy(Resultado, 10, 3))

        CalcCRC1.InitCrc32(-306674912, -1)

        Return Math.Abs(CalcCRC1.AddCrc32(Resultado1, mAppKey)).ToString

    End Function

    ''' <summary>
    ''' Unpacks a date stored as a yyyymmdd integer: integer division by 10000 gives pYear, and Mod
    ''' 100 gives pDay.
    ''' </summary>
    Public Sub DateDecode(ByVal pDate As Integer, ByRef pYear As Integer, ByRef pMonth As Integer, ByRef pDay As Integer)

        pYear = pDate \ 10000
        pMonth = pDate Mod 10000 \ 100
        pDay = pDate Mod 100

    End Sub

    Public Sub DecodeDate(ByVal pDateTime As DateTime, ByRef Year As Integer, ByRef Month As Integer, ByRef Day As Integer)
        Try
            Year = pDateTime.Year
            Month = pDateTime.Month
            Day = pDateTime.Day
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Packs a date as year*10000 + month*100 + day, giving a yyyymmdd integer.
    ''' </summary>
    Public Function DateToInt(ByVal pDate As DateTime) As Integer

        Dim pYear, pMonth, pDay As Integer

        Try
            DecodeDate(pDate, pYear, pMonth, pDay)
            Return (pYear * 10000 + pMonth * 100 + pDay)

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Left-pads with zeros to pDigits; longer values come back unchanged. For example, (7, 2)
    ''' gives "07" and (123, 2) gives "123".
    ''' </summary>
    Public Function Int2Str(ByVal pValue As Integer, ByVal pDigits As Integer) As String

        Dim Result As String = ""
        Result = pValue.ToString()
        If pDigits > Result.Length Then
            Result = Result.PadLeft(pDigits, "0"c)
            Return (Result)
        Else
            Return (Result)
        End If

    End Function

    ''' <summary>
    ''' Builds the date-bound access key. TestString is day, month, year and day again (2+2+4+2
    ''' digits), read as the number d2. The result is 9 × (2·d2 + Serial + GetAccessKey(Serial) +
    ''' 1000 + two fixed constants). A zero mAppKey returns 0.
    ''' </summary>
    Public Function GetAccessKeyExpired(ByVal Serial As String, ByVal mAppKey As Long, ByVal curDate As DateTime) As Double
        Dim curYear, curMonth, curDay As Integer

        If mAppKey = 0 Then
            GetAccessKeyExpired = 0
            Return GetAccessKeyExpired
        End If

        DateDecode(DateToInt(curDate), curYear, curMonth, curDay)

        Dim TestString As String
        TestString = Int2Str(curDay, 2) + Int2Str(curMonth, 2) + Int2Str(curYear, 4) + Int2Str(curDay, 2)

        Dim serial_a, serial_b As String
        Dim x As Double

        Dim d2 As Double = StrToCurr(TestString)
        serial_b = GetAccessKey(Serial, mAppKey)
        serial_a = Serial
        ' The string results are added as numbers; any text that does not parse counts as 0, and
        ' the large literals keep the sum in Double.
        x = (d2 + StrToCurr(serial_a) + StrToCurr(serial_b) + 1000 + 9234567890 + 93079560189 + d2) * 9

        Return StrToCurr(x)
    End Function

    Public Function StringReplace_(ByVal S As String, ByVal OldPattern As String, ByVal NewPattern As String) As String

        If S Is Nothing Then
            Return S
        End If
        Return S.Replace(OldPattern, NewPattern)
    End Function

    ''' <summary>
    ''' Parses with the current culture's number format; text that does not parse, or Nothing, gives
    ''' 0.
    ''' </summary>
    Public Function AsFloat(ByVal pString As String) As Double

        Dim value As Double

        Try
            If Double.TryParse(pString, value) Then
                Return value
            Else
                Return 0.0
            End If

        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' DBNull gives 0; a Nothing value throws on ToString and is caught, also giving 0.
    ''' </summary>
    Public Function AscurrencyF(ByVal pvalue As Object) As Double

        Try
            If IsDBNull(pvalue) Then Return 0
            Return AsFloat(pvalue.ToString)

        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Turns the value into a Double and back into current-culture text, so unparsable input
    ''' becomes "0".
    ''' </summary>
    Public Function StrToCurr(ByVal pvalue As Object) As String

        Try
            Return AscurrencyF(pvalue).ToString
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Checks an access key by undoing GetAccessKeyExpired. It divides by 9, subtracts 2·d2, the
    ''' fixed constants and the numeric app serial, then compares what remains with GetAccessKey of
    ''' the recomputed serial. The AppSerial argument is replaced by a serial rebuilt with
    ''' CStr(mAppKey) as the reference.
    ''' </summary>
    Public Function checkAccessKeyExpired(ByVal mAccessKey As String, ByVal AppSerial As String, ByVal mAppKey As Long, ByVal curDate As DateTime, ByVal AppName_ As String, ByVal Password_ As String) As Boolean
        Dim curYear, curMonth, curDay As Integer

        If mAppKey = 0 Then
            checkAccessKeyExpired = False
            Return checkAccessKeyExpired
        End If

        DateDecode(DateToInt(curDate), curYear, curMonth, curDay)
        Dim TestString As String
        TestString = Int2Str(curDay, 2) + Int2Str(curMonth, 2) + Int2Str(curYear, 4) + Int2Str(curDay, 2)

        Dim serial_a, serial_b As String
        Dim x As Double

        Dim d2 As Double = StrToCurr(TestString)

        AppSerial = GetAppSerial(AppName_, CStr(mAppKey), Password_)

        ' Dashes become zeros and spaces are dropped so the serial parses: "12345-6789-000"
        ' becomes "123450678900000".
        serial_a = StringReplace_(AppSerial, "-", "0")
        serial_a = StringReplace_(serial_a, " ", "")

        x = StrToCurr(mAccessKey)

        x = (x / 9) - d2 - d2 - 9234567890 - 1000 - 93079560189 - StrToCurr(serial_a)

        serial_b = GetAccessKey(AppSerial, mAppKey)

        ' Compares the string and the Double as Doubles, using exact equality.
        If StrToCurr(serial_b) = x Then
            checkAccessKeyExpired = True
            Return checkAccessKeyExpired
        Else
            checkAccessKeyExpired = False
            Return checkAccessKeyExpired
        End If

    End Function

    ''' <summary>
    ''' Collects the hardware fingerprint once from clsWMI; the volume serial from SerialNumber is
    ''' not part of it.
    ''' </summary>
    Sub New()
        Dim b As clsWMI = New clsWMI
        _DiskSerial = b.GetWin32_bios() + b.GetWin32_Processor() + b.GetFromHDDCaption() + b.GetMoherboardSerial()
        _CustRefLength = 20
    End Sub


End Class

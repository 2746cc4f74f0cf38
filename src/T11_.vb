''' <summary>
''' Supplies database access, loose type conversion, AES string encryption and logging. The
''' constructor reads ConnectionString and AccessFile from the ini file once. NewConnection uses
''' them to build an OleDb Access connection or a SqlClient one, and OpenRecordSet, Exec_S and the
''' lookup helpers open and dispose one per call. OpenRecordSet_ and Excute_SQL always use SqlClient
''' and hand their connection back through ByRef.
''' </summary>
Public Class T11_
    Private Key As String
    Private IsAccess As Boolean
    Private AccessPassword As String
    Private IniPath As String
    Private ConnectionString As String = ""
    Private AccessFile As String = ""

    ''' <summary>
    ''' Splits each line at its first '=' and matches names case-insensitively, so 'connectionstring
    ''' = Server=A;Database=B' yields 'Server=A;Database=B'; a later duplicate wins, and a missing
    ''' ini file throws here.
    ''' </summary>
    Public Sub New(ByVal key_ As String, ByVal IsAcess_ As Boolean, ByVal AccessPassword_ As String, ByVal IniPath_ As String, ByVal Unused As Boolean)
        Dim Line, Name As String
        Dim I As Integer
        Key = key_
        IsAccess = IsAcess_
        AccessPassword = AccessPassword_
        IniPath = IniPath_
        For Each Line In System.IO.File.ReadAllLines(IniPath)
            I = Line.IndexOf("=")
            If I > 0 Then
                Name = Line.Substring(0, I).Trim.ToUpper
                If Name = "ConnectionString".ToUpper Then ConnectionString = Line.Substring(I + 1).Trim
                If Name = "AccessFile".ToUpper Then AccessFile = Line.Substring(I + 1).Trim
            End If
        Next
    End Sub

    Private Function NewConnection() As DbConnection
        Dim cn As DbConnection
        If IsAccess Then
            cn = DbProviderFactories.GetFactory("System.Data.OleDb").CreateConnection
            cn.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessFile & ";Jet OLEDB:Database Password=" & AccessPassword
        Else
            cn = DbProviderFactories.GetFactory("System.Data.SqlClient").CreateConnection
            cn.ConnectionString = ConnectionString
        End If
        Return cn
    End Function

    ''' <summary>
    ''' Any error is logged with the SQL text and turned into Nothing, so callers must test for
    ''' Nothing; the connection closes when Using ends, after Load has read every row.
    ''' </summary>
    Public Function OpenRecordSet(ByVal SQL As String) As DataTable
        Dim Tbl As New DataTable
        Try
            Using cn As DbConnection = NewConnection()
                Dim cmd As DbCommand = cn.CreateCommand
                cmd.CommandText = SQL
                cn.Open()
                Tbl.Load(cmd.ExecuteReader)
            End Using
            Return Tbl
        Catch ex As Exception
            AddToLog(ex.Message & " : " & SQL, 0)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creating the command builder registers it with the adapter, which then generates insert,
    ''' update and delete commands, so adapter.Update can later save the DataSet; Fill opens and
    ''' closes a closed connection itself.
    ''' </summary>
    Public Function OpenRecordSet_(ByVal SQL As String, ByRef adapter As SqlClient.SqlDataAdapter, ByRef cn As SqlClient.SqlConnection, ByVal tblname As String) As DataSet
        Dim DS As New DataSet
        If cn Is Nothing Then cn = New SqlClient.SqlConnection(ConnectionString)
        adapter = New SqlClient.SqlDataAdapter(SQL, cn)
        Dim Builder As New SqlClient.SqlCommandBuilder(adapter)
        adapter.Fill(DS, tblname)
        Return DS
    End Function

    Public Sub Excute_SQL(ByRef cn As SqlClient.SqlConnection, ByVal SQL As String)
        If cn Is Nothing Then cn = New SqlClient.SqlConnection(ConnectionString)
        Dim WasOpen As Boolean = (cn.State = ConnectionState.Open)
        If Not WasOpen Then cn.Open()
        Try
            Dim cmd As New SqlClient.SqlCommand(SQL, cn)
            cmd.ExecuteNonQuery()
        Finally
            If Not WasOpen Then cn.Close()
        End Try
    End Sub

    Public Sub Exec_S(ByVal SQL As String)
        Using cn As DbConnection = NewConnection()
            Dim cmd As DbCommand = cn.CreateCommand
            cmd.CommandText = SQL
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Criteria is pasted in as SQL text, so literals must already be quoted, for example with
    ''' QuotedStr; the result is the first column of the first row, or Nothing when there is no row
    ''' or the query fails.
    ''' </summary>
    Public Function DLookup(ByVal Table As String, ByVal Field As String, ByVal Criteria As String) As Object
        Dim Tbl As DataTable = OpenRecordSet("Select " & Field & " From " & Table & " Where " & Criteria)
        If Tbl Is Nothing OrElse Tbl.Rows.Count = 0 Then Return Nothing
        Return Tbl.Rows(0)(0)
    End Function

    Public Function DCount(ByVal Table As String, ByVal Criteria As String) As Integer
        Return AsIntegerF(DLookup(Table, "Count(*)", Criteria))
    End Function

    ''' <summary>
    ''' Max over no rows is NULL, which AsIntegerF turns into 0, so an empty table gives 1 and a
    ''' maximum of 41 gives 42; blank criteria become 1=1 because DLookup always appends Where.
    ''' </summary>
    Public Function GetNextID(ByVal Table As String, ByVal Field As String, ByVal Criteria As String) As Integer
        If Criteria.Trim = "" Then Criteria = "1=1"
        Return AsIntegerF(DLookup(Table, "Max(" & Field & ")", Criteria)) + 1
    End Function

    Public Function AsstringF(ByVal pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        Return pValue.ToString
    End Function

    Public Function Asstring(ByVal pValue As Object) As String
        Return AsstringF(pValue)
    End Function

    ''' <summary>
    ''' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4; DBNull, non-numeric text and
    ''' overflow all give 0.
    ''' </summary>
    Public Function AsIntegerF(ByVal pValue As Object) As Integer
        Try
            Return CInt(pValue)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function AsBooleanF(ByVal pValue As Object) As Boolean
        Try
            Return CBool(pValue)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function AscurrencyF(ByVal pValue As Object) As Double
        Try
            Return CDbl(pValue)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function IntToStr(ByVal pValue As Integer) As String
        Return pValue.ToString
    End Function

    ''' <summary>
    ''' Uses the invariant culture, so 12.5 is written as '12.5' even where the machine culture
    ''' would write '12,5', as SQL literals need.
    ''' </summary>
    Public Function CurrToStr(ByVal pValue As Double) As String
        Return pValue.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function QuotedStr(ByVal S As String) As String
        Return "'" & Replace(S, "'", "''") & "'"
    End Function

    Public Function IIf(ByVal Condition As Boolean, ByVal TruePart As Object, ByVal FalsePart As Object) As Object
        If Condition Then Return TruePart
        Return FalsePart
    End Function

    ''' <summary>
    ''' Cuts the first token off S in place: with S = '1,1,0' and ',' it returns '1' and leaves
    ''' '1,0'; the last call returns '0' and leaves S empty.
    ''' </summary>
    Public Function GetToken(ByRef S As String, ByVal Separator As String) As String
        Dim Token As String
        Dim I As Integer = AsstringF(S).IndexOf(Separator)
        If I < 0 Then
            Token = AsstringF(S)
            S = ""
        Else
            Token = S.Substring(0, I)
            S = S.Substring(I + Separator.Length)
        End If
        Return Token
    End Function

    ''' <summary>
    ''' The key is the SHA-256 of Key (32 bytes, AES-256) and the IV is its MD5 (16 bytes, one
    ''' block), so the same text under the same Key always encrypts to the same Base64.
    ''' </summary>
    Private Function NewCipher() As SymmetricAlgorithm
        Dim Cipher As SymmetricAlgorithm = Aes.Create()
        Cipher.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(Key))
        Cipher.IV = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(Key))
        Return Cipher
    End Function

    Public Function EncryptStr(ByVal S As String) As String
        If AsstringF(S) = "" Then Return ""
        Dim Data As Byte() = Encoding.UTF8.GetBytes(S)
        Using Cipher As SymmetricAlgorithm = NewCipher()
            Return Convert.ToBase64String(Cipher.CreateEncryptor.TransformFinalBlock(Data, 0, Data.Length))
        End Using
    End Function

    ''' <summary>
    ''' Decoding is strict UTF-8, and any failure, such as text that is not Base64 or has a bad
    ''' length or padding, returns the input unchanged, so unencrypted values pass through.
    ''' </summary>
    Public Function DecryptStr(ByVal S As String) As String
        If AsstringF(S) = "" Then Return ""
        Try
            Dim Data As Byte() = Convert.FromBase64String(S)
            Using Cipher As SymmetricAlgorithm = NewCipher()
                Return New UTF8Encoding(False, True).GetString(Cipher.CreateDecryptor.TransformFinalBlock(Data, 0, Data.Length))
            End Using
        Catch ex As Exception
            Return S
        End Try
    End Function

    ''' <summary>
    ''' The log sits beside the ini file with a .log extension, so rent.ini gives rent.log; write
    ''' failures are ignored.
    ''' </summary>
    Public Sub AddToLog(ByVal Message As String, ByVal Level As Integer)
        Try
            System.IO.File.AppendAllText(System.IO.Path.ChangeExtension(IniPath, ".log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & Level & "] " & Message & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    Public Function IsArabic(ByVal pValue As Object) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(AsstringF(pValue), "[\u0600-\u06FF]")
    End Function
End Class

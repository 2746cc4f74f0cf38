''' <summary>
''' Shares one throwaway SQL Server instance, set up on first use, among all tests, plus helpers for
''' raw SQL and for encryption with the same Key.
''' </summary>
Public Module TestDb
    Public Const Key As String = "TestKey"
    Private Ini As String

    Public Function IniPath() As String
        ' The lock makes parallel tests create the database and ini only once.
        SyncLock GetType(TestDb)
            If Ini Is Nothing Then
                Dim Dir As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
                Directory.CreateDirectory(Dir)
                Dim Port As Integer = SqlServer.SqlServer.Start(0, Path.Combine(Dir, "test.db"), New String() {Path.Combine(Path.GetDirectoryName(GetType(TestDb).Assembly.Location), "Schema.sql")})
                Ini = Path.Combine(Dir, "Security.ini")
                File.WriteAllText(Ini, "ConnectionString=Data Source=127.0.0.1," & Port & ";Initial Catalog=Rent;User ID=sa;Password=sa" & vbCrLf)
            End If
            Return Ini
        End SyncLock
    End Function

    Public Sub Exec(ByVal Sql As String, ByVal ParamArray Values() As Object)
        Using cn As New SqlClient.SqlConnection(File.ReadAllLines(IniPath)(0).Substring("ConnectionString=".Length))
            Dim cmd As New SqlClient.SqlCommand(Sql, cn)
            For I As Integer = 0 To Values.Length - 1
                ' Values bind by position: the first is @p0, the second @p1.
                cmd.Parameters.AddWithValue("@p" & I, Values(I))
            Next
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Enc(ByVal S As String) As String
        Return New T11_(Key, False, "", IniPath, False).EncryptStr(S)
    End Function
End Module

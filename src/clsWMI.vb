''' <summary>
''' Reads hardware identifiers through WMI. Each public getter queries one class and property
''' through GetWMIValue, which returns the first non-null value, trimmed, or an empty string when
''' there is none or the query throws.
''' </summary>
Public Class clsWMI
    Private Function GetWMIValue(ByVal ClassName As String, ByVal PropertyName As String) As String
        Try
            Dim Searcher As New ManagementObjectSearcher("SELECT " & PropertyName & " FROM " & ClassName)
            For Each Obj As ManagementObject In Searcher.Get()
                ' Later instances are ignored, so with several disks only the first one listed
                ' supplies a caption.
                If Obj(PropertyName) IsNot Nothing Then Return Obj(PropertyName).ToString.Trim
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Public Function GetWin32_bios() As String
        Return GetWMIValue("Win32_BIOS", "SerialNumber")
    End Function

    Public Function GetWin32_Processor() As String
        Return GetWMIValue("Win32_Processor", "ProcessorId")
    End Function

    Public Function GetFromHDDCaption() As String
        Return GetWMIValue("Win32_DiskDrive", "Caption")
    End Function

    Public Function GetMoherboardSerial() As String
        Return GetWMIValue("Win32_BaseBoard", "SerialNumber")
    End Function
End Class

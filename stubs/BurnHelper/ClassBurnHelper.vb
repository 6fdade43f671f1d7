' Stand-in for the BurnHelper library and BurnHelper.exe (IMAPI2 burner). Its optical drives are
' the folders drives/<L>/ of the devices folder that TELLARO_DEVICES names (see
' shared stand-ins contract): a writer id is the drive's position among all drives in letter order.
Public Class ClassBurnHelper

    Private Shared Function Drives() As String()
        Dim folder As String = Path.Combine(Environment.GetEnvironmentVariable("TELLARO_DEVICES"), "drives")
        If Not Directory.Exists(folder) Then Return New String() {}
        Dim found As String() = Directory.GetDirectories(folder)
        Array.Sort(found, StringComparer.Ordinal)
        Return found
    End Function

    Friend Shared Function DiscPath(ByVal id As Integer) As String
        Return Path.Combine(Drives()(id), "disc")
    End Function

    Public Function GetWritableDVDCountAndMapping(ByVal map As Integer()) As Integer
        Dim all As String() = Drives()
        Dim count As Integer = 0
        For id As Integer = 0 To all.Length - 1
            If Not File.Exists(Path.Combine(all(id), "readonly")) AndAlso count < map.Length Then
                map(count) = id
                count += 1
            End If
        Next
        Return count
    End Function

    Public Function GetDrvLetter(ByVal id As Integer) As String
        Return Path.GetFileName(Drives()(id)) + ":"
    End Function

    Public Function GetDVDDriveInfo(ByVal id As Integer) As String
        Return GetDrvLetter(id) + " DVD writer " + id.ToString
    End Function

    ''' <summary>1 blank disc, 0 no disc, -1 written disc.</summary>
    Public Function IsMediaWritable(ByVal id As Integer) As Integer
        Dim disc As New FileInfo(DiscPath(id))
        If Not disc.Exists Then Return 0
        Return If(disc.Length = 0, 1, -1)
    End Function
End Class

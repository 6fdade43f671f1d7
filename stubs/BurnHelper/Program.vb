' Stand-in for BurnHelper.exe: `BurnHelper.exe ID "ISO" CLASSNAME` writes the ISO onto the blank
' disc of writer ID. It posts no window messages (Mono has none between processes).
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim id As Integer = CInt(args(0))
        If New ClassBurnHelper().IsMediaWritable(id) <> 1 Then Return 1
        File.Copy(args(1).Replace("\", "/"), ClassBurnHelper.DiscPath(id), True)
        Return 0
    End Function
End Module

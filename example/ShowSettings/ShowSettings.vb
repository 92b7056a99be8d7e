' The library's example: loads one instance's settings and prints them, then ErrMsg.
Module ShowSettings
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: ShowSettings ""<connection string>"" <index> [init]")
            Return 1
        End If
        Dim ErrMsg As String = ""
        Dim Settings As New clsSettings(args(0), CInt(args(1)), InitMissingValuesInDB:=args.Length > 2 AndAlso args(2) = "init", ErrMsg:=ErrMsg)
        Console.WriteLine(Settings.GetConfigDetails(True))
        If Len(ErrMsg) > 0 Then Console.WriteLine(ErrMsg)
        Return 0
    End Function
End Module

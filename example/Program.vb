' Checks the licence as a program does at start: Example.exe progNo size bCode
Module Program
    Sub Main(ByVal args As String())
        Dim check As New CheckHasp.CheckHasp()
        Console.WriteLine(check.CheckHasp(CInt(args(0)), CInt(args(1)), args(2)).ToString())
        Console.WriteLine(check.HaspLogout())
    End Sub
End Module

' Does the part of the email service that creates clsSettings:
' dotnet run --project example -- "CONNECTION STRING" ICTCINDEX [init]
Module Program
    Sub Main(ByVal args As String())
        Dim ErrMsg As String = ""
        Dim Settings As New EmailSettings.clsSettings(args(0), CInt(args(1)), , args.Length > 2 AndAlso args(2) = "init", ErrMsg)
        If ErrMsg <> "" Then Console.WriteLine(ErrMsg)
        Console.WriteLine(Settings.GetConfigDetails(True))
    End Sub
End Module

''' <summary>
''' Does the part of the web service that hosts SyrevanUtils: calls the function named by the
''' first argument with the other arguments and writes its JSON reply to standard output.
''' Example: BelroToExample.exe RequestData admin admin 127.0.0.1
''' </summary>
Module Program

    Sub Main(args As String())
        Dim objReply As IO.MemoryStream = CallByName(New BelroTo.SyrevanUtils(), args(0), CallType.Method, args.Skip(1).ToArray())
        Console.WriteLine(Text.Encoding.UTF8.GetString(objReply.ToArray()))
    End Sub

End Module

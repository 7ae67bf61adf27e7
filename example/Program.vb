' Writes the expiration date given as the argument, if any, then prints what ReadExpDate returns.
Module Program

    Sub Main(ByVal args As String())
        Dim handlerInterface As IWallBracerBinaryFile = New WBBinaryFileHandler
        If args.Length > 0 Then handlerInterface.WriteExpDateBinaryFile(CDate(args(0)))
        Console.WriteLine(handlerInterface.ReadExpDate().ToString("yyyy-MM-dd"))
    End Sub

End Module

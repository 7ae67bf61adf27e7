Option Strict On

Imports NUnit.Framework

<TestFixture()> _
Public Class Test_WBBinaryFileHandler_UT

    <Test()> _
    Public Sub TestWriteReadFile()
        Dim handlerInterface As IWallBracerBinaryFile = New Wallbracerbinaryfilehandler.WBBinaryFileHandler
        Dim expDate As Date = New Date(2008, 1, 16)
        handlerInterface.WriteExpDateBinaryFile(ExpirationDate:=expDate)
        Dim result As Date = handlerInterface.ReadExpDate()

        Assert.AreEqual(New Date(2008, 1, 16), result)
    End Sub

End Class

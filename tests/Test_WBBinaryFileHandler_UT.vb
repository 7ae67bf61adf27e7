Option Strict On

Imports NUnit.Framework

<TestFixture()> _
Public Class Test_WBBinaryFileHandler_UT

    ''' <summary>
    ''' Round trip through the interface. It writes the real data file, so it needs write access to
    ''' the data folder and overwrites any stored date.
    ''' </summary>
    <Test()> _
    Public Sub TestWriteReadFile()
        Dim handlerInterface As IWallBracerBinaryFile = New WBBinaryFileHandler
        Dim expDate As Date = New Date(2008, 1, 16)
        handlerInterface.WriteExpDateBinaryFile(ExpirationDate:=expDate)
        Dim result As Date = handlerInterface.ReadExpDate()

        Assert.AreEqual(New Date(2008, 1, 16), result)
    End Sub

    <Test()> _
    Public Sub TestReadWithoutDataFile()
        Dim handler As New WBBinaryFileHandler
        ' File.Delete does not throw when the file is absent; removing it sends ReadExpDate down
        ' the missing-file branch to the 1970-01-01 sentinel.
        IO.File.Delete(IO.Path.Combine(handler.GetDataDirectoryName(), handler.GetDataFileName()))

        Assert.AreEqual(New Date(1970, 1, 1), handler.ReadExpDate())
    End Sub

    <Test()> _
    Public Sub TestReadDamagedDataFile()
        Dim handler As New WBBinaryFileHandler
        Using output As New IO.BinaryWriter(IO.File.Open(IO.Path.Combine(handler.GetDataDirectoryName(), handler.GetDataFileName()), IO.FileMode.Create))
            output.Write("not an encrypted date")
        End Using

        ' The content has a valid length prefix but fails decryption or parsing; the swallowed
        ' error leaves the default Date, New Date().
        Assert.AreEqual(New Date(), handler.ReadExpDate())
    End Sub

End Class

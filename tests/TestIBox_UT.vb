Option Strict On

Imports NUnit.Framework

<TestFixture()> _
Public Class TestIBox_UT

    ''' <summary>
    ''' Ignored because the expected value is a placeholder, not the real IV; enabling it as written
    ''' would fail.
    ''' </summary>
    <Test()> _
    <Ignore("Asserts a placeholder; the real IV is hidden in the code and is not to be written here")> _
    Public Sub TestIV()
        Dim iv As New IBox
        Dim result As String = iv.ProductDescription
        Assert.AreEqual("YOUR_ENCRYPTION_IV", result)
    End Sub

End Class

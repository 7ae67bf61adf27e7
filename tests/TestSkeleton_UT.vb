Option Strict On

Imports NUnit.Framework

<TestFixture()> _
Public Class TestSkeleton_UT

    ''' <summary>
    ''' Ignored because the expected value is a placeholder, not the real key; enabling it as
    ''' written would fail.
    ''' </summary>
    <Test()> _
    <Ignore("Asserts a placeholder; the real key is hidden in the code and is not to be written here")> _
    Public Sub TestKey()
        Dim key As New Skeleton
        Dim result As String = key.ProductDescription
        Assert.AreEqual("YOUR_ENCRYPTION_KEY", result)
    End Sub

End Class

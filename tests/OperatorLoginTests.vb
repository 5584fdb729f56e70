''' <summary>
''' Checks OperatorLogin's local limits on an AClas that is never connected: ids 0 and 21 fall
''' outside 1 to 20 and give code 200, and a five-character password gives 201.
''' </summary>
Public Class OperatorLoginTests

    Private ReadOnly mAClas As New AClas("/dev/null", 9600, Parity.None, 8, StopBits.One)

    <Fact>
    Public Sub OperatorIdOutsideOneToTwentyGives200()
        Assert.Contains("200", Assert.Throws(Of AClasException)(Sub() mAClas.OperatorLogin(0, "1")).Message)
        Assert.Contains("200", Assert.Throws(Of AClasException)(Sub() mAClas.OperatorLogin(21, "1")).Message)
    End Sub

    <Fact>
    Public Sub PasswordOfFiveCharactersGives201()
        Assert.Contains("201", Assert.Throws(Of AClasException)(Sub() mAClas.OperatorLogin(1, "12345")).Message)
    End Sub

End Class

<TestFixture>
Public Class m6VariablesTests
    <Test>
    Public Sub ShowsNameAndValue()
        Assert.That(New m6Variables("X", "1").ToString(), [Is].EqualTo("X : 1"))
        Assert.That(New m6Variables("X", Nothing, "h").ToString(), [Is].EqualTo("X : "))
    End Sub
End Class

''' <summary>
''' Checks that DataItem splits a caret-separated string by position and gives empty strings, not
''' Nothing, for the fields the string lacks.
''' </summary>
<TestFixture>
Public Class DataItemTests
    <Test>
    Public Sub SplitsCaretFieldsInDocumentedOrder()
        ' The string has sixteen fields: five texts, the image, seven colours, the tooltip and
        ' Vars, so t5 lands in B3Text and c7 in B3Color, and no assert reads the trailing extra.
        Dim d As New DataItem("t1^t2^t3^t4^t5^img^c1^c2^c3^c4^c5^c6^c7^tip^vars^extra")
        Assert.That(d.A1Text, [Is].EqualTo("t1"))
        Assert.That(d.A2Text, [Is].EqualTo("t2"))
        Assert.That(d.B3Text, [Is].EqualTo("t5"))
        Assert.That(d.A1Image, [Is].EqualTo("img"))
        Assert.That(d.A1ColorLetra, [Is].EqualTo("c1"))
        Assert.That(d.B3Color, [Is].EqualTo("c7"))
        Assert.That(d.ToolTip, [Is].EqualTo("tip"))
        Assert.That(d.Vars, [Is].EqualTo("vars"))
    End Sub

    <Test>
    Public Sub FewerFieldsLeaveTheRestEmpty()
        Dim d As New DataItem("a^b")
        Assert.That(d.A1Text, [Is].EqualTo("a"))
        Assert.That(d.A2Text, [Is].EqualTo("b"))
        Assert.That(d.B1Text, [Is].EqualTo(""))
        Assert.That(d.Vars, [Is].EqualTo(""))
        Assert.That(New DataItem(Nothing).A1Text, [Is].EqualTo(""))
    End Sub
End Class

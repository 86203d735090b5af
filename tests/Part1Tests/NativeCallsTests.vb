Public Class NativeCallsTests
    Inherits TestGame

    <Fact>
    Public Sub StringToVector3_ReadsBackAVectorsText()
        Dim v As New Vector3(1.5F, -2, 3)
        Assert.Equal(v, SomeNativeCalls.StringToVector3(v.ToString(), Vector3.Zero))
    End Sub
End Class

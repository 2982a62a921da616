Public Class FunctionTests
    <Fact>
    Sub ChineseCharacterCheckFindsAHanCharacter()
        Assert.True(UserCode.AXIvpKdPAytX8CHIO(New Object() {"abc中"}))
        Assert.False(UserCode.AXIvpKdPAytX8CHIO(New Object() {"abc"}))
    End Sub
End Class

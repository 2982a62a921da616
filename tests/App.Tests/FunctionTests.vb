''' <summary>
''' Runs the project function 检查是否有中文字符函数 on strings with and without a Han character.
''' </summary>
Public Class FunctionTests
    <Fact>
    Sub ChineseCharacterCheckFindsAHanCharacter()
        TestProject.Open()
        Assert.True(Functions.Execute("检查是否有中文字符函数", "abc中"))
        Assert.False(Functions.Execute("检查是否有中文字符函数", "abc"))
    End Sub
End Class

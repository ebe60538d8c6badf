''' <summary>
''' Checks that GetMessage puts the "ECR Error: [code]" prefix before text in the requested
''' language, and that DaisyException fills ErrCode and Message from either a code or plain text.
''' </summary>
Public Class UtilitiesTests

    <Fact>
    Public Sub GetMessageGivesTheTextInTheLanguageAskedForBehindThePrefix()
        Assert.Equal("ECR Error: [1] This operation will lead to overflow", GetMessage(1, ErrMessageLanguage.English))
        ' Without a language argument the text is Georgian. Unknown codes such as 2 and -1 give
        ' "Unknown Error".
        Assert.Equal("ECR Error: [1] ეს ოპერაცია გამოიწვევს გადავსებას", GetMessage(1))
        Assert.Equal("ECR Error: [2] Unknown Error", GetMessage(2, ErrMessageLanguage.English))
        Assert.Equal("ECR Error: [-1] Unknown Error", GetMessage(-1))
    End Sub

    <Fact>
    Public Sub DaisyExceptionCarriesTheDeviceCodeOrMinusOne()
        Dim fromCode As New DaisyException(21)
        Assert.Equal(21, fromCode.ErrCode)
        Assert.Equal(GetMessage(21), fromCode.Message)
        Dim fromText As New DaisyException("no port")
        Assert.Equal(-1, fromText.ErrCode)
        Assert.Equal("no port", fromText.Message)
    End Sub

End Class

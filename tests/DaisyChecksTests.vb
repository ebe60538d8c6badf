''' <summary>
''' Daisy's checks that fire before any port is touched; no device is needed.
''' </summary>
Public Class DaisyChecksTests

    ''' <summary>
    ''' Operators 0 and 21 fall outside the accepted range and give code 200, while a password
    ''' padded with spaces gives 201. SetOperatorName fails the same operator check, so no device is
    ''' needed for any of these.
    ''' </summary>
    <Fact>
    Public Sub OperatorLoginAndSetOperatorNameRejectBadOperatorsAndPasswords()
        Dim daisy As New Daisy()
        Assert.Equal(200, Assert.Throws(Of DaisyException)(Sub() daisy.OperatorLogin(0, "1")).ErrCode)
        Assert.Equal(200, Assert.Throws(Of DaisyException)(Sub() daisy.OperatorLogin(21, "1")).ErrCode)
        Assert.Equal(201, Assert.Throws(Of DaisyException)(Sub() daisy.OperatorLogin(1, " 1234567 ")).ErrCode)
        Assert.Equal(200, Assert.Throws(Of DaisyException)(Sub() daisy.SetOperatorName(21, "1", "Anna")).ErrCode)
    End Sub

    <Fact>
    Public Sub ConnectWithoutInitThrowsDaisyException()
        ' A Daisy made with the parameterless constructor has no port to open, so Connect must
        ' fail with DaisyException.
        Assert.Throws(Of DaisyException)(Sub() Call New Daisy().Connect())
    End Sub

    <Fact>
    Public Sub ThePasswordCheckHasItsOwnMessage()
        Assert.Equal("ECR Error: [201] Operator password must not be repeated, and must be between 0 and 99999999",
                     Assert.Throws(Of DaisyException)(Sub() Call New Daisy().OperatorLogin(1, "1234567")).Message)
    End Sub

End Class

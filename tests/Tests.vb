' Tests of the library's jobs, each run through GoldAPI2 as a caller runs it.
Public Class Tests
    <Fact>
    Public Sub NoGrammarCannotCreateParser()
        GoldAPI2.Reset()
        Assert.Equal({"Could not create parser"}, GoldAPI2.ParseContent("x").ToArray)
    End Sub
End Class

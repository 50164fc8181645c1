Imports Xunit
Imports seldenix.common

' The field codec, the SQL quoting and SFormat, through the project's own utils.
Public Class CodecTests
    <Fact>
    Public Sub FieldCodecRoundTripsAndIsWhatLoginCompares()
        ' Encoding must change the text, decode back exactly, give the same result on each call
        ' and differ when only a letter's case differs.
        Dim sEncoded As String = utils.DordatraEncode("pass word")
        Assert.NotEqual("pass word", sEncoded)
        Assert.Equal("pass word", utils.DordatraDecode(sEncoded))
        Assert.Equal(sEncoded, utils.DordatraEncode("pass word"))
        Assert.NotEqual(sEncoded, utils.DordatraEncode("pass Word"))
    End Sub

    <Fact>
    Public Sub SqlQuotingDoublesQuotes()
        Assert.Equal("'O''Hara'", utils.SqlEncode("O'Hara"))
    End Sub

    <Fact>
    Public Sub SFormatFillsEachMarkerInTurn()
        ' %% gives one percent sign, and each %s takes the next argument, whether the arguments
        ' are passed one by one or as a single object array.
        Assert.Equal("a is 50% of b", utils.SFormat("%s is 50%% of %s", "a", "b"))
        Assert.Equal("1 of 2 of 3", utils.SFormat("%s of %s of %s", 1, 2, 3))
        Assert.Equal("x-y", utils.SFormat("%s-%s", New Object() {"x", "y"}))
    End Sub
End Class

Public Class ToolProfileCodecTests

    <Fact>
    Public Sub HeaderTokenRoundTripsThroughDecode()
        ' A 45-degree cone up to radius 3 at height 6, then a straight shank to 12.
        Dim token = ToolProfileCodec.EncodeHeaderToken("0:0;3:6;3:12")
        Assert.Equal("06BHQWZZZZZZM12", token)

        Dim radii As Double() = Nothing
        Dim cutLength As Double
        Assert.True(ToolProfileCodec.TryDecodeHeaderToken(token, 3.0, radii, cutLength))
        Assert.Equal(12.0, cutLength)
        Assert.Equal(12, radii.Length)
        Assert.Equal(0.0, radii(0))
        Assert.Equal(3.0, radii(11), 6)
    End Sub

End Class

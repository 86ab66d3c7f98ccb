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
        Assert.Equal(3.0 * 6 / 31, radii(1), 9)
        Assert.Equal(3.0, radii(11), 9)
    End Sub

    <Fact>
    Public Sub ProfilePointsParseAndFormat()
        ' Negative radii are mirrored; entries that are not "r:y" numbers are dropped.
        Dim pts = ToolProfileCodec.ParseProfilePoints(" 0:0 ;-2.5:5;bad;1:2:3;3:x;4:10.125")
        Assert.Equal({New PointF(0, 0), New PointF(2.5F, 5), New PointF(4, 10.125F)}, pts)
        Assert.Equal("0:0;2.5:5;4:10.125", ToolProfileCodec.FormatProfilePoints(pts))

        Assert.Empty(ToolProfileCodec.ParseProfilePoints("   "))
        Assert.Equal("", ToolProfileCodec.FormatProfilePoints(Nothing))
    End Sub

    <Fact>
    Public Sub EnvelopeIsMonotonicFromTheLowestPoint()
        ' Heights start at the lowest point; a narrower point higher up keeps the wider radius;
        ' heights within 0.0001 merge.
        Dim env = ToolProfileCodec.ComputeEnvelope(New List(Of PointF) From {
            New PointF(3, 12), New PointF(0, 2), New PointF(-2, 6), New PointF(1, 7.99999F), New PointF(2.5F, 8)})
        Assert.Equal({New PointF(0, 0), New PointF(2, 4), New PointF(2.5F, 6), New PointF(3, 10)}, env)

        ' Fewer than two points, no height or no radius give an empty envelope.
        Assert.Empty(ToolProfileCodec.ComputeEnvelope(New List(Of PointF) From {New PointF(1, 1)}))
        Assert.Empty(ToolProfileCodec.ComputeEnvelope(New List(Of PointF) From {New PointF(1, 4), New PointF(2, 4)}))
        Assert.Empty(ToolProfileCodec.ComputeEnvelope(New List(Of PointF) From {New PointF(0, 0), New PointF(0, 4)}))
        Assert.Equal("", ToolProfileCodec.EncodeHeaderToken("2:0;2:0"))
    End Sub

    <Fact>
    Public Sub DecodingRejectsBadTokensAndKeepsRadiiRising()
        ' Lower case is accepted and a dip is raised to the radius before it.
        Assert.Equal({2.0 * 16 / 31, 2.0, 2.0, 2.0}, ToolProfileCodec.DecodeToken("gz0z", 2.0))
        Assert.Null(ToolProfileCodec.DecodeToken("0Z0", 2.0))
        Assert.Null(ToolProfileCodec.DecodeToken("0ZIZ", 2.0))
        Assert.Null(ToolProfileCodec.DecodeToken("0Z0Z", 0))

        Dim radii As Double() = Nothing
        Dim cutLength As Double
        For Each bad In {"", "0Z0Z", "0ZM5", "0Z0ZMx", "0Z0ZM0", "0Z0UM5"}
            Assert.False(ToolProfileCodec.TryDecodeHeaderToken(bad, 2.0, radii, cutLength), bad)
            Assert.Null(radii)
        Next
        Assert.False(ToolProfileCodec.TryDecodeHeaderToken("0Z0ZM5", 0, radii, cutLength))
    End Sub

    <Fact>
    Public Sub InverseTableGivesTheHeadPositionOfEachRadius()
        ' Radii 0, 1, 2 over 2 mm rise linearly, so each bin centre maps straight back.
        Assert.Equal({0.25, 0.75, 1.25, 1.75}, ToolProfileCodec.BuildInverseTable({0.0, 1.0, 2.0}, 2.0, 4))
        ' Radii below a wide tip are all reached at the tip.
        Assert.Equal({0.0, 0.0, 1.25, 1.75}, ToolProfileCodec.BuildInverseTable({1.0, 1.0, 2.0}, 2.0, 4))

        Assert.Null(ToolProfileCodec.BuildInverseTable({1.0}, 2.0))
        Assert.Null(ToolProfileCodec.BuildInverseTable({0.0, 1.0}, 0))
        Assert.Null(ToolProfileCodec.BuildInverseTable({0.0, 0.0}, 2.0))
    End Sub

End Class

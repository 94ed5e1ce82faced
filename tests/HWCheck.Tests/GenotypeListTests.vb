Imports Xunit

Public Class GenotypeListTests

    Private Shared Function Read(ByVal text As String) As CGenotypeList
        Dim data As New CGenotypeList
        data.ReadGenotypeList(text)
        Return data
    End Function

    <Fact>
    Public Sub Reading_SplitsLines_AndDropsMissingAlleles()
        ' Only the first four lines count: tab-separated, space-separated, four digits read as two
        ' alleles, and six digits with leading zeros. "12145" and every line holding a zero or "?"
        ' allele are dropped.
        Dim data = Read(String.Join(vbCrLf, "12" & vbTab & "14", "12 12", "1416", "012016", "12145",
                                    "0 12", "12 00", "000 14", "? 12"))
        Assert.Equal(4, data.NGenotypes)
        ' Allele indexes follow this order, so 0 is "12", 1 is "14" and 2 is "16".
        Assert.Equal(New String() {"12", "14", "16"}, data.AlleleIDs)
        Assert.Equal(1, data.NObs(0, 1))
        Assert.Equal(1, data.NObs(0, 0))
        Assert.Equal(1, data.NObs(1, 2))
        Assert.Equal(1, data.NObs(0, 2))

        ' Lines ending in a bare line feed must read exactly like lines ending in CR LF.
        Dim crlf = Read(FormTests.List), lf = Read(FormTests.List.Replace(vbCrLf, vbLf))
        Assert.Equal(8, lf.NGenotypes)
        Assert.Equal(crlf.AlleleIDs, lf.AlleleIDs)
        For i = 0 To 2
            For j = i To 2
                Assert.Equal(crlf.NObs(i, j), lf.NObs(i, j))
            Next
        Next
    End Sub

    <Fact>
    Public Sub ExactDistributions_AddUpToOne_AndTailsMeet()
        Dim data = Read(FormTests.List)
        Dim homos, heteros, mean As Double
        ' Allele 12 has 7 copies, so 0 to 3 homozygotes are possible; 12/14 heterozygotes range
        ' from 0 to 5, the smaller copy count. Each exact distribution must sum to 1, and the mean
        ' homozygote count must equal NexpLevene.
        For n = 0 To 3
            homos += data.PNHomos(n, 0)
            mean += n * data.PNHomos(n, 0)
        Next
        For n = 0 To 5
            heteros += data.PNHeteros(n, 0, 1)
        Next
        Assert.Equal(1.0, homos, 6)
        Assert.Equal(1.0, heteros, 6)
        Assert.Equal(mean, data.NexpLevene(0, 0), 6)
        ' For a count k, the upper tail from k and the lower tail up to k−1 must cover the whole
        ' distribution exactly once.
        Assert.Equal(1.0, data.PNObsHomosOrMore(0, 2) + data.PNObsHomosOrLess(0, 1), 6)
        Assert.Equal(1.0, data.PNObsHeterosOrMore(0, 1, 2) + data.PNObsHeterosOrLess(0, 1, 1), 6)
    End Sub

    <Fact>
    Public Sub PublicCalls_OnAListWorkedByHand()
        ' 12: 3 copies, 14: 2, 16: 3 among 4 genotypes.
        Dim data = Read("12 12" & vbCrLf & "12 14" & vbCrLf & "14 16" & vbCrLf & "16 16")
        ' With frequencies 3/8 and 2/8, a homozygote gets (3/8)² = 0.140625 and a heterozygote
        ' gets 2·(3/8)·(2/8) = 0.1875.
        Assert.Equal(0.140625, data.HWProbability(0, 0), 9)
        Assert.Equal(0.1875, data.HWProbability(0, 1), 9)
        Assert.Equal(16 / 3, CDbl(data.UStat(New Integer() {0, 0, 0, 1, 2, 2, -1, -1})), 9)

        ' Each simulated p-value must lie within 0.02 of the exact tail for the observed count of
        ' 1.
        Dim p(,) As Double = data.PValueGenotypes_Simulation()
        Assert.Equal(data.PNObsHomosOrMore(0, 1), p(0, 0), 0.02)
        Assert.Equal(data.PNObsHeterosOrLess(0, 1, 1), p(0, 1), 0.02)
        Assert.Equal(data.PNObsHeterosOrLess(1, 2, 1), p(1, 2), 0.02)

        ' Each order of three values comes out of one shuffle about a sixth of the time.
        Dim orders As New Dictionary(Of String, Integer)
        ' Among 60000 shuffles, each of the six orders should appear about 10000 times; the 0.01
        ' tolerance allows 9400 to 10600.
        For n = 1 To 60000
            Dim values = New Integer() {0, 1, 2}
            RandomizeArray(values)
            Dim order = String.Join("", values)
            orders(order) = If(orders.ContainsKey(order), orders(order), 0) + 1
        Next
        Assert.Equal(6, orders.Count)
        For Each count In orders.Values
            Assert.Equal(1 / 6, count / 60000, 0.01)
        Next
    End Sub

End Class

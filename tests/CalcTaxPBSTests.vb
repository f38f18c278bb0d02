' Job 5: one PBS tax tier appended to the caller's array, with no session and no database.
Public Class CalcTaxPBSTests

    Private Shared Function Run(amount As Double, flag As String, pctA As Double, pctB As Double, overA As Double, overB As Double) As String(,)
        Dim arr(3, 0) As String
        arr(0, 0) = "0"
        CalcTaxPBS(amount, flag, pctA, pctB, overA, overB, "ACCT", arr)
        Return arr
    End Function

    <Fact>
    Public Sub FlagN_TaxesTheAmountAboveTheAThreshold()
        Dim arr = Run(150, "N", 6, 9, 100, 0)
        Assert.Equal(1, UBound(arr, 2))
        Assert.Equal(3.0, CDbl(arr(0, 1)))
        Assert.Equal("ACCT", arr(3, 1))
        ' At the threshold nothing is taxed, but the entry is still appended.
        arr = Run(100, "N", 6, 9, 100, 0)
        Assert.Equal(1, UBound(arr, 2))
        Assert.Equal(0.0, CDbl(arr(0, 1)))
    End Sub

    <Fact>
    Public Sub FlagY_UsesTheARateUpToTheBThresholdAndBothAbove()
        Assert.Equal(25.0, CDbl(Run(500, "Y", 5, 3, 0, 1000)(0, 1)))
        Assert.Equal(50.0, CDbl(Run(1000, "Y", 5, 3, 0, 1000)(0, 1)))
        Assert.Equal(65.0, CDbl(Run(1500, "Y", 5, 3, 0, 1000)(0, 1)))
        ' Not above the A threshold, nothing is taxed.
        Assert.Equal(0.0, CDbl(Run(50, "Y", 5, 3, 100, 1000)(0, 1)))
    End Sub

    <Fact>
    Public Sub NegativeAmount_GivesNegativeTax()
        Assert.Equal(-3.0, CDbl(Run(-150, "N", 6, 0, 100, 0)(0, 1)))
        Assert.Equal(-65.0, CDbl(Run(-1500, "Y", 5, 3, 0, 1000)(0, 1)))
    End Sub

    <Fact>
    Public Sub UnknownFlag_AppendsNothing()
        Assert.Equal(0, UBound(Run(150, "X", 6, 3, 0, 100), 2))
    End Sub

End Class

' Jobs 3 and 4: tax amounts on CP and on PBS, and the rules they rest on.
<Collection("StandIn")>
Public Class TaxTests

    ''' <summary>
    ''' Links a tax code to an authority at a sequence number; the CP tests expect one run of
    ''' entries per authority in this sequence order, as STATE before CITY in the first test.
    ''' </summary>
    Private Shared Sub Authority(taxCode As String, seq As Integer, auth As String)
        Insert(Erp, "AR_TAX_COD_AUTH", "TAX_COD", taxCode, "SEQ_NO", seq, "AUTH_COD", auth)
    End Sub

    ' A CP rule with its first tier over 0 at pct; categories, bounds and further tiers as given.
    Private Shared Sub Rule(auth As String, seq As Integer, mode As String, pct As Double, Optional categories As String() = Nothing,
                            Optional minAmt As Object = Nothing, Optional maxAmt As Object = Nothing, Optional taxable As String = "N",
                            Optional over2 As Double = 999999, Optional pct2 As Double = 0, Optional method As String = "A")
        ' Column and value pairs for one rule row: tier 1 starts over 0 at pct, tier 2 starts over
        ' over2 at pct2, and tier 3 is fixed at 999999 and 0; the account is "2300-" plus the
        ' authority, which the account asserts check.
        Dim values As New List(Of Object) From {"AUTH_COD", auth, "RUL_SEQ_NO", seq, "RUL_COD", auth & "-R" & seq, "RUL_APPLY_TO_CATEG_MOD", mode,
            "MIN_UNIT_TXBL_AMT", minAmt, "MAX_UNIT_TXBL_AMT", maxAmt, "TAX_AMT_OVR_1", 0, "TAX_PCT_1", pct, "TAX_AMT_OVR_2", over2, "TAX_PCT_2", pct2,
            "TAX_AMT_OVR_3", 999999, "TAX_PCT_3", 0, "TAX_IS_TXBL", taxable, "TAX_ACCT_NO", "2300-" & auth, "TAX_METH", method}
        ' With no categories array no TAX_CATEG_COD column is written, so those columns stay null,
        ' as the null-categories test needs.
        If categories IsNot Nothing Then
            For i = 0 To categories.Length - 1
                ' Category columns are numbered from 1, so a shorter array such as {"FOOD"} fills
                ' only column 1.
                values.AddRange({"TAX_CATEG_COD_" & (i + 1), categories(i)})
            Next
        End If
        Insert(Erp, "SY_TAX_AUTH_RUL", values.ToArray())
    End Sub

    ''' <summary>
    ''' One empty string for each of six category columns, so they hold empty text rather than null.
    ''' </summary>
    Private Shared ReadOnly NoCategories As String() = {"", "", "", "", "", ""}

    <Fact>
    Public Sub CP_OneEntryPerRuleOfEachAuthority()
        NewRequest("CP")
        Authority("IL", 1, "STATE")
        Authority("IL", 2, "CITY")
        ' With tier 2 over 100 at 1%, the expected 14 for 200 equals (6 + 1)% of the whole 200,
        ' not 12 plus 1% of the 100 above the tier.
        Rule("STATE", 1, "*", 6, NoCategories, 0, 999999, over2:=100, pct2:=1)
        Rule("CITY", 1, "*", 2, NoCategories, 0, 999999)

        Dim entries = CalcTaxAmts(200, "IL", "*")

        Assert.Equal({14.0, 4.0}, Amounts(entries))
        ' Rows 1, 2 and 3 of each entry column hold the authority, the rule code and the account.
        Assert.Equal({"STATE", "STATE-R1", "2300-STATE"}, {entries(1, 0), entries(2, 0), entries(3, 0)})
        Assert.Equal({"CITY", "CITY-R1", "2300-CITY"}, {entries(1, 1), entries(2, 1), entries(3, 1)})
    End Sub

    <Fact>
    Public Sub CP_MethodS_KeepsTheRuleAccount()
        NewRequest("CP")
        ' A company row giving the account layout is present, yet method S still keeps the rule's
        ' own account.
        Insert(Erp, "SY_COMP", "KEY_ID", "1", "MAIN_ACCT_START", 1, "MAIN_ACCT_LEN", 4, "PFT_CTR_START", 5, "PFT_CTR_LEN", 3)
        Authority("X", 1, "A")
        Rule("A", 1, "*", 5, NoCategories, 0, 999999, method:="S")

        Assert.Equal("2300-A", CalcTaxAmts(100, "X", "*")(3, 0))
    End Sub

    <Fact>
    Public Sub CP_RuleModes()
        NewRequest("CP")
        Authority("X", 1, "A")
        ' The four rules cover the modes: C taxes only listed categories, E taxes all but the
        ' listed ones, "*" taxes every category, and "!" gives 0 in every assert here.
        Rule("A", 1, "C", 5, {"FOOD", "", "", "", "", ""}, 0, 999999)
        Rule("A", 2, "E", 7, {"FOOD", "", "", "", "", ""}, 0, 999999)
        Rule("A", 3, "*", 1, NoCategories, 0, 999999)
        Rule("A", 4, "!", 9, NoCategories, 0, 999999)

        Assert.Equal({5.0, 0, 1, 0}, Amounts(CalcTaxAmts(100, "X", "FOOD")))
        Assert.Equal({0, 7.0, 1, 0}, Amounts(CalcTaxAmts(100, "X", "TOOLS")))
        ' An empty category matches neither C nor E, so only the "*" rule's 1 remains.
        Assert.Equal({0, 0, 1.0, 0}, Amounts(CalcTaxAmts(100, "X", "")))
        ' A first rule in mode C gives "*" its first category.
        Assert.Equal({5.0, 0, 1, 0}, Amounts(CalcTaxAmts(100, "X", "*")))
    End Sub

    <Fact>
    Public Sub CP_MinAndMaxAmount()
        NewRequest("CP")
        Authority("X", 1, "A")
        ' The bounds are inclusive and the 10% applies to the whole amount: 50 gives 5 and 150
        ' gives 15, while 40 and 151 give 0.
        Rule("A", 1, "*", 10, NoCategories, 50, 150)

        Assert.Equal({0.0}, Amounts(CalcTaxAmts(40, "X", "*")))
        Assert.Equal({5.0}, Amounts(CalcTaxAmts(50, "X", "*")))
        Assert.Equal({15.0}, Amounts(CalcTaxAmts(150, "X", "*")))
        Assert.Equal({0.0}, Amounts(CalcTaxAmts(151, "X", "*")))
    End Sub

    <Fact>
    Public Sub CP_TaxableTaxRaisesTheBaseOfLaterRules()
        NewRequest("CP")
        Authority("X", 1, "A")
        Authority("X", 2, "B")
        ' The positional "Y" marks this tax as taxable.
        Rule("A", 1, "*", 5, NoCategories, 0, 999999, "Y")
        Rule("B", 1, "*", 10, NoCategories, 0, 999999)

        ' B's 10.5 is 10% of 100 plus A's 5.
        Assert.Equal({5.0, 10.5}, Amounts(CalcTaxAmts(100, "X", "*")))
    End Sub

    <Fact>
    Public Sub CP_NegativeAmountGivesNegativeTax_UnknownCodeOneEntryOfZero()
        NewRequest("CP")
        Authority("IL", 1, "STATE")
        Rule("STATE", 1, "*", 6, NoCategories, 0, 999999, over2:=100, pct2:=1)

        ' The expected -14 is the +200 result with its sign flipped.
        Assert.Equal({-14.0}, Amounts(CalcTaxAmts(-200, "IL", "*")))
        ' An unknown tax code still yields one entry, of 0.
        Assert.Equal({0.0}, Amounts(CalcTaxAmts(200, "NONE", "*")))
    End Sub

    <Fact>
    Public Sub CP_NullCategoriesAndBounds()
        NewRequest("CP")
        Authority("X", 1, "A")
        ' No categories or bounds are given, so all those columns are null, and the expected 6
        ' shows this rule still taxes.
        Rule("A", 1, "*", 6)
        Rule("A", 2, "E", 2, {"FOOD"}, 0, 999999)
        Authority("X", 2, "B")
        ' The null first category leaves FOOD in column 2, where a match still counts, as the 3.0
        ' for FOOD shows.
        Rule("B", 1, "C", 3, {Nothing, "FOOD"}, 0, 999999)

        ' For TOOLS the E rule applies because it excludes only FOOD, and B's C rule gives 0.
        Assert.Equal({6.0, 2.0, 0}, Amounts(CalcTaxAmts(100, "X", "TOOLS")))
        Assert.Equal({6.0, 0, 3.0}, Amounts(CalcTaxAmts(100, "X", "FOOD")))
        ' A first rule in mode C whose first category is null gives "*" no category.
        Assert.Equal({6.0, 2.0, 0}, Amounts(CalcTaxAmts(100, "X", "*")))
    End Sub

    <Fact>
    Public Sub OtherPlatform_ReturnsNothing()
        NewRequest("GP")
        Assert.Null(CalcTaxAmts(100, "X", "*"))
    End Sub

    ' A PBS tax code: (A percent, A threshold, B percent, B threshold, B usage flag) for each tier.
    Private Shared Sub TaxCode(code As String, ParamArray tiers As Object()())
        Dim values As New List(Of Object) From {"COD_TYP", "X", "AR_COD", code}
        For t = 1 To 5
            ' At least five tier arrays are required; fewer would fail on this index.
            Dim tier = tiers(t - 1)
            values.AddRange({"PCT_" & t & "_A", tier(0), "PCT_" & t & "_A_AMT_OVER", tier(1), "PCT_" & t & "_B", tier(2), "PCT_" & t & "_B_AMT_OVER", tier(3)})
            ' Tier 1 has no usage-flag column, so its fifth element is never written.
            If t > 1 Then values.AddRange({"PCT_" & t & "_B_USAGE_FLG", tier(4)})
            ' The account parts give "1t", "-", "2300" and "00", except for tier 3, whose sub part
            ' is null.
            values.AddRange({"TAX_ACCT_" & t & "_PC1", "1" & t, "TAX_ACCT_" & t & "_PC2", "-", "TAX_ACCT_" & t & "_MAIN", "2300", "TAX_ACCT_" & t & "_SUB", If(t = 3, Nothing, "00")})
        Next
        Insert(Erp, "ARCODS00", values.ToArray())
    End Sub

    Private Shared Function Unused(flag As String) As Object()
        ' A tier with every rate and threshold at 0 and only its usage flag set.
        Return {0, 0, 0, 0, flag}
    End Function

    <Fact>
    Public Sub PBS_ARatesOnly()
        NewRequest("PBS")
        TaxCode("T1", {5, 0, 0, 0, "N"}, {2, 100, 0, 0, "N"}, Unused("N"), Unused("N"), Unused("N"))

        ' For 300, tier 1 gives 5% of 300 = 15 and tier 2 gives 2% of the 200 over 100 = 4.
        Dim entries = CalcTaxAmts(300, "T1", "")

        Assert.Equal({15.0, 4, 0, 0, 0}, Amounts(entries))
        Assert.Equal({"11-230000", "12-230000", "13-2300", "14-230000", "15-230000"}, Enumerable.Range(0, 5).Select(Function(i) entries(3, i)))
    End Sub

    <Fact>
    Public Sub PBS_BRates_EachTierThroughCalcTaxPBS()
        NewRequest("PBS")
        TaxCode("T2", {5, 0, 9, 0, Nothing}, {2, 0, 1, 1000, "Y"}, {4, 0, 0, 0, "N"}, Unused("N"), Unused("N"))

        ' For 1500, tier 2 gives 2% of the first 1000 plus 1% of the 500 over 1000, which is 25,
        ' and tier 3 gives 4% of 1500 = 60.
        Dim entries = CalcTaxAmts(1500, "T2", "")

        ' A seed entry of 0, then tier 1 on its A rate alone, tier 2 on both rates, tiers 3 to 5.
        Assert.Equal({0, 75.0, 25, 60, 0, 0}, Amounts(entries))
        ' Tier 3's account has a null part: it is left blank, and its amount still computed.
        Assert.Equal({Nothing, "11-230000", "12-230000", "", "14-230000", "15-230000"}, Enumerable.Range(0, 6).Select(Function(i) entries(3, i)))
    End Sub

    <Fact>
    Public Sub PBS_NullUsageFlagsAndRatesOnUnusedTiers()
        NewRequest("PBS")
        ' Tier 3's null rate gives 0, not tier 2's amount again.
        TaxCode("T3", {5, 0, 0, 0, Nothing}, {2, 100, 0, 0, "N"}, {Nothing, 0, 0, 0, Nothing}, Unused(Nothing), Unused(Nothing))
        ' T4 matches T2 except for its null usage flags, and the test expects the same amounts as
        ' T2.
        TaxCode("T4", {5, 0, 0, 0, Nothing}, {2, 0, 1, 1000, "Y"}, {4, 0, 0, 0, Nothing}, Unused(Nothing), Unused(Nothing))

        Assert.Equal({15.0, 4, 0, 0, 0}, Amounts(CalcTaxAmts(300, "T3", "")))
        Assert.Equal({0, 75.0, 25, 60, 0, 0}, Amounts(CalcTaxAmts(1500, "T4", "")))
    End Sub

End Class

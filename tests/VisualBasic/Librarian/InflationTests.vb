Imports WeldeMex.Aceit.Librarian
Imports WeldeMex.Aceit.Librarian.Inflation
Imports WeldeMex.Aceit.Util.Cryptography

Namespace LibrarianSuite

    ' Inflation between years through the appropriation cache, and the signatures of appropriations.
    Public Class InflationTests

        ' Procurement (code 3010, term APN), base year 2020: compound (base-year) and composite
        ' (then-year) indices for 2019 to 2023.
        Private Shared Function MakeCache() As AppropriationCache
            Dim cache As New AppropriationCache("cache")
            ' The appropriation is built against cache.Appropriations, but the cache only finds it
            ' after the Add below.
            Dim procurement As New Appropriation(cache.Appropriations) With {.Name = "Procurement", .Code = 3010, .Term = "APN", .BaseYear = 2020,
                                                                             .CompositeRatesMethod = CompositeRateMethodEnum.DirectRates}
            ' Array index i is year 2019 + i. From 2020 on, each compound value is 2% above the
            ' one before: 1.0, 1.02, 1.0404, 1.061208.
            Dim compound As Double() = {0.98, 1.0, 1.02, 1.0404, 1.061208}
            Dim composite As Double() = {1.0, 1.021, 1.041, 1.062, 1.083}
            For i As Integer = 0 To 4
                ' The year is passed as a Short because that is what the InflationRates
                ' constructor takes.
                procurement.InflationRates.Add(New InflationRates(CShort(2019 + i)) With {.Compound = compound(i), .Composite = composite(i)})
            Next
            cache.Appropriations.Add(procurement)
            Return cache
        End Function

        <Fact>
        Public Sub InflatesBetweenYearsByCodeAndByTerm()
            Dim cache As AppropriationCache = MakeCache()
            ' ByToBy takes the ratio of compound indices: 100 * 1.0404 / 1.0 = 104.04.
            Assert.Equal(104.04, cache.InflateByCode(3010, 100, 2020, 2022, InflationMethodEnum.ByToBy), 6)
            ' TyToTy takes the ratio of composite indices for 2022 over 2020: 100 * 1.062 / 1.021.
            Assert.Equal(100 * 1.062 / 1.021, cache.InflateByTerm("APN", 100, 2020, 2022, InflationMethodEnum.TyToTy), 6)
            ' TyToBy from 2021 to 2020 divides by the from-year composite (1.041) and multiplies
            ' by the to-year compound (1.0).
            Assert.Equal(100 * 1.0 / 1.041, cache.InflateByTerm("APN", 100, 2021, 2020, InflationMethodEnum.TyToBy), 6)
            ' Past the last defined year the last escalation carries on: 1.061208 * 1.02.
            Assert.Equal(100 * 1.061208 * 1.02, cache.InflateByCode(3010, 100, 2020, 2024, InflationMethodEnum.ByToBy), 6)
        End Sub

        <Fact>
        Public Sub AnUnknownAppropriationOrAYearWithoutRatesFails()
            Dim cache As AppropriationCache = MakeCache()
            ' An unknown code, 9999, and an unknown term, OMN, both fail as not found.
            Assert.Throws(Of AppropriationNotFoundException)(Function() cache.InflateByCode(9999, 100, 2020, 2022, InflationMethodEnum.ByToBy))
            Assert.Throws(Of AppropriationNotFoundException)(Function() cache.InflateByTerm("OMN", 100, 2020, 2022, InflationMethodEnum.ByToBy))
            ' Year 1990 is before the first rate year, 2019. The appropriation exists but has no
            ' rates there, so this is an inflation failure rather than a not-found.
            Assert.Throws(Of InflationFailureException)(Function() cache.InflateByCode(3010, 100, 1990, 2022, InflationMethodEnum.ByToBy))
        End Sub

        <Fact>
        Public Sub AFailedInflationThroughAnActiveTableLeavesTheCacheAsItWas()
            ' The procurement appropriation is wrapped in a set inside a table named "Navy
            ' Indices". The session cache starts empty, so every lookup must go through this
            ' active table.
            Dim navy As New AppropriationSet() With {.Name = "Navy", .Table = "Navy Indices", .Description = "Navy Indices", .Revision = New Date(2020, 2, 1)}
            navy.Appropriations.Add(MakeCache().FindAppropriation(3010))
            Dim table As New InflationTable("Navy Indices")
            table.InflationSets.Add(navy)
            Dim cache As New AppropriationCache("session")
            cache.ActiveTables.Add(table)

            ' All three entry points (by code, by term, and the general Inflate) are tried with
            ' 1990, a year without rates.
            Dim failures As New List(Of Func(Of Object)) From {
                Function() cache.InflateByCode(3010, 100, 1990, 2022, InflationMethodEnum.ByToBy),
                Function() cache.InflateByTerm("APN", 100, 1990, 2022, InflationMethodEnum.ByToBy),
                Function() cache.Inflate("APN", AppropriationTypeEnum.Term, 100, 1990, 2022, InflationMethodEnum.ByToBy)}
            For Each failure As Func(Of Object) In failures
                Assert.Throws(Of InflationFailureException)(failure)
                ' After each failure, the appropriation the table supplied must not remain in the
                ' cache. In LibrarianTests, a successful inflation through a table does keep it.
                Assert.False(cache.HasAppropriationCode(3010))
            Next
        End Sub

        <Fact>
        Public Sub AnAppropriationSignedWithTheLibrariansKeyVerifiesUntilChanged()
            ' The key text is read from signing.key in the test output folder, and the rebuilt key
            ' is cast to ISigningKey.
            Dim signingKey = DirectCast(KeyBase.KeyFactory(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "signing.key"))), ISigningKey)
            Dim original As Appropriation = MakeCache().FindAppropriation(3010)
            original.SigningKey = signingKey
            ' With SigningKey set, GetXml yields signed XML.
            Dim signedXml As String = original.GetXml()

            Assert.True(New Appropriation(Nothing, signedXml).IsSigned)
            ' Changing any signed content, here the base-year attribute, makes the signature fail.
            Assert.False(New Appropriation(Nothing, signedXml.Replace("base-year=""2020""", "base-year=""2021""")).IsSigned)
            original.SigningKey = New RsaKeyPair("someone else")
            original.Name = "Procurement (copy)"
            ' This XML was just signed by a freshly made key, yet IsSigned is expected to be
            ' False. So IsSigned depends on which key signed, not only on the XML being unchanged.
            Assert.False(New Appropriation(Nothing, original.GetXml()).IsSigned)
        End Sub

        <Fact>
        Public Sub ClearingASetsSigningKeyClearsTheKeysOfItsTablesAndAppropriations()
            Dim signingKey = DirectCast(KeyBase.KeyFactory(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "signing.key"))), ISigningKey)
            Dim discounts As New DiscountSet("Rates", Nothing, Nothing)
            discounts.DiscountTables.Add(New DiscountTable(Nothing))
            discounts.SigningKey = signingKey
            ' Setting the set's key and then clearing it must reach down to each discount table it
            ' holds.
            discounts.SigningKey = Nothing
            Assert.Null(discounts.DiscountTables(0).SigningKey)

            Dim navy As New AppropriationSet()
            navy.Appropriations.Add(MakeCache().FindAppropriation(3010))
            navy.SigningKey = signingKey
            ' The same cascade applies from an appropriation set to its appropriations.
            navy.SigningKey = Nothing
            Assert.Null(navy.Appropriations(0).SigningKey)
        End Sub

        <Fact>
        Public Sub ABatchEditInflatesByTheNewEscalationInItsModifiedEventAndWhenItsEventsAreDiscarded()
            Dim procurement As Appropriation = MakeCache().FindAppropriation(3010)
            ' Past 2023 the last step carries on. That step is 1.061208 / 1.0404 = 1.02, so 2024
            ' gives 100 * 1.061208 * 1.02.
            Assert.Equal(100 * 1.061208 * 1.02, procurement.Inflate(100, 2020, 2024, InflationMethodEnum.ByToBy), 6)
            Dim seen As Double
            ' The handler records what Inflate returns while Modified is being raised.
            AddHandler procurement.Modified, Sub(sender, e) seen = procurement.Inflate(100, 2020, 2024, InflationMethodEnum.ByToBy)
            procurement.BeginUpdate()
            procurement.AnnualEscalation = 1.03
            ' The edit made between BeginUpdate and EndUpdate is already in force when Modified
            ' fires, so the handler sees the new escalation: 100 * 1.061208 * 1.03.
            procurement.EndUpdate()
            Assert.Equal(100 * 1.061208 * 1.03, seen, 6)

            procurement.BeginUpdate()
            procurement.AnnualEscalation = 1.05
            ' EndUpdate is called with True. The new escalation still applies afterwards: 100 *
            ' 1.061208 * 1.05.
            procurement.EndUpdate(True)
            Assert.Equal(100 * 1.061208 * 1.05, procurement.Inflate(100, 2020, 2024, InflationMethodEnum.ByToBy), 6)
        End Sub

        <Fact>
        Public Sub RefreshWithPurgeReplacesSupersededEntriesAndDropsThoseNoActiveTableHolds()
            Dim newer As Appropriation = MakeCache().FindAppropriation(3010)
            ' This copy of code 3010 carries a later revision than the cached one.
            newer.Revision = New Date(2021, 1, 1)
            Dim navy As New AppropriationSet() With {.Name = "Navy", .Table = "Navy Indices", .Description = "Navy Indices", .Revision = New Date(2021, 2, 1)}
            navy.Appropriations.Add(newer)
            Dim table As New InflationTable("Navy Indices")
            table.InflationSets.Add(navy)
            Dim cache As AppropriationCache = MakeCache()
            ' Code 1804 exists only in the cache, and no active table holds it.
            cache.Appropriations.Add(New Appropriation(cache.Appropriations) With {.Name = "Operations", .Code = 1804, .Term = "OMN", .BaseYear = 2020})
            cache.ActiveTables.Add(table)

            ' Refresh(True) reports a change. The cached 3010 takes the table's later revision,
            ' and 1804 is dropped because no active table holds it.
            Assert.True(cache.Refresh(True))
            Assert.Equal(New Date(2021, 1, 1), cache.FindAppropriation(3010).Revision)
            Assert.False(cache.HasAppropriationCode(1804))
        End Sub

        <Fact>
        Public Sub SpreadsByTheOutlayProfileAndDiscountsByTheDiscountTable()
            Dim procurement As Appropriation = MakeCache().FindAppropriation(3010)
            ' A single year of 100 is spread 60% then 40% over two years.
            procurement.OutlayRates.Add(New OutlayRates(2020, 0.6, 0.4))
            Assert.Equal(New Double() {60, 40}, procurement.Expend(New Double() {100}))

            Dim table As New DiscountTable(Nothing)
            table.EffectiveYear = 2024
            Dim tenYears As New DiscountRates(10)
            tenYears.Rate(DiscountRateEnum.Real) = 0.02
            tenYears.Rate(DiscountRateEnum.Nominal) = 0.04
            table.DiscountRates.Add(tenYears)
            ' The asserts below read the rates from a copy rebuilt from GetXml, so they also check
            ' that the rates survive serialization.
            Dim copy As New DiscountTable(Nothing, table.GetXml())
            Dim rates As DiscountRates = copy.DiscountRates.Find(10)
            ' End of year discounts over the full 10 years: 1000 / 1.02^10, about 820.35.
            Assert.Equal(1000 / System.Math.Pow(1.02, 10), rates.GetPresentValue(DiscountMethodEnum.EndOfYear, DiscountRateEnum.Real, 1000, 10), 6)
            ' Middle of year uses half a year less, so the exponent is 9.5, at the nominal rate of
            ' 4%.
            Assert.Equal(1000 / System.Math.Pow(1.04, 9.5), rates.GetPresentValue(DiscountMethodEnum.MiddleOfYear, DiscountRateEnum.Nominal, 1000, 10), 6)
        End Sub

    End Class

End Namespace

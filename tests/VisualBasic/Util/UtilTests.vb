Imports System.Text
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Util.Environment
Imports WeldeMex.Aceit.Util.Filtering
Imports WeldeMex.Aceit.Util.Rtf
Imports WeldeMex.Aceit.Util.Settings
Imports WeldeMex.Aceit.Util.Xml

Namespace UtilSuite

    ' XML signing and the keys of Util.Cryptography.
    Public Class SigningTests

        ''' <summary>
        ''' A small estimate document reused by every signing test. Its cost value "125.5" is the
        ''' text the tampering test changes.
        ''' </summary>
        Private Const Estimate As String = "<Estimate Name=""Radar""><Cost Year=""2024"">125.5</Cost></Estimate>"

        <Fact>
        Public Sub SignsAnXmlDocumentAndVerifiesItWithThePublicKeyOnly()
            ' A fresh key pair, able to sign because it holds the private part.
            Dim key As New RsaKeyPair("signer")
            Dim signed As String = EnvelopedSignature.Sign(Estimate, key)

            ' Per these assertions, the XML from ToXmlString(True) rebuilds a key that can verify
            ' but cannot sign.
            Dim publicKey = DirectCast(KeyBase.KeyFactory("signer", key.Timestamp, key.ToXmlString(True)), RsaKeyPair)
            Assert.False(publicKey.CanSign)
            Assert.True(New EnvelopedSignature(signed).Verify(publicKey))
            ' A different, freshly made key pair must not verify the document.
            Assert.False(New EnvelopedSignature(signed).Verify(New RsaKeyPair("stranger")))
        End Sub

        <Fact>
        Public Sub AChangedDocumentFailsVerification()
            Dim key As New RsaKeyPair("signer")
            ' Changing the cost inside the signed XML after signing must make the signature
            ' invalid, both by its own IsValid check and against the key.
            Dim tampered As String = EnvelopedSignature.Sign(Estimate, key).Replace("125.5", "99.5")
            Dim signature As New EnvelopedSignature(tampered)
            Assert.False(signature.IsValid)
            Assert.False(signature.Verify(key))
        End Sub

        <Fact>
        Public Sub RefusesToSignTwiceOrWithAPublicKey()
            Dim key As New RsaKeyPair("signer")
            Dim publicKey = KeyBase.KeyFactory("signer", key.Timestamp, key.ToXmlString(True))
            ' Signing with a key that cannot sign, or signing a document that already carries a
            ' signature, must throw InvalidOperationException.
            Assert.Throws(Of InvalidOperationException)(Function() EnvelopedSignature.Sign(Estimate, DirectCast(publicKey, ISigningKey)))
            Assert.Throws(Of InvalidOperationException)(Function() EnvelopedSignature.Sign(EnvelopedSignature.Sign(Estimate, key), key))
        End Sub

        <Fact>
        Public Sub HmacSignsAndSymmetricKeysRoundTripThroughTheirXml()
            ' The key is 20 ASCII bytes, so its Size is 20 × 8 = 160 bits.
            Dim hmac As New HmacKey("shared", Date.Now, Encoding.ASCII.GetBytes("0123456789abcdef0123"))
            Dim signed As String = EnvelopedSignature.Sign(Estimate, hmac)
            ' Rebuilding the key from its XML must keep the secret, so the copy still verifies
            ' what the original signed.
            Dim restored = DirectCast(KeyBase.KeyFactory("shared", hmac.Timestamp, hmac.ToXmlString()), HmacKey)
            Assert.Equal(160, restored.Size)
            Assert.True(New EnvelopedSignature(signed).Verify(restored))

            Dim aes As New RijndaelKey("vault", Date.Now, New Byte(15) {})
            ' Encrypting and then decrypting with the same 16-byte key must return the original
            ' text.
            Assert.Equal("cost data", Encoding.UTF8.GetString(aes.Decrypt(aes.Encrypt(Encoding.UTF8.GetBytes("cost data")))))
            Dim aesAgain = KeyBase.KeyFactory("vault", aes.Timestamp, aes.ToXmlString())
            ' Rebuilding from XML must produce a key whose XML is identical to the original's.
            Assert.Equal(aes.ToXmlString(), aesAgain.ToXmlString())
            ' The capabilities description joins the key's capability codes with the separator
            ' passed in, here ", ".
            Assert.Equal("E, D", KeyBase.GetCapabilitiesDescription(aesAgain, False, ", "))
        End Sub

        <Fact>
        Public Sub RsaEncryptsForTheHolderOfThePrivateKey()
            Dim key As New RsaKeyPair("reader")
            ' A key rebuilt from ToXmlString(True) encrypts the data, and only the original pair,
            ' which holds the private part, decrypts it.
            Dim secret As Byte() = KeyBase.KeyFactory("reader", key.Timestamp, key.ToXmlString(True)).Encrypt(Encoding.UTF8.GetBytes("rates"))
            Assert.Equal("rates", Encoding.UTF8.GetString(key.Decrypt(secret)))
        End Sub
    End Class

    ' Settings kept through the XML database, an RTF report and the filter trees.
    Public Class DataTests
        Implements IDisposable

        ''' <summary>
        ''' xUnit creates a new test class instance for each test and disposes it afterwards, so
        ''' every test gets its own GUID-named folder.
        ''' </summary>
        Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "util-tests-" & Guid.NewGuid().ToString("N"))

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Some tests never create the folder, so it is deleted only if it exists.
            If Directory.Exists(mFolder) Then Directory.Delete(mFolder, True)
        End Sub

        <Fact>
        Public Sub SettingsAreSavedAndReadBackThroughTheXmlDatabase()
            ' CurrentVersion is set only on the saving collection. The loading collections below
            ' leave it unset.
            Dim saved As New OptionsCollection(mFolder) With {.ElementName = "User", .CurrentVersion = "1"}
            Dim form As New FormOptions("Main Form") With {.Location = New System.Drawing.Point(40, 60)}
            form.Data("Zoom") = "150"
            saved.Add(form)
            saved.Save()

            Dim loaded As New OptionsCollection(mFolder) With {.ElementName = "User"}
            loaded.Load()
            ' The options saved as "Main Form" are found under "Forms.MainForm", so the key drops
            ' the space and adds the "Forms." prefix.
            Dim restored = DirectCast(loaded("Forms.MainForm"), FormOptions)
            Assert.Equal(New System.Drawing.Point(40, 60), restored.Location)
            Assert.Equal("150", restored.Data("Zoom"))
        End Sub

        <Fact>
        Public Sub ASessionThatNeverOpensTheFormKeepsItsStoredSize()
            Dim first As New OptionsCollection(mFolder) With {.ElementName = "User", .CurrentVersion = "1"}
            Dim layout As New FormOptions("Main Form")
            first.Add(layout)
            Using form As New System.Windows.Forms.Form() With {.Size = New System.Drawing.Size(300, 200)}
                ' Attaching records the form's 300 × 200 size into the options. The form is then
                ' disposed before Save runs.
                layout.Attach(form)
            End Using
            first.Save()

            Dim second As New OptionsCollection(mFolder) With {.ElementName = "User"}
            ' The second session loads and saves without attaching any form. This save must keep
            ' the stored size rather than lose it.
            second.Load()
            second.Save()

            Dim third As New OptionsCollection(mFolder) With {.ElementName = "User"}
            third.Load()
            Using reopened As New System.Windows.Forms.Form()
                ' Attaching in the third session must apply the size first recorded two saves
                ' earlier.
                DirectCast(third("Forms.MainForm"), FormOptions).Attach(reopened)
                Assert.Equal(New System.Drawing.Size(300, 200), reopened.Size)
            End Using
        End Sub

        <Fact>
        Public Sub WritesAnRtfDocumentWithTextAndATable()
            Dim document As New RtfDocument()
            ' Bold on is expected to produce the \b control word, and the font name must appear in
            ' the output.
            document.AddText("Cost Summary", Bold:=ValueSettingEnum.rtfValueOn, FontName:="Arial")
            Dim table As New RtfTable()
            table.ColumnCount = 2
            table.RowCount = 1
            ' Each cell gets its own section with text. The table is then added after the heading.
            table(0, 0).Section = New RtfSection() With {.Text = "Radar"}
            table(0, 1).Section = New RtfSection() With {.Text = "125.5"}
            document.AddTable(table)

            Dim rtf As String = document.RichText
            Assert.StartsWith("{\rtf1", rtf)
            Assert.Contains("Arial", rtf)
            Assert.Contains("\b ", rtf)
            ' The heading must be written before the table text, and the table must produce \cell
            ' and \row control words.
            Assert.True(rtf.IndexOf("Cost Summary") < rtf.IndexOf("Radar"))
            Assert.Contains("\cell", rtf)
            Assert.Contains("\row", rtf)
        End Sub

        Private Class Item
            Public Name As String
            Public Cost As Double
        End Class

        ''' <summary>
        ''' Filter node that reads each item's Cost through IItemValueProvider.GetValue and compares
        ''' it numerically.
        ''' </summary>
        Private Class CostFilter
            Inherits NumericFilterNode
            Implements IItemValueProvider
            Public Sub New(ByVal number As Double, ByVal relationship As NumericRelationshipEnum)
                MyBase.New(number, relationship)
            End Sub
            Public Function GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
                Return DirectCast(item, Item).Cost
            End Function
        End Class

        ''' <summary>
        ''' Filter node that reads each item's Name and compares it as text.
        ''' </summary>
        Private Class NameFilter
            Inherits TextFilterNode
            Implements IItemValueProvider
            Public Sub New(ByVal text As String, ByVal relationship As TextualRelationshipEnum)
                MyBase.New(text, relationship, True)
            End Sub
            Public Function GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
                Return DirectCast(item, Item).Name
            End Function
        End Class

        <Fact>
        Public Sub FilterTreesCombineTheirNodes()
            Dim items As Item() = {New Item With {.Name = "Radar", .Cost = 120}, New Item With {.Name = "Radio", .Cost = 40},
                                   New Item With {.Name = "Sonar", .Cost = 300}}
            ' Worked example: Radar matches both tests (starts with "ra", 120 > 100), Radio
            ' matches only the name test (40), and Sonar matches only the cost test (300).
            Dim tree As New LogicFilterNode(LogicOperationsEnum.And)
            tree.Nodes.Add(New NameFilter("ra", TextualRelationshipEnum.StartsWith))
            tree.Nodes.Add(New CostFilter(100, NumericRelationshipEnum.GreaterThan))
            ' And keeps only items that match both nodes, so only Radar remains. Matching "ra"
            ' against "Radar" also shows the text test ignores case.
            Assert.Equal(New String() {"Radar"}, tree.Filter(items).Cast(Of Item).Select(Function(i) i.Name).ToArray())

            tree.Operation = LogicOperationsEnum.Xor
            ' Xor keeps items where exactly one node matches: Radio (name only) and Sonar (cost
            ' only). Radar, which matches both, drops out.
            Assert.Equal(New String() {"Radio", "Sonar"}, tree.Filter(items).Cast(Of Item).Select(Function(i) i.Name).ToArray())

            tree.Operation = LogicOperationsEnum.Or
            ' Under Or, all three items match at least one node, so Invert leaves none.
            tree.Invert = True
            Assert.Empty(tree.Filter(items))
        End Sub
    End Class

    ' Where the program's files are, from keystones kept in the registry.
    Public Class FileLocationTests

        <Fact>
        Public Sub ALocationFollowsItsKeystoneAndFallsBackToItsDefault()
            ' A version of its own, so that runs elsewhere on the machine (the registry is shared) see nothing of it.
            Dim version As String = "0." & Guid.NewGuid().ToString("N")
            ' With a version nobody has configured, the location has no path.
            Assert.Null(FileLocations.Path(FileLocationEnum.UserLibraries, version))
            Try
                ' The keystone is stored under that version. The expected path below spells out
                ' the default that "<User Data Root>" expands to.
                FileLocations.Keystone(FileLocationEnum.UserLibraries, version) = New KeystonePath("<User Data Root>\Shared Libs", version)
                Assert.Equal(KeystonePath.ExpandKeystones("<My Documents>\ACEIT Data\Shared Libs", version),
                             FileLocations.Path(FileLocationEnum.UserLibraries, version))
            Finally
                ' The finally block clears the registry entry even if an assertion fails, so no
                ' keystone is left behind.
                FileLocations.Keystone(FileLocationEnum.UserLibraries, version) = Nothing
            End Try
            Assert.Null(FileLocations.Path(FileLocationEnum.UserLibraries, version))
            ' The default version still resolves a path, unaffected by the per-version entry.
            Assert.NotNull(FileLocations.Path(FileLocationEnum.UserLibraries))
            ' Setting the My Documents keystone must throw EnvironmentException.
            Assert.Throws(Of EnvironmentException)(Sub() KeystonePath.KeystonePath(KeystoneEnum.MyDocuments) = "elsewhere")
        End Sub

        <Fact>
        Public Sub AShareKeystoneKeepsItsLeadingSeparators()
            Dim version As String = "0." & Guid.NewGuid().ToString("N")
            Try
                ' A share root starts with two separators. Expanding must keep both and append the
                ' rest of the path after them.
                KeystonePath.KeystonePath(KeystoneEnum.UserDataRoot, version) = "\\server\costs"
                Assert.Equal("\\server\costs\Shared Libs", KeystonePath.ExpandKeystones("<User Data Root>\Shared Libs", version))
            Finally
                KeystonePath.KeystonePath(KeystoneEnum.UserDataRoot, version) = String.Empty
            End Try
        End Sub

        <Fact>
        Public Sub TheMinimumRequirementsCheckFindsNoLicence()
            ' The test expects the check to return an empty string.
            Assert.Equal(String.Empty, New Legacy.Environment().CheckMinimumRequirements(0))
        End Sub
    End Class

    ' The collections of Util.Collections and the tree walks over them.
    Public Class CollectionTests

        <Fact>
        Public Sub ItemsMoveParseAndRelayAsTheySay()
            Dim items As New GenericCollection(Of String)("a", "b", "c")
            ' Moving "a" to index Count, one past the last item, puts it at the end: b, c, a.
            items.Move(items.Count, "a")
            Assert.Equal(New String() {"b", "c", "a"}, items.ToArray())

            ' Worked example: "total" is the assignment target. The empty first argument is kept
            ' as "", and the quoted argument keeps its quotes, with its "=" left alone.
            Dim call1 As New ParametersCollection("total=Sum(,rate,""a=b"")")
            Assert.Equal("total", call1.FunctionAssignment)
            Assert.Equal(New String() {"", "rate", """a=b"""}, call1.ToArray())
            ' An "=" that appears only inside the parentheses is not a function assignment.
            Assert.False(New ParametersCollection("Max(a=b,c)").HasFunctionAssignment)

            Dim tables As New GenericDictionary(Of String, GenericDictionary(Of String, String))()
            Dim replaced As New GenericDictionary(Of String, String)()
            tables.Add("rates", replaced)
            ' The first inner dictionary is replaced, and the handler is attached only after that,
            ' so the replacement itself is not counted.
            tables("rates") = New GenericDictionary(Of String, String)()
            Dim relayed As Integer = 0
            AddHandler tables.Modified, Sub(sender, e) relayed += 1
            ' The replaced dictionary is no longer a value of tables, so changing it must not
            ' raise tables.Modified.
            replaced("2024") = "1.02"
            Assert.Equal(0, relayed)
        End Sub

        Private Class Estimate
            Inherits Events.ModifiedObjectBase
            ''' <summary>
            ''' Always reports False. The test relies only on the Modified event, not on this flag.
            ''' </summary>
            Public Overrides ReadOnly Property IsModified() As Boolean
                Get
                    Return False
                End Get
            End Property
            Public Sub Change()
                OnModified()
            End Sub
        End Class

        <Fact>
        Public Sub AnUpdateHoldsItsModifiedEventsUntilItEndsOrDiscardsThem()
            Dim estimate As New Estimate()
            Dim heard As Integer = 0
            AddHandler estimate.Modified, Sub(sender, e) heard += 1
            estimate.BeginUpdate()
            ' Both changes are held while the update is open, and EndUpdate delivers both, so
            ' heard becomes 2.
            estimate.Change()
            estimate.Change()
            Assert.Equal(0, heard)
            estimate.EndUpdate()
            Assert.Equal(2, heard)

            estimate.BeginUpdate()
            estimate.Change()
            ' EndUpdate(True) discards the held event. The empty update that follows must not
            ' deliver it either, so heard stays 2.
            estimate.EndUpdate(True)
            estimate.BeginUpdate()
            estimate.EndUpdate()
            Assert.Equal(2, heard)
        End Sub

        Private Class Node
            Inherits HierarchicalObjectBase
            ''' <summary>
            ''' Fixed key, so the test needs no naming; the tree walks below do not depend on it.
            ''' </summary>
            Public Overrides ReadOnly Property Key() As String
                Get
                    Return "node"
                End Get
            End Property
        End Class

        <Fact>
        Public Sub TreeWalksEndAfterTheLastNode()
            ' A node that belongs to no collection has no next object.
            Assert.Null(HierarchicalObjectBase.GetNextObject(New Node()))

            Dim nodes As New HierarchicalCollection(Of Node)()
            nodes.Add(New Node())
            Dim walk As New HierarchicalTraverser(nodes)
            ' A one-node collection yields exactly one step. After the end, MoveNext keeps
            ' returning False.
            Assert.True(walk.MoveNext())
            Assert.False(walk.MoveNext())
            Assert.False(walk.MoveNext())
        End Sub
    End Class

    ' Comparisons and conversions of Util's shared helpers.
    Public Class ConversionTests

        <Fact>
        Public Sub ValuesOfMixedKindsCompareAndConvert()
            ' 1 and 1L differ in type, and 12 differs from "12", so the arrays must not compare
            ' equal even though the values look alike.
            Assert.False(WeldeMex.Aceit.Util.Array.CompareArrays(New Object() {"Radar", 1}, New Object() {"Radar", 1L}))
            Assert.False(WeldeMex.Aceit.Util.Array.CompareArrays(New Object() {12}, New Object() {"12"}))
            ' The low 16 bits of &H2FFFF are &HFFFF, which is -1 when read as a signed Short.
            Assert.Equal(CShort(-1), WeldeMex.Aceit.Util.Convert.GetLoWord(&H2FFFF))
            Assert.Equal("WeldeMex.Aceit.Util", ComComponent.GetNamespace(GetType(ComComponent), "WeldeMex.Aceit.Util"))
        End Sub

        <Fact>
        Public Sub APluralOfAWordEndingInAConsonantAndYEndsInIes()
            ' "city" has a consonant before its final y, so it becomes "cities", while "day" only
            ' takes an s. The True argument puts the count in front.
            Assert.Equal("2 cities", WeldeMex.Aceit.Util.Strings.AutoPlural("city", 2, True))
            Assert.Equal("2 days", WeldeMex.Aceit.Util.Strings.AutoPlural("day", 2, True))
        End Sub

        <Fact>
        Public Sub FortiesAreSpelledForty()
            ' The False argument gives the cardinal form, "Forty Two", and True gives the ordinal
            ' form, "Fortieth".
            Assert.Equal("Forty Two", WeldeMex.Aceit.Util.Strings.GetEnglishNumber(42, False))
            Assert.Equal("Fortieth", WeldeMex.Aceit.Util.Strings.GetEnglishNumber(40, True))
        End Sub
    End Class

End Namespace

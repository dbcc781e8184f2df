' Shared string helpers split run-together capitalized words into sentences and acronyms, read and
' write key=value, URL-parameter and CSV text, test and trim affixes, pick names not already in a
' list, spell numbers in English words or Roman numerals, merge string lists and shorten text with
' an ellipsis. Most groups send their short overloads into one full overload that holds the logic.
' They reuse small helpers from the same class: FindCaseInsensitive for name and list lookups,
' InlineSelect and IIf for number words, and StartsWith/TrimPrefix for AutoJoin. Option Compare
' Text makes every =, <> and Like on strings here case-insensitive, which gives
' FindCaseInsensitive, StartsWith, EndsWith and IndexOf their behaviour, while String.Replace,
' String.EndsWith and List methods stay case-sensitive. The only shared mutable state is the
' Random used for IDs and the public word array, and every member except JoinKeyValuePairs is
' Shared.
Option Compare Text

Imports System.Collections.Specialized
Imports System.Math
Imports System.Web

Public Class Strings

#Region " Const "

    ''' <summary>
    ''' Separator between key and value; ParseKeyValuePairs and DecodeUrlParameters cut each entry
    ''' at its first occurrence, so a value may contain it but a key may not.
    ''' </summary>
    Const NAMEVALUE_PAIR As Char = "="

#End Region

#Region " Private Variables "

    ''' <summary>
    ''' Created once and shared by every call to GetUniqueId, so successive IDs take successive
    ''' values from one sequence.
    ''' </summary>
    Private Shared sRandom As New Random()

#End Region

#Region " Public Variables "

    ''' <summary>
    ''' Words in the form the lowerCasedWords parameters take; FixLowerCaseWords matches them
    ''' ignoring case, so "of" also matches "Of". Being a public shared array, its contents can be
    ''' changed by any code.
    ''' </summary>
    Public Shared SpecialLowerCasedWords As String() = {"a", "as", "of", "the", "and"}

#End Region

#Region " Public Delegates "

    ''' <summary>
    ''' Builds the candidate name for an ordinal of 1 or more in GetCopyName and GetUniqueName, in
    ''' place of their built-in "Copy (n) of" and " (n)" patterns.
    ''' </summary>
    Public Delegate Function OrdinalConvolverDelegate(ByVal [string] As String, ByVal ordinal As Integer) As String
    Public Delegate Function StringConversionDelegate(ByVal o As Object) As String
    Public Delegate Function StringValueDelegate() As String

#End Region

#Region " Methods "

#Region " Words "

    ''' <summary>
    ''' Starts at index 0 with an empty word list, so no word is lowercased; "SaveAsFile" becomes
    ''' "Save As File".
    ''' </summary>
    Public Shared Function SeparateWordsByCapitalization(ByVal sentence As String) As String
        Return SeparateWordsByCapitalization(sentence, 0)
    End Function

    ''' <summary>
    ''' Same scan from index 0; a listed word that begins after the first word gets its first letter
    ''' lowercased.
    ''' </summary>
    Public Shared Function SeparateWordsByCapitalization(ByVal sentence As String,
                                                         ByVal ParamArray lowerCasedWords As String()) As String
        Return SeparateWordsByCapitalization(sentence, 0, lowerCasedWords)
    End Function

    ''' <summary>
    ''' Splits from index 0 with no word list, then lowercases the whole result when lowerCase is
    ''' True, so "SaveAsFile" gives "save as file".
    ''' </summary>
    Public Shared Function SeparateWordsByCapitalization(ByVal sentence As String,
                                                         ByVal lowerCase As Boolean) As String
        Dim newSentence As String = SeparateWordsByCapitalization(sentence, 0)
        ' A Nothing result compares equal to String.Empty in VB, so it is returned as Nothing and
        ' never reaches ToLower.
        If newSentence <> String.Empty AndAlso lowerCase Then Return newSentence.ToLower()
        Return newSentence
    End Function

    ''' <summary>
    ''' Walks the characters through a three-character window (previous, current, next) and copies
    ''' each current character into newSentence. It inserts a space before a capital that starts a
    ''' word and before the first digit of a run, and puts spaces around punctuation and symbols.
    ''' Each time a new word begins, the word just finished goes to FixLowerCaseWords; the final
    ''' word is not passed to it.
    ''' </summary>
    Public Shared Function SeparateWordsByCapitalization(ByVal sentence As String,
                                                         ByVal start As Integer,
                                                         ByVal ParamArray lowerCasedWords As String()) As String
        ' Returns Nothing when sentence is Nothing or start is at or past its end.
        If sentence IsNot Nothing AndAlso start < sentence.Length Then

            Dim newSentence As String = Nothing

            Dim chars() As Char = sentence.ToCharArray()
            ' next is primed with the first character and shifted into current on each step, so
            ' current covers chars(start) through the last character.
            Dim [next] As Char = chars(start)
            Dim wordStart As Integer = 0

            Dim previous As Char
            Dim current As Char
            ' Runs one step past the last index so that the last character also passes through
            ' current.
            For i As Integer = start + 1 To chars.Length

                previous = current
                current = [next]

                ' Chr(0) marks the end. The capital test below needs a non-Nothing next to split
                ' inside a capital run, so a trailing run stays whole and "UserID" gives "User
                ' ID".
                If i < chars.Length Then [next] = chars(i) Else [next] = Chr(0)

                ' On the first step newSentence is Nothing, so the first character is copied with
                ' no space before it, whatever its kind.
                If newSentence Is Nothing OrElse previous = Nothing Then
                    newSentence &= current

                ElseIf Char.IsUpper(current) AndAlso
                       (Not Char.IsUpper(previous) OrElse
                        ([next] <> Nothing AndAlso Not Char.IsUpper([next]))) Then
                    ' A capital starts a word when the letter before is not a capital, or when the
                    ' letter after is lowercase, which closes an acronym: "XMLFile" gives "XML
                    ' File". The word just closed is checked first, then wordStart points at the
                    ' new capital so the next check covers only this word.
                    FixLowerCaseWords(newSentence, wordStart, lowerCasedWords)
                    newSentence &= " " & current
                    wordStart = newSentence.Length - 1

                ElseIf Char.IsNumber(current) AndAlso Not Char.IsNumber(previous) Then
                    ' A digit after a non-digit starts a new word, so "Page12" becomes "Page 12";
                    ' later digits of the run fall through to the plain copy.
                    FixLowerCaseWords(newSentence, wordStart, lowerCasedWords)
                    newSentence &= " " & current
                    wordStart = newSentence.Length - 1

                ElseIf Char.IsPunctuation(current) Then
                    ' A period or comma followed by a digit stays inline, so "1.5" and "1,000" are
                    ' not split. Other punctuation is followed by a space, and wordStart moves
                    ' past that space.
                    If Char.IsNumber([next]) AndAlso (current = "."c OrElse current = ","c) Then
                        newSentence &= current
                    Else
                        FixLowerCaseWords(newSentence, wordStart, lowerCasedWords)
                        newSentence &= current & " "
                        wordStart = newSentence.Length
                    End If

                ElseIf Char.IsSymbol(current) Then
                    ' Symbols such as "+" or "=" get a space on both sides.
                    FixLowerCaseWords(newSentence, wordStart, lowerCasedWords)
                    newSentence &= " " & current & " "
                    wordStart = newSentence.Length

                Else
                    newSentence &= current

                End If

            Next

            Return newSentence

        End If
    End Function

    ''' <summary>
    ''' Lowercases the first letter of the word that runs from start to the end of text when that
    ''' whole word is in lowerCasedWords, ignoring case. The first word has start 0 and is never
    ''' changed. With "of" and "the", "TheLordOfTheRings" becomes "The Lord of the Rings": the
    ''' leading "The" keeps its capital, while "Of" and the second "The" are lowered when the next
    ''' capital opens a new word.
    ''' </summary>
    Private Shared Sub FixLowerCaseWords(ByRef text As String,
                                         ByVal start As Integer,
                                         ByVal ParamArray lowerCasedWords As String())
        If lowerCasedWords IsNot Nothing AndAlso start > 0 Then
            Dim sub_text As String = text.Substring(start)
            If Array.Contains(lowerCasedWords, sub_text, StringComparer.CurrentCultureIgnoreCase) Then
                ' Mid is 1-based, so start + 1 addresses zero-based index start; the Mid statement
                ' rewrites that one character of the ByRef text.
                Mid(text, start + 1, 1) = Mid(text, start + 1, 1).ToLower()
            End If
        End If
    End Sub

    Public Shared Function GetAcronym(ByVal sentence As String) As String
        Return GetAcronym(sentence, 0)
    End Function

    ''' <summary>
    ''' Runs the same three-character scan as SeparateWordsByCapitalization but keeps only the
    ''' characters that would start a word there: the first character, each word-starting capital
    ''' and the first digit of each digit run. "GetUniqueId2" gives "GUI2", and a capital run counts
    ''' as one word, so "XMLFile" gives "XF". The first character is kept whatever its case, and
    ''' Nothing is returned when start is at or past the end.
    ''' </summary>
    Public Shared Function GetAcronym(ByVal sentence As String, ByVal start As Integer) As String
        If start < sentence.Length Then

            Dim newSentence As String = Nothing

            Dim chars() As Char = sentence.ToCharArray()
            Dim [next] As Char = chars(start)

            Dim previous As Char
            Dim current As Char
            For i As Integer = start + 1 To chars.Length

                previous = current
                current = [next]

                If i < chars.Length Then [next] = chars(i) Else [next] = Chr(0)

                If newSentence Is Nothing OrElse previous = Nothing Then
                    newSentence &= current

                ElseIf Char.IsUpper(current) AndAlso
                       (Not Char.IsUpper(previous) OrElse
                        ([next] <> Nothing AndAlso Not Char.IsUpper([next]))) Then
                    newSentence &= current

                ElseIf Char.IsNumber(current) AndAlso Not Char.IsNumber(previous) Then
                    newSentence &= current

                End If

            Next

            Return newSentence

        End If
    End Function

#End Region

#Region " Key-Value Pairs "

    ''' <summary>
    ''' The text goes between two copies of wrapChar; nothing inside is escaped.
    ''' </summary>
    Public Shared Function Wrap(ByVal text As String, ByVal wrapChar As Char) As String
        Return wrapChar & text & wrapChar
    End Function

    ''' <summary>
    ''' Quote characters already inside text are left as they are, not doubled.
    ''' </summary>
    Public Shared Function WrapQuotes(ByVal text As String) As String
        Return """" & text & """"
    End Function

    ''' <summary>
    ''' Writes each entry as key=value, joined by LF, in the Hashtable's enumeration order, which
    ''' need not match insertion order. Keys must be Strings for the For Each cast. A key containing
    ''' "=" or a value containing a line break does not read back the same through
    ''' ParseKeyValuePairs. Returns Nothing for a Nothing or empty table.
    ''' </summary>
    Private Function JoinKeyValuePairs(ByVal hashtable As Hashtable) As String
        If hashtable IsNot Nothing AndAlso hashtable.Count > 0 Then
            Dim text As String = Nothing

            For Each key As String In hashtable.Keys

                Dim value As String = hashtable(key)
                Dim line As String = key & NAMEVALUE_PAIR & value

                ' LF goes only between lines, so there is no trailing line break.
                If text IsNot Nothing Then text &= vbLf & line Else text = line

            Next

            Return text

        End If
    End Function

    ''' <summary>
    ''' Fills a new table through the Sub overload, so empty or Nothing input gives an empty table
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function ParseKeyValuePairs(ByVal keyValuePairs As String) As Hashtable

        Dim hashtable As New Hashtable()
        ParseKeyValuePairs(keyValuePairs, hashtable)
        Return hashtable

    End Function

    ''' <summary>
    ''' Splits on LF and CR separately, so a CRLF pair leaves an empty line, which the index test
    ''' skips. Each line is cut at its first "=", so "b=x=y" stores b as "x=y". Lines without "=" or
    ''' with an empty key are ignored, a repeated key overwrites the earlier value, and keys follow
    ''' the Hashtable's default comparison, so "A" and "a" are separate.
    ''' </summary>
    Public Shared Sub ParseKeyValuePairs(ByVal keyValuePairs As String, ByVal hashtable As Hashtable)
        If hashtable IsNot Nothing AndAlso keyValuePairs IsNot Nothing AndAlso keyValuePairs.Length > 0 Then
            For Each line As String In keyValuePairs.Split(New Char() {vbLf, vbCr})
                Dim index As Integer = line.IndexOf(NAMEVALUE_PAIR)
                If index > 0 Then hashtable(line.Substring(0, index)) = line.Substring(index + 1)
            Next
        End If
    End Sub

#End Region

#Region " Name-Value Pairs "

    ''' <summary>
    ''' Hands the collection to Collections.NameValueCollection.Join with "=" between name and value
    ''' and LF between entries.
    ''' </summary>
    Public Shared Function JoinNameValuePairs(ByVal nameValueCollection As NameValueCollection) As String
        Return Collections.NameValueCollection.Join(nameValueCollection,
                                                    NAMEVALUE_PAIR, vbLf)
    End Function

    ''' <summary>
    ''' Builds a collection from text with "=" between name and value, passing both LF and CR as
    ''' line separators so CRLF text also splits.
    ''' </summary>
    Public Shared Overloads Function ParseNameValuePairs(ByVal nameValuePairs As String) As Collections.NameValueCollection
        Return New Collections.NameValueCollection(nameValuePairs,
                                                   NAMEVALUE_PAIR, vbLf, vbCr)
    End Function

    ''' <summary>
    ''' Fills the given collection with the same separators; a Nothing collection is ignored.
    ''' </summary>
    Public Shared Overloads Sub ParseNameValuePairs(ByVal nameValuePairs As String,
                                                    ByVal nameValueCollection As NameValueCollection)
        If nameValueCollection IsNot Nothing Then _
            Collections.NameValueCollection.Parse(nameValueCollection,
                                                  nameValuePairs, NAMEVALUE_PAIR, vbLf, vbCr)
    End Sub

#End Region

#Region " Encoded Name-Value Pairs "

    ''' <summary>
    ''' Joins name=value pairs with "&amp;", URL-encoding only the values; names go in as stored.
    ''' q="a b" and n="1" give "q=a+b&amp;n=1", since HttpUtility.UrlEncode writes a space as "+".
    ''' Returns Nothing for a Nothing or empty collection.
    ''' </summary>
    Public Shared Function EncodeUrlParameters(ByVal nameValueCollection As NameValueCollection) As String
        If nameValueCollection IsNot Nothing AndAlso nameValueCollection.Count > 0 Then
            Dim text As String = Nothing
            For i As Integer = 0 To nameValueCollection.Count - 1

                Dim name_value As String = HttpUtility.UrlEncode(nameValueCollection.Item(i))
                Dim line As String = String.Format("{0}={1}", nameValueCollection.Keys(i), name_value)

                ' The first pair sets text and each later one adds "&" before it, so there is no
                ' leading or trailing separator.
                If i > 0 Then text &= "&" & line Else text = line

            Next

            Return text

        End If
    End Function

    ''' <summary>
    ''' Returns a new collection even when the input is empty or Nothing.
    ''' </summary>
    Public Shared Function DecodeUrlParameters(ByVal encodedParameters As String) As Collections.NameValueCollection

        Dim nameValueCollection As New Collections.NameValueCollection()
        DecodeUrlParameters(encodedParameters, nameValueCollection)
        Return nameValueCollection

    End Function

    ''' <summary>
    ''' Splits on "&amp;" and cuts each pair at its first "=", URL-decoding only the value, so
    ''' escapes in names stay as written. A leading "?" is not removed and becomes part of the first
    ''' name. Pairs with no "=" or an empty name are skipped, and a Nothing string equals
    ''' String.Empty in VB, so it adds nothing.
    ''' </summary>
    Public Shared Sub DecodeUrlParameters(ByVal encodedParameters As String,
                                          ByVal nameValueCollection As Collections.NameValueCollection)
        If nameValueCollection IsNot Nothing AndAlso encodedParameters <> String.Empty Then
            For Each nameValuePair As String In encodedParameters.Split(New Char() {CChar("&")})
                Dim index As Integer = nameValuePair.IndexOf(NAMEVALUE_PAIR)
                If index > 0 Then
                    Dim value As String = HttpUtility.UrlDecode(nameValuePair.Substring(index + 1))
                    nameValueCollection.Add(nameValuePair.Substring(0, index), value)
                End If
            Next
        End If
    End Sub

#End Region

#Region " Affix "

    Public Shared Function StartsWith(ByVal word As String, ByVal prefix As String) As Boolean
        Return StartsWith(word, prefix, 0)
    End Function

    ''' <summary>
    ''' True when word begins with prefix and at least minimumTrailingLength characters follow it; =
    ''' under Option Compare Text ignores case. With a Nothing prefix only the length test applies,
    ''' and a Nothing word returns False. ("unhappy", "UN", 3) checks 7 &gt;= 2 + 3 and "un" = "UN",
    ''' giving True.
    ''' </summary>
    Public Shared Function StartsWith(ByVal word As String, ByVal prefix As String,
                                      ByVal minimumTrailingLength As Integer) As Boolean
        If word IsNot Nothing Then
            If prefix IsNot Nothing Then
                ' AndAlso puts the length test first, so Substring never asks for more characters
                ' than word has.
                If word.Length >= prefix.Length + minimumTrailingLength AndAlso
                   word.Substring(0, prefix.Length) = prefix Then _
                    Return True
            Else
                If word.Length >= minimumTrailingLength Then Return True
            End If
        End If
    End Function

    Public Shared Function EndsWith(ByVal word As String, ByVal suffix As String) As Boolean
        Return EndsWith(word, suffix, 0)
    End Function

    ''' <summary>
    ''' Mirror of StartsWith: at least minimumLeadingLength characters must come before the suffix,
    ''' and the last suffix.Length characters are compared ignoring case, so ("Report.TXT", ".txt",
    ''' 1) is True.
    ''' </summary>
    Public Shared Function EndsWith(ByVal word As String, ByVal suffix As String,
                                    ByVal minimumLeadingLength As Integer) As Boolean
        If word IsNot Nothing Then
            If suffix IsNot Nothing Then
                If word.Length >= suffix.Length + minimumLeadingLength AndAlso
                   word.Substring(word.Length - suffix.Length) = suffix Then _
                    Return True
            Else
                If word.Length >= minimumLeadingLength Then Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Drops prefix.Length characters from the front without comparing them to prefix; AutoJoin
    ''' tests with StartsWith first. A prefix longer than word makes Substring throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function TrimPrefix(ByVal word As String, ByVal prefix As String) As String
        If word IsNot Nothing AndAlso prefix IsNot Nothing Then
            Return word.Substring(prefix.Length)
        Else
            Return word
        End If
    End Function

    Public Shared Function TrimSuffix(ByVal word As String, ByVal suffix As String) As String
        ' Drops suffix.Length characters from the end without comparing them; AutoJoin tests with
        ' EndsWith first.
        If word IsNot Nothing AndAlso suffix IsNot Nothing Then
            Return word.Substring(0, word.Length - suffix.Length)
        Else
            Return word
        End If
    End Function

    ''' <summary>Returns the string after the first occurance of the specified substring</summary>
    Public Shared Function TrimToFirst(ByVal search As String, ByVal find As String) As String
        ' The cut starts one character past the start of the first match, so with a one-character
        ' find such as "." the result begins right after it: "a.b.c" gives "b.c". When find is
        ' absent, IndexOf gives -1, the start becomes 0 and the whole string is returned.
        If search IsNot Nothing AndAlso find IsNot Nothing Then
            Return search.Substring(search.IndexOf(find) + 1)
        Else
            Return search
        End If
    End Function

    ''' <summary>Returns the string after the last occurance of the specified substring</summary>
    Public Shared Function TrimToLast(ByVal search As String, ByVal find As String) As String
        If search IsNot Nothing AndAlso find IsNot Nothing Then
            ' Same cut at the last match: "a.b.c" with "." gives "c", and no match returns the
            ' whole string.
            Return search.Substring(search.LastIndexOf(find) + 1)
        Else
            Return search
        End If
    End Function

    ''' <summary>Returns the string up until the first occurance of the specified substring</summary>
    Public Shared Function TrimFromFirst(ByVal search As String, ByVal find As String) As String
        If search IsNot Nothing AndAlso find IsNot Nothing Then
            Dim index As Integer = search.IndexOf(find)
            ' The head is returned only when the match is past index 0; a match at the very start
            ' or no match leaves search unchanged, so "a.b.c" gives "a" but ".b" stays ".b".
            If index > 0 Then Return search.Substring(0, index) Else Return search
        Else
            Return search
        End If
    End Function

    ''' <summary>Returns the string up until the last occurance of the specified substring</summary>
    Public Shared Function TrimFromLast(ByVal search As String, ByVal find As String) As String
        If search IsNot Nothing AndAlso find IsNot Nothing Then
            Dim index As Integer = search.LastIndexOf(find)
            ' Cuts before the last match, so "a.b.c" gives "a.b"; a match at index 0 or no match
            ' returns search unchanged.
            If index > 0 Then Return search.Substring(0, index) Else Return search
        Else
            Return search
        End If
    End Function

#End Region

#Region " CSV "

    Public Shared Function JoinCsvString(ByVal ParamArray values() As String) As String
        ' The cast selects the IEnumerable overload; passing the String() array as it is would
        ' bind back to this ParamArray overload and call itself.
        Return JoinCsvString(DirectCast(values, IEnumerable))
    End Function

    ''' <summary>
    ''' Writes the items as one comma-separated line. Each item is cast to String and Nothing
    ''' becomes empty. Every quote is doubled, and the item is wrapped in quotes when the scan finds
    ''' a comma outside a quoted span; line breaks alone do not cause quoting. The items say "hi"
    ''' and then b,c give say ""hi"","b,c". Returns Nothing when there are no items.
    ''' </summary>
    Public Shared Function JoinCsvString(ByVal values As IEnumerable) As String
        Dim csvString As String = Nothing
        Dim first As Boolean = True
        For Each value As String In values

            If value Is Nothing Then value = String.Empty

            Dim openQuote As Boolean
            Dim specialCharFound As Boolean
            For j As Integer = 0 To value.Length - 1
                Dim character As Char = value.Chars(j)
                ' Quotes in the raw value toggle openQuote, so a comma that already sits inside a
                ' quoted span does not count.
                If character = """"c Then
                    openQuote = Not openQuote
                ElseIf Not openQuote AndAlso character = ","c Then
                    specialCharFound = True
                    Exit For
                End If
            Next

            value = value.Replace("""", """""")
            If specialCharFound Then value = """" & value & """"

            ' first, not the content of csvString, decides the separator, so leading empty items
            ' keep their place: Nothing then "x" gives ",x".
            If first Then csvString = value Else csvString &= "," & value
            first = False

        Next
        Return csvString
    End Function

    ''' <summary>
    ''' Splits text into fields in one pass, copying field characters into a buffer as long as text,
    ''' which no field can exceed. A field ends at a comma outside quotes, at LF or CR, or at the
    ''' end, so all lines land in one flat array and a CRLF pair adds an empty field. Returns
    ''' Nothing for Nothing or empty text.
    ''' </summary>
    Public Shared Function ParseCsvString(ByVal text As String) As String()
        If text IsNot Nothing AndAlso text.Length <> 0 Then

            Dim array(text.Length - 1) As Char
            Dim indexOfOpenQuote As Integer = -1
            Dim openQuote As Boolean
            Dim charArraySize As Integer

            Dim valueCount As Integer
            Dim values() As String

            Dim lastIndex As Integer = text.Length
            ' The loop runs to text.Length inclusive; that extra step reads Chr(0) and emits the
            ' last field, so "a," gives "a" and an empty last field.
            For index As Integer = 0 To lastIndex

                Dim currentChar As Char
                If index < lastIndex Then currentChar = text.Chars(index) Else currentChar = Chr(0)

                If currentChar = Chr(0) OrElse currentChar = ControlChars.Lf OrElse currentChar = ControlChars.Cr OrElse
                   (currentChar = ","c AndAlso Not openQuote) Then
                    ' The array grows by one per field, and the quote state is reset so each field
                    ' starts unquoted.
                    ReDim Preserve values(valueCount)
                    values(valueCount) = New String(array, 0, charArraySize)
                    valueCount += 1
                    charArraySize = 0
                    openQuote = False
                    indexOfOpenQuote = -1
                    Continue For
                End If

                Select Case currentChar
                    Case """"c
                        ' indexOfOpenQuote is the one position where a quote counts as a literal.
                        ' Closing at i sets it to i + 1, so a quote right after is copied and
                        ' reopens the span; opening at i sets i + 2, so an empty pair yields
                        ' nothing. For the field "a""b": the quote at 0 opens and sets 2, a is
                        ' copied, the quote at 2 closes and sets 3, the quote at 3 is copied and
                        ' reopens, b is copied, and the quote at 5 closes, giving a"b.
                        If index = indexOfOpenQuote Then
                            array(charArraySize) = currentChar
                            charArraySize += 1
                        ElseIf index > indexOfOpenQuote Then
                            indexOfOpenQuote = index + Math.IIf(openQuote, 1, 2)
                        End If
                        openQuote = Not openQuote
                    Case Else
                        array(charArraySize) = currentChar
                        charArraySize += 1
                        ' Any ordinary character clears the marker, so a later quote opens or
                        ' closes again instead of being copied.
                        indexOfOpenQuote = -1
                End Select

            Next

            Return values

        End If
    End Function

#End Region

#Region " Names & Ordinals "

    Public Overloads Shared Function GetCopyName(ByVal name As String,
                                                 ByVal nameList As StringCollection) As String
        Return GetCopyName(name, nameList, Nothing)
    End Function

    Public Overloads Shared Function GetCopyName(ByVal name As String,
                                                 ByVal names() As String) As String
        Return GetCopyName(name, names, Nothing)
    End Function

    Public Overloads Shared Function GetCopyName(ByVal name As String,
                                                 ByVal nameList As StringCollection,
                                                 ByVal ordinalConvolver As OrdinalConvolverDelegate) As String
        ' Copies the collection into an array and uses the array overload.
        Dim names(nameList.Count - 1) As String
        nameList.CopyTo(names, 0)
        Return GetCopyName(name, names, ordinalConvolver)
    End Function

    ''' <summary>
    ''' Reads any copy number already in name, then tries candidates in order until one is absent
    ''' from names, compared ignoring case. "Copy of X" continues at copy 2 of X and "Copy (n) of X"
    ''' at copy n + 1. Any other name is tried first as is, then as "Copy of X", then "Copy (2) of
    ''' X" and so on, or as the delegate builds them. "Report" with names {"Report", "Copy of
    ''' Report"} returns "Copy (2) of Report". Returns Nothing once every attempt is taken.
    ''' </summary>
    Public Overloads Shared Function GetCopyName(ByVal name As String,
                                                 ByVal names() As String,
                                                 ByVal ordinalConvolver As OrdinalConvolverDelegate) As String
        Dim baseName As String
        Dim ordinal As Integer

        ' Like follows Option Compare Text, so "copy of x" is recognised too.
        If name Like "Copy of *" Then
            ordinal = 2
            ' "Copy of " is eight characters, so position 9 is where the base name starts.
            baseName = Mid(name, 9)
        ElseIf name Like "Copy (*) of *" Then
            ' For "Copy (3) of Report", ") of " is found at position 8, Mid(name, 7, 1) is "3", so
            ' ordinal becomes 4, and the base name starts at 8 + 5 = 13, giving "Report". Val
            ' reads leading digits and gives 0 when there are none.
            Dim idx As Integer = InStr(7, name, ") of ", CompareMethod.Text)
            ordinal = CInt(Val(Mid(name, 7, idx - 7))) + 1
            baseName = Mid(name, idx + 5)
        Else
            ordinal = 0
            baseName = name
        End If

        ' If the candidates differ from each other, names holds at most names.Length of them, so
        ' names.Length + 2 attempts reach a free one.
        Dim attempts As Long = names.Length + 2
        Dim newName As String
        Dim index As Long

        Do

            ' Ordinal 0 is the plain name, 1 is "Copy of", and 2 and up carry the number in
            ' parentheses.
            If ordinal = 0 Then
                newName = baseName
            Else
                If ordinalConvolver Is Nothing Then
                    If ordinal = 1 Then
                        newName = "Copy of " & baseName
                    Else
                        newName = "Copy (" & ordinal.ToString() & ") of " & baseName
                    End If
                Else
                    newName = ordinalConvolver(baseName, ordinal)
                End If
            End If

            ' The ordinal is advanced before the lookup, so on exit newName holds the last
            ' candidate tried.
            ordinal += 1
            attempts -= 1
            index = FindCaseInsensitive(names, newName)

        Loop While index >= 0 AndAlso attempts > 0

        ' index < 0 means the last candidate was free; otherwise the attempts ran out with every
        ' candidate taken.
        If index < 0 Then
            Return newName
        Else
            Return Nothing
        End If

    End Function

    Public Overloads Shared Function GetUniqueName(ByVal baseName As String,
                                                   ByVal nameList As StringCollection) As String
        Return GetUniqueName(baseName, nameList, Nothing)
    End Function

    Public Overloads Shared Function GetUniqueName(ByVal baseName As String,
                                                   ByVal names() As String) As String
        Return GetUniqueName(baseName, names, Nothing)
    End Function

    Public Overloads Shared Function GetUniqueName(ByVal baseName As String,
                                                   ByVal nameList As StringCollection,
                                                   ByVal ordinalConvolver As OrdinalConvolverDelegate) As String
        ' Copies the collection into an array and uses the array overload.
        Dim names(nameList.Count - 1) As String
        nameList.CopyTo(names, 0)
        Return GetUniqueName(baseName, names, ordinalConvolver)
    End Function

    ''' <summary>
    ''' Tries baseName, then "baseName (2)", "baseName (3)" and so on until FindCaseInsensitive
    ''' finds no match. With a delegate, every candidate, the first included, comes from the
    ''' delegate with ordinals starting at 1. "Item" with {"Item", "item (2)"} gives "Item (3)",
    ''' because the lookup ignores case. The attempt limit and the Nothing result are the same as in
    ''' GetCopyName.
    ''' </summary>
    Public Overloads Shared Function GetUniqueName(ByVal baseName As String,
                                                   ByVal names() As String,
                                                   ByVal ordinalConvolver As OrdinalConvolverDelegate) As String
        Dim i As Integer = 0

        Dim attempts As Long = names.Length + 2
        Dim newName As String
        Dim index As Long

        Do

            If ordinalConvolver Is Nothing Then
                If i = 0 Then
                    newName = baseName
                Else
                    ' The number shown is i + 1, so the first numbered name is (2).
                    newName = baseName & " (" & (i + 1).ToString() & ")"
                End If
            Else
                newName = ordinalConvolver(baseName, i + 1)
            End If

            i += 1
            attempts -= 1
            index = FindCaseInsensitive(names, newName)

        Loop While index >= 0 AndAlso attempts > 0

        If index < 0 Then
            Return newName
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the zero-based position of the first item equal to value, or -1. = compares ignoring
    ''' case under Option Compare Text; items that are not Strings are compared through ToString,
    ''' and Nothing items are skipped. A Nothing value equals String.Empty in VB, so it matches an
    ''' empty string item.
    ''' </summary>
    Public Shared Function FindCaseInsensitive(ByVal list As IEnumerable, ByVal value As String) As Integer
        Dim index As Integer
        For Each item As Object In list
            If TypeOf item Is String AndAlso CStr(item) = value Then
                Return index
            ElseIf item IsNot Nothing AndAlso item.ToString() = value Then
                Return index
            End If
            index += 1
        Next
        Return -1
    End Function

#End Region

#Region " Conditional "

    ''' <summary>
    ''' String-typed overloads; calls to IIf inside this class, as in GetEnglishNumber and
    ''' AutoPlural, bind here. Both parts are evaluated before the call, like any argument, and this
    ''' one gives Nothing when expression is False.
    ''' </summary>
    Public Shared Function IIf(ByVal expression As Boolean, ByVal truePart As String) As String
        If expression Then Return truePart Else Return Nothing
    End Function

    Public Shared Function IIf(ByVal expression As Boolean,
                               ByVal truePart As String,
                               ByVal falsePart As String) As String
        If expression Then Return truePart Else Return falsePart
    End Function

    ''' <summary>
    ''' Zero-based pick from the list; a negative or too-large index or a Nothing list falls through
    ''' and returns Nothing. GetEnglishNumber uses it with offsets such as ones - 3.
    ''' </summary>
    Public Shared Function InlineSelect(ByVal index As Integer, ByVal ParamArray strings() As String) As String
        If strings IsNot Nothing AndAlso 0 <= index AndAlso index < strings.Length Then
            Return strings(index)
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when primaryString is Nothing or empty, since &lt;&gt; treats both alike in
    ''' VB.
    ''' </summary>
    Public Shared Function AutoSelect(ByVal primaryString As String) As String
        If primaryString <> String.Empty Then Return primaryString
    End Function

    Public Shared Function AutoSelect(ByVal primaryString As String,
                                      ByVal alternateString As String) As String
        ' alternateString is returned even when it is empty as well.
        If primaryString <> String.Empty Then
            Return primaryString
        Else
            Return alternateString
        End If
    End Function

    ''' <summary>
    ''' Returns the first non-empty string among primaryString and the alternates, in order, or
    ''' Nothing when all are empty.
    ''' </summary>
    Public Shared Function AutoSelect(ByVal primaryString As String,
                                      ByVal ParamArray alternateStrings() As String) As String
        If primaryString <> String.Empty Then
            Return primaryString
        Else
            For Each alternateString As String In alternateStrings
                If alternateString <> String.Empty Then
                    Return alternateString
                End If
            Next
        End If
    End Function

#End Region

#Region " General Conversions "

    Public Shared Function GetEnglishList(ByVal items() As String) As String
        Return GetEnglishList(Nothing, False, items)
    End Function

    Public Shared Function GetEnglishList(ByVal preamble As String,
                                          ByVal ParamArray items() As String) As String
        Return GetEnglishList(preamble, False, items)
    End Function

    Public Shared Function GetEnglishList(ByVal [or] As Boolean,
                                          ByVal ParamArray items() As String) As String
        Return GetEnglishList(Nothing, [or], items)
    End Function

    ''' <summary>
    ''' Joins all items but the last with ", ", then adds " and " or " or " before the last, with no
    ''' comma before the conjunction; a single item is returned alone. The preamble and a space go
    ''' in front only when the result is not empty. ("Found:", False, "a", "b", "c") gives "Found:
    ''' a, b and c", and Nothing or no items returns Nothing.
    ''' </summary>
    Public Shared Function GetEnglishList(ByVal preamble As String,
                                          ByVal [or] As Boolean,
                                          ByVal ParamArray items() As String) As String

        If items IsNot Nothing AndAlso items.Length > 0 Then

            ' The list is a copy of items, so removing its last element leaves the caller's array
            ' untouched.
            Dim list As New List(Of String)(items)
            Dim lastItem As String = list(list.Count - 1)
            list.RemoveAt(list.Count - 1)

            If list.Count > 0 Then _
                lastItem = String.Join(", ", list) & _
                           IIf([or], " or ", " and ") & _
                           lastItem

            If lastItem <> String.Empty AndAlso preamble <> String.Empty Then _
                lastItem = preamble & " " & lastItem

            Return lastItem

        End If
    End Function

#End Region

#Region " Number Conversions "

    Public Shared Function GetEnglishNumber(ByVal number As Integer, ByVal ordinalNotation As Boolean) As String
        ' Top-level call: zero is spelled out and no leading space is added.
        Return GetEnglishNumber(number, ordinalNotation, True, False)
    End Function

    ''' <summary>
    ''' Recursive worker: 0 to 19 come from word tables, 20 to 99 from a stem plus "ty", and larger
    ''' numbers from the count of hundreds, thousands, millions or billions followed by the spelled
    ''' remainder. Recursive calls pass allowZero False, so a zero remainder adds nothing, and
    ''' leadingIndent True, so each later piece starts with a space. 1205 gives "One Thousand Two
    ''' Hundred Five"; as an ordinal, 42 gives "Forty Second".
    ''' </summary>
    Private Shared Function GetEnglishNumber(ByVal number As Integer, ByVal ordinalNotation As Boolean, ByVal allowZero As Boolean, ByVal leadingIndent As Boolean) As String
        Select Case number
            ' The magnitude comes back with a leading space, giving for example "negative Five".
            Case Is < 0 : GetEnglishNumber = "negative" & GetEnglishNumber(System.Math.Abs(number), ordinalNotation, False, True)
            ' Only the top-level call allows zero; inside recursion a zero part returns Nothing,
            ' so "Twenty" is not followed by "Zero".
            Case 0 : GetEnglishNumber = IIf(allowZero, IIf(ordinalNotation, "zeroth", "zero"), Nothing)
            Case 1 : GetEnglishNumber = IIf(ordinalNotation, "First", "One")
            Case 2 : GetEnglishNumber = IIf(ordinalNotation, "Second", "Two")
            Case 3 : GetEnglishNumber = IIf(ordinalNotation, "Third", "Three")
            Case 4 : GetEnglishNumber = IIf(ordinalNotation, "Fourth", "Four")
            Case 5 : GetEnglishNumber = IIf(ordinalNotation, "Fifth", "Five")
            Case 6 : GetEnglishNumber = IIf(ordinalNotation, "Sixth", "Six")
            Case 7 : GetEnglishNumber = IIf(ordinalNotation, "Seventh", "Seven")
            Case 8 : GetEnglishNumber = IIf(ordinalNotation, "Eighth", "Eight")
            Case 9 : GetEnglishNumber = IIf(ordinalNotation, "Ninth", "Nine")
            Case 10 : GetEnglishNumber = IIf(ordinalNotation, "Tenth", "Ten")
            Case 11 : GetEnglishNumber = IIf(ordinalNotation, "Eleventh", "Eleven")
            Case 12 : GetEnglishNumber = IIf(ordinalNotation, "Twelfth", "Twelve")
            Case Is < 20
                ' ones - 3 indexes the stems, so 18 picks "Eigh" and becomes "Eighteen" or
                ' "Eighteenth".
                Dim ones As Integer = number Mod 10
                GetEnglishNumber = _
                    InlineSelect(ones - 3, "Thir", "Four", "Fif", "Six", "Seven", "Eigh", "Nine") & _
                    IIf(ordinalNotation, "teenth", "teen")
            Case Is < 100
                Dim tens As Integer = number \ 10
                ' tens - 2 indexes the stems, so 4 picks "For" for "Forty".
                Dim tensString As String = InlineSelect(tens - 2, "Twen", "Thir", "For", "Fif", "Six", "Seven", "Eigh", "Nine")
                Dim onesString As String = GetEnglishNumber(number - tens * 10, ordinalNotation, False, True)

                ' A zero ones part comes back as Nothing, and the tens word then takes "tieth" for
                ' ordinals, as in "Fortieth".
                If onesString IsNot Nothing AndAlso onesString.Length > 0 Then
                    GetEnglishNumber = tensString & "ty" & onesString
                Else
                    GetEnglishNumber = tensString & IIf(ordinalNotation, "tieth", "ty")
                End If
            Case Else
                Dim exponent As Integer
                ' exponent is the power of ten that splits the number: hundreds below 1,000,
                ' thousands below a million, then millions and billions.
                Select Case number
                    Case Is < 1000 : exponent = 2
                    Case Is < 1000000 : exponent = 3
                    Case Is < 1000000000 : exponent = 6
                    Case Else : exponent = 9
                End Select

                Dim partitioner As Integer = System.Math.Pow(10, exponent)
                Dim firstPart As Integer = number \ partitioner
                Dim secondPart As Integer = number - firstPart * partitioner

                Dim firstString As String = GetEnglishNumber(firstPart, False, False, False)
                ' exponent - 2 maps 2, 3, 6 and 9 to indexes 0, 1, 4 and 7, which hold the scale
                ' words; the empty entries fill the indexes between.
                Dim secondString As String = firstString & _
                    InlineSelect(exponent - 2, " Hundred", " Thousand", "", "", " Million", "", "", " Billion")

                ' An ordinal with nothing left over ends the scale word in "th", as in "Three
                ' Hundredth"; otherwise the remainder carries the ordinal form.
                If ordinalNotation AndAlso secondPart = 0 _
                    Then GetEnglishNumber = secondString & "th" _
                    Else GetEnglishNumber = secondString & GetEnglishNumber(secondPart, ordinalNotation, False, True)
        End Select

        ' Adds the space for inner pieces unless one is already there; AscW 32 is the space
        ' character.
        If leadingIndent AndAlso GetEnglishNumber IsNot Nothing AndAlso GetEnglishNumber.Length > 0 AndAlso AscW(Left(GetEnglishNumber, 1)) <> 32 Then _
            GetEnglishNumber = " " & GetEnglishNumber

    End Function

#End Region

#Region " Roman Numerals "

    ''' <summary>
    ''' Builds the numeral digit by digit from the highest place down. A digit d at place e uses
    ''' roman_1(e) for one, roman_5(e) for five and roman_1(e + 1) for ten: up to 3 repeats the one,
    ''' 4 and 5 put the one before the five, 6 to 8 follow the five with ones, and 9 is one before
    ''' ten. From place 3 up the tables use lowercase letters, so 4000 gives "Mv", and 1994 gives
    ''' "MCMXCIV". Negative input returns "underflow" and 0 returns Nothing.
    ''' </summary>
    Public Shared Function GetRomanNumerals(ByVal number As Integer) As String
        If number < 0 Then Return "underflow"

        Dim romanNumerals As String = Nothing

        If number > 0 Then
            Dim roman_1() As Char = New Char() {"I"c, "X"c, "C"c, "M"c, "x"c, "c"c, "m"c}
            Dim roman_5() As Char = New Char() {"V"c, "L"c, "D"c, "v"c, "l"c, "d"c}

            ' The estimate can be one above the highest digit place; that place then has
            ' coefficient 0 and adds nothing. For 9: Fix(ln 9) = 2, 2 / ln 10 ≈ 0.87, CInt gives
            ' 1, place 1 adds nothing and place 0 adds "IX".
            Dim exponent As Integer = CInt(Fix(System.Math.Log(number)) / System.Math.Log(10))
            Do While exponent >= 0
                Dim partitioner As Integer = System.Math.Pow(10, exponent)
                Dim coefficient As Integer = number \ partitioner

                ' Returns "overflow" once the place is beyond the tables, or at place 6 when the
                ' digit would need roman_5(6) or roman_1(7).
                If roman_5.Length < exponent Or _
                   (exponent = roman_5.Length AndAlso coefficient > 3) _
                    Then Return "overflow"

                Select Case coefficient
                    Case Is <= 3 : romanNumerals &= New String(roman_1(exponent), coefficient)
                    Case Is <= 5 : romanNumerals &= New String(roman_1(exponent), 5 - coefficient) & roman_5(exponent)
                    Case Is <= 8 : romanNumerals &= roman_5(exponent) & New String(roman_1(exponent), coefficient - 5)
                    Case Else : romanNumerals &= roman_1(exponent) & roman_1(exponent + 1)
                End Select

                ' Removes this place's value so the next pass sees only the lower digits.
                number -= coefficient * partitioner
                exponent -= 1
            Loop
        End If

        Return romanNumerals

    End Function

#End Region

#Region " General String Manipulations "

    Public Shared Function Substitute(ByVal text As String,
                                      ByVal map As NameValueCollection) As String
        Return Substitute(text, map, False)
    End Function

    ''' <summary>
    ''' Replaces each key with its value, or each value with its key when reverse is True, one pair
    ''' at a time in collection order, so a later pair also acts on text produced by an earlier one.
    ''' String.Replace is case-sensitive regardless of Option Compare Text.
    ''' </summary>
    Public Shared Function Substitute(ByVal text As String,
                                      ByVal map As NameValueCollection,
                                      ByVal reverse As Boolean) As String
        If text IsNot Nothing AndAlso map IsNot Nothing Then

            For i As Integer = 0 To map.Count - 1
                Dim key As String = map.GetKey(i)
                Dim value As String = map(i)
                If Not reverse Then
                    text = text.Replace(key, value)
                Else
                    text = text.Replace(value, key)
                End If
            Next

            Return text

        Else
            Return text
        End If
    End Function

    ''' <summary>
    ''' Removes every occurrence of each listed character; the match is case-sensitive, so "A" stays
    ''' when "a" is stripped.
    ''' </summary>
    Public Shared Function Strip(ByVal text As String,
                                  ByVal ParamArray chars() As Char) As String
        If text IsNot Nothing AndAlso chars IsNot Nothing Then
            For i As Integer = 0 To chars.Length - 1
                text = text.Replace(chars(i), "")
            Next
            Return text
        Else
            Return text
        End If
    End Function

    ''' <summary>
    ''' Removes the substrings in order, so a later one can match text joined by an earlier removal:
    ''' stripping "b" and then "ac" from "abc" leaves "".
    ''' </summary>
    Public Shared Function Strip(ByVal text As String,
                                  ByVal ParamArray substrings() As String) As String
        If text IsNot Nothing AndAlso substrings IsNot Nothing Then
            For i As Integer = 0 To substrings.Length - 1
                text = text.Replace(substrings(i), "")
            Next
            Return text
        Else
            Return text
        End If
    End Function

#End Region

#Region " Join & Auto-Pluralization "

    ''' <summary>
    ''' Trims each value and removes one leading and one trailing delimiter, compared ignoring case,
    ''' then joins the non-empty pieces, so no doubled or edge delimiters appear. AutoJoin("/",
    ''' "a/", " /b", "") gives "a/b". With an empty delimiter the pieces are only trimmed and
    ''' concatenated.
    ''' </summary>
    Public Shared Function AutoJoin(ByVal delimiter As String,
                                    ByVal ParamArray values() As String) As String
        Dim fullString As String = String.Empty

        For Each subString As String In values

            subString = Trim(subString)

            If delimiter <> String.Empty Then
                If StartsWith(subString, delimiter) Then subString = TrimPrefix(subString, delimiter)
                If EndsWith(subString, delimiter) Then subString = TrimSuffix(subString, delimiter)
            End If

            If subString <> String.Empty Then
                If fullString <> String.Empty Then
                    fullString &= (delimiter & subString)
                Else
                    fullString &= subString
                End If
            End If

        Next

        Return fullString
    End Function

    Public Shared Function AutoPlural(ByVal item As String, ByVal count As Integer) As String
        ' Count not shown, so ("city", 2) gives just "cities".
        Return AutoPlural(item, count, False)
    End Function

    ''' <summary>
    ''' Count 1 keeps the singular; every other count, including 0, gets the plural. A "y" after a
    ''' consonant becomes "ies"; the "y" test uses String.EndsWith, which is case-sensitive.
    ''' Example: ("file", 3, True) gives "3 files".
    ''' </summary>
    Public Shared Function AutoPlural(ByVal item As String, ByVal count As Integer,
                                      ByVal showCount As Boolean) As String
        ' With showCount False the format has no {0}, so String.Format ignores the count argument.
        Dim countFormatString As String = IIf(showCount, "{0} ", String.Empty)
        If count = 1 Then
            Return String.Format(countFormatString & "{1}", count, item)
        ElseIf Not item.EndsWith("y") OrElse item.Length > 1 AndAlso "aeiou".IndexOf(item(item.Length - 2)) >= 0 Then
            Return String.Format(countFormatString & "{1}s", count, item)
        Else
            Return String.Format(countFormatString & "{1}ies", count, TrimSuffix(item, "y"))
        End If
    End Function

    ''' <summary>
    ''' Always shows the count and picks the form given; only 1 is singular, so ("child",
    ''' "children", 2) gives "2 children".
    ''' </summary>
    Public Shared Function AutoPlural(ByVal singular As String, ByVal plural As String, ByVal count As Integer) As String
        Return String.Format("{0} {1}", count, IIf(count = 1, singular, plural))
    End Function

#End Region

#Region " Look-Up IDs "

    ''' <summary>
    ''' Combines the clock's ticks, masked to the low 31 bits so they fit a non-negative Integer,
    ''' with a value from the shared generator, and passes both to Convert.ToHexQuartets.
    ''' </summary>
    Public Shared Function GetUniqueId() As String
        Dim nums(1) As Integer
        nums(0) = (DateTime.Now.Ticks And 2147483647)
        nums(1) = sRandom.Next()
        Return Convert.ToHexQuartets(nums)
    End Function

#End Region

#Region " List Merge "

    ''' <summary>
    ''' The first non-Nothing list seeds a copy, and each later list is combined into it, matching
    ''' ignoring case through FindCaseInsensitive. A union appends items not yet present; an
    ''' intersection keeps only entries also found in the later list. Nothing lists are skipped, and
    ''' the result is Nothing when every list is Nothing. Union of {"a", "B"} and {"b", "c"} gives
    ''' {"a", "B", "c"}; intersection gives {"B"}.
    ''' </summary>
    Public Overloads Shared Function MergeLists(ByVal intersect As Boolean, ByVal ParamArray lists() As List(Of String)) As List(Of String)

        Dim mergedList As List(Of String)

        ' Process each sub-list

        For Each list As List(Of String) In lists

            ' If the sub-list is not defined, skip it

            If list IsNot Nothing Then

                If mergedList Is Nothing Then

                    ' If the master list is not defined, initialize it with the contents of this sub-list

                    mergedList = New List(Of String)(list)

                ElseIf Not intersect Then

                    ' If doing a union, add any items in the list that are not already in the master list

                    For Each item As String In list
                        ' Items appended earlier in this loop are searched too, so repeats within
                        ' list are added once.
                        If FindCaseInsensitive(mergedList, item) < 0 Then mergedList.Add(item)
                    Next

                ElseIf mergedList.Count > 0 Then

                    ' If doing an intersect, only keep those items that appear in both lists

                    Dim found As Boolean = False
                    ' Flags are indexed by position in mergedList; FindCaseInsensitive returns
                    ' only the first match, so of two entries equal but for case only the first
                    ' can be kept.
                    Dim matches(mergedList.Count - 1) As Boolean : System.Array.Clear(matches, 0, mergedList.Count - 1)

                    For Each item As String In list
                        Dim index As Integer = FindCaseInsensitive(mergedList, item)
                        If index >= 0 Then
                            matches(index) = True
                            found = True
                        End If
                    Next

                    ' Removal runs from the end so the indexes still to check do not shift. Once
                    ' the merged list is empty, the Count > 0 test above skips every later list.
                    If found Then
                        For i As Integer = mergedList.Count - 1 To 0 Step -1
                            If Not matches(i) Then mergedList.RemoveAt(i)
                        Next
                    Else
                        mergedList.Clear()
                    End If

                End If

            End If

        Next

        Return mergedList

    End Function

#End Region

#Region " String Search "

    Public Overloads Shared Function Contains(ByVal text As String, ByVal ParamArray strings() As String) As Boolean
        ' True when text equals any of strings, ignoring case; a membership test, not a substring
        ' search.
        Return (IndexOf(text, strings) >= 0)
    End Function

    Public Overloads Shared Function Contains(ByVal text As String, ByVal ParamArray chars() As Char) As Boolean
        ' True when any of chars occurs in text.
        Return (IndexOf(text, chars) >= 0)
    End Function

    ''' <summary>
    ''' Returns the index in strings of the first entry equal to text under Option Compare Text, or
    ''' -1: IndexOf("YES", "no", "yes") gives 1.
    ''' </summary>
    Public Overloads Shared Function IndexOf(ByVal text As String, ByVal ParamArray strings() As String) As Integer
        If strings IsNot Nothing AndAlso strings.Length > 0 Then
            For index As Integer = 0 To strings.Length - 1
                If strings(index) = text Then Return index
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Returns the index in Chars, not in text, of the first listed character found in text, or -1:
    ''' IndexOf("abc", "x"c, "c"c) gives 1.
    ''' </summary>
    Public Overloads Shared Function IndexOf(ByVal text As String, ByVal ParamArray Chars() As Char) As Integer
        If Chars IsNot Nothing AndAlso Chars.Length > 0 Then
            For index As Integer = 0 To Chars.Length - 1
                If text.Contains(Chars(index)) Then Return index
            Next
        End If
        Return -1
    End Function

#End Region

#Region " List Updating "

    ''' <summary>
    ''' Adds or removes item so its presence in list matches value, returning True only when the
    ''' list changed. Contains and Remove use the list's default case-sensitive comparison, and
    ''' Remove drops only the first copy. A Nothing list returns False.
    ''' </summary>
    Public Shared Function UpdateList(ByVal list As List(Of String), ByVal item As String, ByVal value As Boolean) As Boolean
        If list IsNot Nothing AndAlso list.Contains(item) <> value Then
            If value Then
                list.Add(item)
            Else
                list.Remove(item)
            End If
            Return True
        End If
    End Function

#End Region

#Region " String Shortening "

    Public Shared Function ShortenWithEllipsis(ByVal text As String, ByVal length As Integer) As String
        ' Places the cut two thirds of the way into the allowed length.
        Return ShortenWithEllipsis(text, length, 2 / 3)
    End Function

    ''' <summary>
    ''' Returns text unchanged when it fits. Otherwise it keeps length * position characters from
    ''' the start, adds "…" and fills the rest of length from the end, so the result is exactly
    ''' length characters. For 20 characters and length 10: 10 * 2/3 ≈ 6.67 becomes 7, the head plus
    ''' "…" is 8, and the last 2 characters follow.
    ''' </summary>
    Public Shared Function ShortenWithEllipsis(ByVal text As String, ByVal length As Integer, ByVal position As Double) As String

        Dim actualLength As Integer = text.Length
        If actualLength <= length Then Return text

        ' The Double count is converted to Integer by rounding to nearest, halves to even.
        Dim firstPart As String = text.Substring(0, length * position) & "…"

        Dim secondLength As Integer = length - firstPart.Length
        Dim secondPart As String = text.Substring(text.Length - secondLength, secondLength)

        Return firstPart & secondPart

    End Function

#End Region

#End Region

End Class

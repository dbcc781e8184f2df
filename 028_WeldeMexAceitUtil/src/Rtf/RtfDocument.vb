' Holds an RTF document as an ordered list of sections (formatted text, raw RTF or tables) plus
' one shared font table that the sections' font numbers index, and renders the whole thing through
' RichText. The Add methods insert sections at a requested position or append them, and set
' IsModified when sections are added. AddRichText and AddDocument first merge foreign fonts with
' MergeFontTable and then remap \f numbers through the map it returns. Incoming RTF is read by
' GetNextRTFPiece, a tokenizer that advances a 1-based cursor and a brace depth passed by
' reference, and the header, font and translation routines all drive it. Output is built as a list
' of string fragments by WriteHeader, WriteText, WriteTable and WriteRowDefinition, then joined.
' Option Compare Text makes the string comparisons and Select Case matches on control words
' case-insensitive.
Option Compare Text

Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Namespace Rtf

''' <summary>
''' Sections render in list order, and every section's FontNumber is an index into the one Fonts
''' table held here.
''' </summary>
Public Class RtfDocument

#Region " Constants "
    ''' <summary>
    ''' Sentinel meaning "leave as is" for font size, font number and indents; a negative Index
    ''' passed to the Add methods means append at the end.
    ''' </summary>
    Public Const VALUE_NOT_SET As Integer = -1

    ' Document Header
    Private Const RTF_HEADER As String = "\rtf1\ansi"
    ''' <summary>
    ''' The leading semicolon gives colour index 0 as the automatic colour, so black is index 1.
    ''' </summary>
    Private Const RTF_COLOR_TABLE As String = "{\colortbl;\red0\green0\blue0;}"

    ' Paragraph Formatting
    Private Const PARAGRAPH_END As String = "\par"
    Private Const PARAGRAPH_RESET As String = "\pard"
    Private Const PARAGRAPH_ALIGN_LEFT As String = "\ql"
    Private Const PARAGRAPH_ALIGN_RIGHT As String = "\qr"
    Private Const PARAGRAPH_ALIGN_CENTER As String = "\qc"
    Private Const PARAGRAPH_IN_TABLE As String = "\intbl"
    Private Const PARAGRAPH_INDENT_LEFT As String = "\li"
    Private Const PARAGRAPH_INDENT_RIGHT As String = "\ri"

    'Font Formatting
    Private Const FONTTABLE_START As String = "\fonttbl"
    Private Const FONTNUMBER_START As String = "\f"
    Private Const FONTSIZE_START As String = "\fs"
    Private Const FONT_DEFAULT As String = "\deff"
    Private Const RESET_FORMATTING As String = "\plain"
    Private Const BOLD_START As String = "\b"
    Private Const BOLD_STOP As String = "\b0"
    Private Const UNDERLINE_START As String = "\ul"
    Private Const UNDERLINE_STOP As String = "\ul0"
    Private Const ITALIC_START As String = "\i"
    Private Const ITALIC_STOP As String = "\i0"

    'Default Formatting Values
    Private Const DEFAULT_ALIGNMENT As Integer = 1
    Private Const DEFAULT_FONT_NAME As String = "Times New Roman"
    Private Const DEFAULT_FONT_FAMILY As String = "\froman"
    Private Const DEFAULT_FONT_SIZE As Integer = 10

    ' Cell Formatting
    Private Const BORDER_SINGLE As String = "\brdrs"
    Private Const BORDER_DOUBLE As String = "\brdrdb"
    Private Const BORDER_THICK As String = "\brdrth"
    Private Const BORDER_WIDTH As String = "\brdrw"
    ''' <summary>
    ''' Numbers appended after \brdrw, which RTF reads in twips: single and double borders get 10
    ''' and thick borders get 20.
    ''' </summary>
    Private Const BORDER_SINGLE_THICKNESS As String = "10"
    Private Const BORDER_DOUBLE_THICKNESS As String = "10"
    Private Const BORDER_THICK_THICKNESS As String = "20"

    ''' <summary>
    ''' \trgaph0 sets a zero gap between cells; the constant has no trailing space because the next
    ''' fragment written always starts with a backslash.
    ''' </summary>
    Private Const ROW_START As String = "\trowd \trgaph0"
    Private Const ROW_END As String = "\row"
    Private Const ROW_HEIGHT As String = "\trrh"
    Private Const CELL_WIDTH As String = "\cellx"
    Private Const CELL_ALIGN_TOP As String = "\clvertalt"
    Private Const CELL_ALIGN_CENTER As String = "\clvertalc"
    Private Const CELL_ALIGN_BOTTOM As String = "\clvertalb"
    Private Const CELL_FIT As String = "\clfittext"
    Private Const CELL_SHADING As String = "\clshdng"
    Private Const CELL_END As String = "\cell"
    Private Const CELL_BORDER_TOP As String = "\clbrdrt"
    Private Const CELL_BORDER_LEFT As String = "\clbrdrl"
    Private Const CELL_BORDER_RIGHT As String = "\clbrdrr"
    Private Const CELL_BORDER_BOTTOM As String = "\clbrdrb"
    ''' <summary>
    ''' Nested-table codes: cells and rows at depth 2 or more end with \nestcell and \nestrow, and
    ''' \itap gives each paragraph's nesting depth.
    ''' </summary>
    Private Const NESTED_ROW_END As String = "\nestrow"
    Private Const NESTED_START_DEFINITION As String = "\nesttableprops"
    Private Const NESTED_CELL_END As String = "\nestcell"
    Private Const NESTED_LEVEL As String = "\itap"

    ' Pictures
    Private Const PICTURE_START As String = "{\pict"
    Private Const PICTURE_PNG As String = "\pngblip"
    Private Const PICTURE_WIDTH As String = "\picw"
    Private Const PICTURE_HEIGHT As String = "\pich"
    Private Const PICTURE_GOAL_WIDTH As String = "\picwgoal"
    Private Const PICTURE_GOAL_HEIGHT As String = "\pichgoal"
    Private Const PICTURE_END As String = "}"
#End Region

#Region " Private Data "
    ''' <summary>
    ''' Owned table of font names; MergeFontTable and AddText append to it, and WriteHeader fills it
    ''' with the default font when it is empty.
    ''' </summary>
    Private mFonts As RtfFonts
    Private mSections As RtfSections
    ''' <summary>
    ''' Every mutating method sets this to True; nothing in this class clears it, so callers reset
    ''' it through IsModified.
    ''' </summary>
    Private mIsModified As Boolean
#End Region

#Region " Constructors "
    ''' <summary>
    ''' A new document starts out marked as modified, with empty font and section lists.
    ''' </summary>
    Public Sub New()
        Me.mFonts = New RtfFonts
        Me.mSections = New RtfSections
        Me.mIsModified = True
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property Fonts As RtfFonts
        Get
            Return Me.mFonts
        End Get
    End Property

    Public ReadOnly Property Sections As RtfSections
        Get
            Return Me.mSections
        End Get
    End Property

    Public Property IsModified As Boolean
        Get
            Return Me.mIsModified
        End Get
        Set(value As Boolean)
            Me.mIsModified = value
        End Set
    End Property

    ''' <summary>
    ''' Only sections are counted, so a document that still has fonts but no sections reports empty.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return (Me.mSections.Count = 0)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on every read: opening brace, header, each section by type, then a final \par and
    ''' closing brace. Reading it can add the default font to Fonts through WriteHeader when the
    ''' table is empty.
    ''' </summary>
    Public ReadOnly Property RichText As String
        Get
            Dim RtfList As New List(Of String)
            Dim FontNumber As Integer

            RtfList.Add("{")
            Me.WriteHeader(RtfList, Me.Fonts)
            For FontNumber = 0 To Me.Sections.Count - 1
                ' A section whose type matches none of the three cases writes nothing.
                Select Case Me.Sections(FontNumber).SectionType
                    Case SectionTypeEnum.rtfSecTypeRawRTF
                        RtfList.Add(Me.Sections(FontNumber).Text)
                    Case SectionTypeEnum.rtfSecTypeTable
                        Me.WriteTable(Me.Sections(FontNumber), RtfList)
                    Case SectionTypeEnum.rtfSecTypeText
                        Me.WriteText(Me.Sections(FontNumber), RtfList)
                End Select
            Next
            RtfList.Add("\par}")

            ' Fragments are joined with no separator, so each writer adds its own spaces after
            ' control words.
            Return String.Join(String.Empty, RtfList.ToArray)
        End Get
    End Property
#End Region

#Region " Public Functions "
    ''' <summary>
    ''' Adds one text section at Index, or at the end when Index is negative, and returns the Index
    ''' reported by the new section. Attributes left at their defaults stay "not set", so the
    ''' section inherits whatever formatting precedes it in the output. A font name already in the
    ''' table is reused by position; otherwise it is appended. For example, with Fonts = [Times New
    ''' Roman], FontName "Arial" is added and the section gets FontNumber 1.
    ''' </summary>
    Public Function AddText(ByRef Text As String, _
                            Optional Bold As ValueSettingEnum = ValueSettingEnum.rtfValueNotSet, _
                            Optional Italic As ValueSettingEnum = ValueSettingEnum.rtfValueNotSet, _
                            Optional Underline As ValueSettingEnum = ValueSettingEnum.rtfValueNotSet, _
                            Optional FontSize As Single = VALUE_NOT_SET, _
                            Optional ByRef FontName As String = Nothing, _
                            Optional Alignment As HorizontalAlignmentEnum = HorizontalAlignmentEnum.rtfAlignNone, _
                            Optional LeftIndent As Integer = VALUE_NOT_SET, _
                            Optional RightIndent As Integer = VALUE_NOT_SET, _
                            Optional Index As Integer = VALUE_NOT_SET) As Integer
        Dim NewSection As RtfSection
        Dim FontNumber As Integer

        If Index < 0 Then Index = Me.mSections.Count

        NewSection = Me.mSections.Add(Nothing, Index)
        With NewSection
            .Text = Text
            .Bold = Bold
            .Italic = Italic
            .Underline = Underline
            .Alignment = Alignment
            .LeftIndent = LeftIndent
            .RightIndent = RightIndent
            .SectionType = SectionTypeEnum.rtfSecTypeText
            ' A zero or negative size leaves the section's FontSize at whatever RtfSection starts
            ' with.
            If FontSize > 0 Then .FontSize = FontSize

            If FontName <> Nothing Then
                FontNumber = Me.mFonts.IndexOf(FontName)
                If FontNumber >= 0 Then
                    .FontNumber = FontNumber
                Else
                    Me.mFonts.Add(FontName)
                    .FontNumber = Me.mFonts.Count - 1
                End If
            Else
                ' Without a name, the section takes the table's DefaultFont number.
                .FontNumber = Me.mFonts.DefaultFont
            End If
        End With

        Me.mIsModified = True
        Return NewSection.Index
    End Function

    ''' <summary>
    ''' Stores the given table in a new table section at Index (or appended); fonts inside the
    ''' table's cells are not merged or remapped here.
    ''' </summary>
    Public Function AddTable(ByRef Table As RtfTable, Optional Index As Integer = -1) As Integer
        Dim NewSection As RtfSection

        If Index < 0 Then Index = Me.mSections.Count

        NewSection = Me.mSections.Add(Nothing, Index)
        With NewSection
            .Table = Table
            .SectionType = SectionTypeEnum.rtfSecTypeTable
        End With

        Me.mIsModified = True
        Return NewSection.Index
    End Function

    ''' <summary>
    ''' Three modes. rtfTranslateNone stores the string verbatim as a raw section, but only when it
    ''' is non-empty. rtfTranslateFonts merges the source's font table, rewrites its \f codes and
    ''' keeps only the body as one raw section. rtfTranslateAll parses the body into text sections
    ''' carrying bold, italic, underline, font, size, alignment and indents. When sections are
    ''' added, the result is the index of the first new one; VALUE_NOT_SET is returned when nothing
    ''' is left after stripping line breaks.
    ''' </summary>
    Public Function AddRichText(ByRef RichText As String, TranslateMode As TranslationModeEnum, Optional Index As Integer = VALUE_NOT_SET) As Integer
        Dim NewSection As RtfSection
        Dim NewSecStart As Integer
        Dim ReturnValue As Integer

        If Index < 0 Then Index = Me.mSections.Count

        If TranslateMode = TranslationModeEnum.rtfTranslateNone Then
            If Len(RichText) > 0 Then
                Me.mIsModified = True
                NewSection = Me.mSections.Add(Nothing, Index)
                With NewSection
                    .Text = RichText
                    .SectionType = SectionTypeEnum.rtfSecTypeRawRTF
                    Return .Index
                End With
            End If
        Else

            Dim OpenFile As String
            Dim NewFonts As RtfFonts
            Dim NewFontMap() As Integer
            Dim NewSecs As RtfSections

            ' Line breaks are removed first because the tokenizer treats CR and LF as ordinary
            ' characters, which would otherwise end up inside text pieces and control words.
            OpenFile = Me.StripLineBreaks(RichText)
            If Len(OpenFile) = 0 Then Return VALUE_NOT_SET

            ' ReadHeaderInfo replaces NewFonts with a fresh table filled from the source's
            ' \fonttbl, with each name placed by its \f number.
            Me.ReadHeaderInfo(OpenFile, NewFonts)
            If NewFonts.Count > 0 Then
                ' NewFontMap maps each source font number to its position in this document's
                ' table.
                NewFontMap = Me.MergeFontTable(NewFonts)
            End If

            If TranslateMode = TranslationModeEnum.rtfTranslateFonts Then

                ' Every \fN in the working copy is rewritten, the header's own font table
                ' included; ExtractDocument then drops that header.
                If NewFonts.Count > 0 Then OpenFile = Me.ReassignFontNumbers(OpenFile, NewFontMap)

                Me.mIsModified = True
                NewSection = Me.mSections.Add(Nothing, Index)
                With NewSection
                    ' ExtractDocument prefixes the body with \pard\plain, so the raw section
                    ' starts from reset paragraph and character formatting.
                    .Text = Me.ExtractDocument(OpenFile)
                    .SectionType = SectionTypeEnum.rtfSecTypeRawRTF
                    Return .Index
                End With

            ElseIf TranslateMode = TranslationModeEnum.rtfTranslateAll Then

                ' Passing False makes the parser skip the source header through FindEndOfHeader
                ' before reading pieces.
                NewSecs = Me.TranslateRTFToSections(OpenFile, NewFontMap, False)

                NewSecStart = VALUE_NOT_SET

                ' Parsed sections go in at Index, Index+1, and so on, which keeps them in source
                ' order.
                For loop1 As Integer = 0 To NewSecs.Count - 1
                    NewSection = NewSecs(loop1)
                    Me.mSections.Add(NewSection, Index + loop1)
                    ' Only the first inserted section's index is kept; IsModified is set only if
                    ' at least one section was produced.
                    If NewSecStart < 0 Then
                        NewSecStart = NewSection.Index
                        Me.mIsModified = True
                    End If
                Next

                Return NewSecStart

            End If
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Appends or inserts all sections of another document, starting at Index, and returns that
    ''' starting Index (VALUE_NOT_SET when the source has no sections). Its fonts are merged first,
    ''' and the copies' font numbers are then remapped. LeftIndent is added to each section's
    ''' indent: with LeftIndent 360, an unset indent becomes 360 and an indent of 200 becomes 560. A
    ''' zero LeftIndent leaves unset indents unset.
    ''' </summary>
    Public Function AddDocument(ByRef Document As RtfDocument, Optional LeftIndent As Integer = 0, Optional Index As Integer = VALUE_NOT_SET) As Integer
        Dim FontMap() As Integer
        Dim SecFirst As Integer

        If Index < 0 Then Index = Me.mSections.Count

        If Document.Fonts.Count > 0 Then
            FontMap = Me.MergeFontTable(Document.Fonts)
        End If

        SecFirst = IIf(Document.Sections.Count > 0, Index, VALUE_NOT_SET)
        For SecNew As Integer = 0 To Document.Sections.Count - 1
            ' Each source section is inserted at Index plus its own position, and the changes
            ' below are made on the object returned by Add.
            With Me.mSections.Add(Document.Sections(SecNew).Clone, Index + SecNew)
                If .LeftIndent = VALUE_NOT_SET Then
                    If LeftIndent <> 0 Then .LeftIndent = LeftIndent
                Else
                    .LeftIndent = .LeftIndent + LeftIndent
                End If

                If Document.Fonts.Count > 0 Then

                    ' Sections without a font number keep inheriting and are not looked up in the
                    ' map.
                    If .FontNumber <> VALUE_NOT_SET Then
                        .FontNumber = FontMap(.FontNumber)
                    End If

                    Select Case .SectionType
                        Case SectionTypeEnum.rtfSecTypeRawRTF
                            ' In raw RTF sections, the \fN codes inside the text are rewritten
                            ' through the same map.
                            .Text = Me.ReassignFontNumbers(.Text, FontMap)
                        Case SectionTypeEnum.rtfSecTypeTable
                            With .Table
                                For RowIdx As Integer = 0 To .RowCount - 1
                                    For ColIdx As Integer = 0 To .ColumnCount - 1
                                        ' In table cells only each cell section's FontNumber is
                                        ' remapped; the text inside the cells is not scanned.
                                        With .Cell(RowIdx, ColIdx).Section
                                            If .FontNumber <> VALUE_NOT_SET Then
                                                .FontNumber = FontMap(.FontNumber)
                                            End If
                                        End With
                                    Next ColIdx
                                Next RowIdx
                            End With
                    End Select
                End If
            End With
        Next SecNew

        Me.mIsModified = True
        Return SecFirst
    End Function

    ''' <summary>
    ''' Saves the bitmap as PNG into memory, hex-encodes it, wraps it in {\pict\pngblip ...} with
    ''' goal sizes in twips, and appends it as a raw section. The pixel size is converted using the
    ''' screen DPI from ToTwips: a 150-pixel-wide image at 96 DPI gets \picwgoal2250.
    ''' </summary>
    Public Function AddPicture(bitmap As Bitmap) As Integer
        Dim pixelSize As SizeF = Me.ToTwips(bitmap.Size)
        Dim data As New MemoryStream
        bitmap.Save(data, Imaging.ImageFormat.Png)
        Dim picRtf As New System.Text.StringBuilder
        With picRtf
            .Append(PICTURE_START)
            .Append(PICTURE_PNG)
            .Append(PICTURE_GOAL_WIDTH & pixelSize.Width)
            .Append(PICTURE_GOAL_HEIGHT & pixelSize.Height)
            .AppendLine()
            ' The hex body starts on its own line and is broken every 60 bytes by ToBase16String.
            .Append(Me.ToBase16String(data.ToArray))
            .AppendLine("}")
        End With
        Return Me.AddRichText(picRtf.ToString, TranslationModeEnum.rtfTranslateNone)
    End Function

    ''' <summary>
    ''' Empties both sections and fonts; the next RichText call puts the default font back into the
    ''' table.
    ''' </summary>
    Public Sub Clear()
        Me.mSections.Clear()
        Me.mFonts.Clear()
        Me.mIsModified = True
    End Sub
#End Region

#Region " Private Functions "
    ''' <summary>
    ''' Returns an array indexed by the source font number whose values are positions in this
    ''' document's table. Names already present are reused, and new names are appended. Example:
    ''' source [Arial, Courier New] merged into [Times New Roman, Courier New] appends Arial at 2
    ''' and returns {2, 1}. Source slots with an empty name are skipped and keep the array's default
    ''' value of 0.
    ''' </summary>
    Private Function MergeFontTable(ByRef Fonts As RtfFonts) As Integer()
        Dim FontMap(Fonts.Count - 1) As Integer
        Dim TargetIdx As Integer

        For SourceIdx As Integer = 0 To Fonts.Count - 1
            If Len(Fonts(SourceIdx)) > 0 Then
                TargetIdx = Me.mFonts.IndexOf(Fonts(SourceIdx))
                If TargetIdx < 0 Then
                    Me.mFonts.Add(Fonts(SourceIdx))
                    TargetIdx = Me.mFonts.Count - 1
                End If
                FontMap(SourceIdx) = TargetIdx
            End If
        Next

        Return FontMap
    End Function

    ''' <summary>
    ''' Walks the body piece by piece, tracking the current bold, italic, underline, font, size,
    ''' alignment and indents. Each text piece becomes a text section holding a snapshot of that
    ''' state, and each \par becomes a section whose text is a single line feed. Font numbers are
    ''' translated through FontMap, and \fs values are halved into points: \fs21 gives 10.5, which
    ''' CInt rounds to even, giving 10.
    ''' </summary>
    Private Function TranslateRTFToSections(ByRef RichText As String, ByRef FontMap() As Integer, Optional IsDocumentSectionOnly As Boolean = False) As RtfSections
        Dim DocHdrEnd As Integer
        Dim RtfType As PieceTypeEnum
        Dim RtfAlign As HorizontalAlignmentEnum
        Dim RtfBold As ValueSettingEnum = Nothing
        Dim RtfFontNumber As Integer
        Dim RtfFontSize As Integer
        Dim RtfItalic As ValueSettingEnum
        Dim RtfUnderline As ValueSettingEnum
        Dim RtfPiece As String
        Dim DocCursor As Integer
        Dim RtfLeftIndent As Integer
        Dim RtfRightIndent As Integer
        Dim SearchLevel As Integer
        Dim Sections As New RtfSections

        ' Return Nothing if no RTF is passed to this method
        If Len(RichText) = 0 Then Return Nothing

        ' In the GetNextRTFPiece calls below, DocHdrEnd is passed as the read cursor and DocCursor
        ' as the brace depth, which starts at 1 as though inside the outer group.
        DocCursor = 1

        ' When the input is only a body, reading starts at position 1 and a closing brace is
        ' appended so that depth reaches 0 at the end. Because RichText is ByRef, the caller's
        ' string receives that brace.
        If IsDocumentSectionOnly = True Then
            DocHdrEnd = 1
            RichText = RichText & "}"
        Else
            DocHdrEnd = Me.FindEndOfHeader(RichText)
        End If

        ' Everything starts as "not set"; bold, italic and underline start at their enum defaults.
        RtfAlign = HorizontalAlignmentEnum.rtfAlignNone
        RtfFontSize = VALUE_NOT_SET
        RtfFontNumber = VALUE_NOT_SET
        RtfLeftIndent = VALUE_NOT_SET
        RtfRightIndent = VALUE_NOT_SET

        Do

            ' After a \pict piece, one read is made in search mode, which jumps brace to brace
            ' until the depth drops back to SearchLevel. The picture's data is skipped, and the
            ' mode is then cleared.
            If SearchLevel > 0 Then
                Me.GetNextRTFPiece(RtfPiece, RtfType, RichText, DocHdrEnd, DocCursor, SearchLevel)
                SearchLevel = 0
            Else
                Me.GetNextRTFPiece(RtfPiece, RtfType, RichText, DocHdrEnd, DocCursor)
            End If

            If RtfType = PieceTypeEnum.rtfTypeCode Then

                ' Control words are compared whole, and case-insensitively because of Option
                ' Compare Text, so \b matches but \b0 falls to its own case.
                Select Case RtfPiece
                    Case BOLD_START
                        RtfBold = ValueSettingEnum.rtfValueOn
                    Case BOLD_STOP
                        RtfBold = ValueSettingEnum.rtfValueOff
                    Case UNDERLINE_START
                        RtfUnderline = ValueSettingEnum.rtfValueOn
                    Case UNDERLINE_STOP
                        RtfUnderline = ValueSettingEnum.rtfValueOff
                    Case ITALIC_START
                        RtfItalic = ValueSettingEnum.rtfValueOn
                    Case ITALIC_STOP
                        RtfItalic = ValueSettingEnum.rtfValueOff
                    Case RESET_FORMATTING
                        RtfItalic = ValueSettingEnum.rtfValueOff
                        RtfUnderline = ValueSettingEnum.rtfValueOff
                        RtfBold = ValueSettingEnum.rtfValueOff
                        RtfFontNumber = VALUE_NOT_SET
                        RtfFontSize = VALUE_NOT_SET
                    ' A paragraph end becomes its own section whose only text is a line feed, with
                    ' no formatting fields set; WriteText turns that line feed back into \par.
                    Case PARAGRAPH_END
                        With Sections.Add(Nothing, VALUE_NOT_SET)
                            .Text = vbLf
                            .SectionType = SectionTypeEnum.rtfSecTypeText
                        End With
                    Case PARAGRAPH_ALIGN_LEFT
                        RtfAlign = HorizontalAlignmentEnum.rtfAlignLeft
                    Case PARAGRAPH_ALIGN_RIGHT
                        RtfAlign = HorizontalAlignmentEnum.rtfAlignRight
                    Case PARAGRAPH_ALIGN_CENTER
                        RtfAlign = HorizontalAlignmentEnum.rtfAlignCenter
                    ' \pard resets only alignment; the indents and character formatting read so
                    ' far carry on to later pieces.
                    Case PARAGRAPH_RESET
                        RtfAlign = HorizontalAlignmentEnum.rtfAlignLeft
                    Case Mid(PICTURE_START, 2)
                        ' SearchLevel is set to one below the current depth, so the next read
                        ' skips to the point where the picture group closes.
                        SearchLevel = DocCursor - 1
                    Case Else
                        ' Each prefix test also requires the rest of the word to be numeric, which
                        ' keeps words such as \fonttbl, \froman or \line from being read as a
                        ' size, font or indent.
                        If Left(RtfPiece, Len(FONTSIZE_START)) = FONTSIZE_START And IsNumeric(Mid(RtfPiece, Len(FONTSIZE_START) + 1)) Then
                            RtfFontSize = CInt(CDbl(Mid(RtfPiece, Len(FONTSIZE_START) + 1)) / 2)
                        ElseIf Left(RtfPiece, Len(FONTNUMBER_START)) = FONTNUMBER_START And IsNumeric(Mid(RtfPiece, Len(FONTNUMBER_START) + 1)) Then
                            ' The source number indexes FontMap, so it must fall within the font
                            ' table read from the header.
                            RtfFontNumber = FontMap(CInt(Mid(RtfPiece, Len(FONTNUMBER_START) + 1)))
                        ElseIf Left(RtfPiece, Len(PARAGRAPH_INDENT_LEFT)) = PARAGRAPH_INDENT_LEFT And IsNumeric(Mid(RtfPiece, Len(PARAGRAPH_INDENT_LEFT) + 1)) Then
                            RtfLeftIndent = CInt(Mid(RtfPiece, Len(PARAGRAPH_INDENT_LEFT) + 1))
                        ElseIf Left(RtfPiece, Len(PARAGRAPH_INDENT_RIGHT)) = PARAGRAPH_INDENT_RIGHT And IsNumeric(Mid(RtfPiece, Len(PARAGRAPH_INDENT_RIGHT) + 1)) Then
                            RtfRightIndent = CInt(Mid(RtfPiece, Len(PARAGRAPH_INDENT_RIGHT) + 1))
                        End If
                End Select
            ElseIf RtfType = PieceTypeEnum.rtfTypeText Then
                ' Every text piece becomes a new section; consecutive pieces with the same
                ' formatting are not merged.
                With Sections.Add(Nothing, VALUE_NOT_SET)
                    .Bold = RtfBold
                    .FontNumber = RtfFontNumber
                    .FontSize = RtfFontSize
                    .Italic = RtfItalic
                    .Underline = RtfUnderline
                    .Text = RtfPiece
                    .Alignment = RtfAlign
                    .LeftIndent = RtfLeftIndent
                    .RightIndent = RtfRightIndent
                    .SectionType = SectionTypeEnum.rtfSecTypeText
                End With
            End If

        Loop Until RtfType = PieceTypeEnum.rtfTypeEndOfDocument

        ' Sometimes an extra carriage return at the end- we don't want this.
        If Sections.Count > 0 Then
            ' Only a single trailing line-feed section is removed, so a body ending in "\par\par"
            ' keeps one of its two.
            With Sections(Sections.Count - 1)
                If .Text = vbLf And .SectionType = SectionTypeEnum.rtfSecTypeText Then
                    Sections.RemoveAt(Sections.Count - 1)
                End If
            End With
        End If

        Return Sections
    End Function

    ''' <summary>
    ''' Works in two phases with a tokenizer that starts at depth 0. First it reads pieces until
    ''' \fonttbl, recording the depth at which it appears. Then, for each \fN code, it takes the
    ''' next text piece as the name, drops the trailing semicolon and stores it, stopping as soon as
    ''' the depth falls below the font table's. Example: "{\rtf1{\fonttbl{\f0 Arial;}}..." finds
    ''' \fonttbl at depth 2 and stores "Arial" for font 0.
    ''' </summary>
    Private Sub ReadHeaderInfo(ByRef RichText As String, ByRef Fonts As RtfFonts)
        Dim FontTableEnd As Integer
        Dim DocCursor As Integer
        Dim EndOfFontTable As Boolean
        Dim StartOfHeader As Integer
        Dim NestedLevel As Integer
        Dim Piece As String
        Dim PType As PieceTypeEnum
        Dim FontNumber As Integer

        StartOfHeader = 1
        DocCursor = StartOfHeader

        Fonts = New RtfFonts

        Do
            Me.GetNextRTFPiece(Piece, PType, RichText, DocCursor, NestedLevel)
            If PType = PieceTypeEnum.rtfTypeCode Then
                If Piece = FONTTABLE_START Then
                    EndOfFontTable = True
                    FontTableEnd = NestedLevel
                End If
            ElseIf Left(Piece, Len(FONT_DEFAULT)) = FONT_DEFAULT And IsNumeric(Mid(Piece, Len(FONT_DEFAULT) + 1)) Then
                Fonts.DefaultFont = CInt(Mid(Piece, Len(FONT_DEFAULT) + 1))
            End If
        Loop Until EndOfFontTable = True Or PType = PieceTypeEnum.rtfTypeEndOfDocument
        ' Without a font table, Fonts is left as the new empty table.
        If Not EndOfFontTable Then Exit Sub

        ' Next let's grab the font numbers and names:
        Do
            Me.GetNextRTFPiece(Piece, PType, RichText, DocCursor, NestedLevel)
            ' Dropping below the depth of \fonttbl means the table group has closed, which ends
            ' the reading.
            If NestedLevel < FontTableEnd Then EndOfFontTable = False
            If (PType = PieceTypeEnum.rtfTypeCode And Left(Piece, Len(FONTNUMBER_START)) = FONTNUMBER_START And IsNumeric(Mid(Piece, Len(FONTNUMBER_START) + 1))) _
                    Or Not EndOfFontTable Then
                If Not EndOfFontTable Then Exit Do
                FontNumber = CInt(Mid(Piece, Len(FONTNUMBER_START) + 1))
                Do
                    Me.GetNextRTFPiece(Piece, PType, RichText, DocCursor, NestedLevel)
                    If NestedLevel < FontTableEnd Then EndOfFontTable = False
                Loop Until PType = PieceTypeEnum.rtfTypeText Or Not EndOfFontTable
                If Not EndOfFontTable Then Exit Do
                If Right(Piece, 1) = ";" Then Piece = Left(Piece, Len(Piece) - 1)
                ' The name is placed at the position given by its \f number, which is the number
                ' MergeFontTable indexes its map by.
                Fonts.Insert(FontNumber, Piece)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Scans the whole string and replaces each \fN control word with \f followed by FontMap(N),
    ''' keeping the cursor aligned after each edit. Example with map {2, 12}: "\f0" becomes "\f2" in
    ''' place, and "\f1" becomes "\f12", which rebuilds the string and moves the cursor one
    ''' character further. The result is returned, and the ByRef argument is changed as well.
    ''' </summary>
    Private Function ReassignFontNumbers(ByRef RichText As String, ByRef FontMap() As Integer) As String
        Dim StartOfHeader As Integer
        Dim FontNumberLen As Integer
        Dim FontNumberNew As Integer
        Dim FontNumberOrig As Integer
        Dim Piece As String
        Dim PieceType As PieceTypeEnum
        Dim Cursor As Integer
        Dim NestedLevel As Integer

        StartOfHeader = 1
        FontNumberLen = Len(FONTNUMBER_START)

        Cursor = StartOfHeader

        Do
            Me.GetNextRTFPiece(Piece, PieceType, RichText, Cursor, NestedLevel)
            If PieceType = PieceTypeEnum.rtfTypeCode Then
                If Left(Piece, FontNumberLen) = FONTNUMBER_START AndAlso _
                   IsNumeric(Mid(Piece, FontNumberLen + 1)) Then

                    FontNumberOrig = CInt(Mid(Piece, FontNumberLen + 1))
                    FontNumberNew = FontMap(FontNumberOrig)
                    Me.ReplaceRTFPiece(RichText, Cursor, Piece, FONTNUMBER_START & FontNumberNew)

                End If
            End If
        Loop Until PieceType = PieceTypeEnum.rtfTypeEndOfDocument

        Return RichText
    End Function

    ''' <summary>
    ''' Keeps the text from the end of the header onward, prefixed with \pard\plain, and cuts off
    ''' the closing brace. If only spaces, CR or LF lie between the last \par and the last "}", the
    ''' cut is made before that \par, so "x\par }" yields "x". Otherwise the cut falls just before
    ''' the brace.
    ''' </summary>
    Private Function ExtractDocument(ByRef RichText As String) As String
        Dim ExtractDoc As String
        Dim DocEnd As Integer
        Dim ExtractEnd As Integer
        Dim DocCursor As Integer
        Dim CharValue As String

        ExtractDoc = PARAGRAPH_RESET & RESET_FORMATTING & Mid(RichText, Me.FindEndOfHeader(RichText))

        DocEnd = InStrRev(ExtractDoc, "}", , CompareMethod.Text)
        ExtractEnd = InStrRev(ExtractDoc, PARAGRAPH_END, , CompareMethod.Text)

        ' If there is no \par at all, ExtractEnd is 0, the scan runs from position 4, and any
        ' other character there makes the cut fall at the brace.
        For DocCursor = ExtractEnd + Len(PARAGRAPH_END) To DocEnd - 1
            CharValue = Mid(ExtractDoc, DocCursor, 1)
            If CharValue <> " " And CharValue <> vbCr And CharValue <> vbLf Then
                ExtractEnd = DocEnd
                Exit For
            End If
        Next DocCursor

        Return Left(ExtractDoc, ExtractEnd - 1)
    End Function

#End Region

#Region " Writing Output "

    ''' <summary>
    ''' Writes \rtf1\ansi, \deffN, a font table with one {\fN\froman name;} group per font, the
    ''' colour table, and the default font at \fs20, which is 10 point because \fs counts
    ''' half-points. An empty Fonts table receives Times New Roman as its default before anything is
    ''' written, and this changes the document's own table.
    ''' </summary>
    Private Sub WriteHeader(ByRef RtfList As List(Of String), ByRef Fonts As RtfFonts)
        Dim FontNumber As Integer

        RtfList.Add(RTF_HEADER & " ")
        If Fonts.Count = 0 Then
            Fonts.Add(DEFAULT_FONT_NAME)
            Fonts.DefaultFont = Fonts.Count - 1
        End If
        RtfList.Add(FONT_DEFAULT & Fonts.DefaultFont)
        RtfList.Add("{" & FONTTABLE_START)
        For FontNumber = 0 To Fonts.Count - 1
            RtfList.Add("{" & FONTNUMBER_START & FontNumber & "\froman " & Fonts(FontNumber) & ";}")
        Next
        RtfList.Add("}")
        RtfList.Add(RTF_COLOR_TABLE)
        RtfList.Add(FONTNUMBER_START & Fonts.DefaultFont & FONTSIZE_START & 20)
    End Sub

    ''' <summary>
    ''' Emits only the attributes the section sets, followed by alignment, indents, \intbl when
    ''' inside a table, and \itap with the depth. It then writes the text, turning line feeds into
    ''' \par and escaping braces and backslashes. The scan keeps TextLoop as the position and
    ''' TextCursor as the length of the pending run plus one. For "a{b" it writes "a\{" when it
    ''' reaches the brace, and the final "b" after the loop.
    ''' </summary>
    Private Sub WriteText(ByRef Section As RtfSection, ByRef RtfList As List(Of String), Optional NestedLevel As Integer = 0)
        Dim TextLoop As Integer
        Dim TextCursor As Integer
        Dim LastPiece As String
        Dim SecFontNum As Boolean

        With Section

            If .FontNumber <> VALUE_NOT_SET Then
                RtfList.Add(FONTNUMBER_START & .FontNumber)
                SecFontNum = True
            End If

            If .FontSize <> VALUE_NOT_SET Then
                ' Points are doubled into half-points and rounded half to even: 10.5 gives \fs21
                ' and 10.25 gives \fs20.
                RtfList.Add(FONTSIZE_START & System.Math.Round(.FontSize * 2, 0))
                SecFontNum = True
            End If

            If .Bold <> ValueSettingEnum.rtfValueNotSet Then
                If .Bold = ValueSettingEnum.rtfValueOn Then
                    RtfList.Add(BOLD_START)
                Else
                    RtfList.Add(BOLD_STOP)
                End If
                SecFontNum = True
            End If

            If .Italic <> ValueSettingEnum.rtfValueNotSet Then
                If .Italic = ValueSettingEnum.rtfValueOn Then
                    RtfList.Add(ITALIC_START)
                Else
                    RtfList.Add(ITALIC_STOP)
                End If
                SecFontNum = True
            End If

            If .Underline <> ValueSettingEnum.rtfValueNotSet Then
                If .Underline = ValueSettingEnum.rtfValueOn Then
                    RtfList.Add(UNDERLINE_START)
                Else
                    RtfList.Add(UNDERLINE_STOP)
                End If
                SecFontNum = True
            End If

            ' The space ends the last character control word so that it does not run into the text
            ' that follows.
            If SecFontNum Then RtfList.Add(" ")

            Select Case .Alignment
                Case HorizontalAlignmentEnum.rtfAlignLeft
                    RtfList.Add(PARAGRAPH_ALIGN_LEFT & " ")
                Case HorizontalAlignmentEnum.rtfAlignRight
                    RtfList.Add(PARAGRAPH_ALIGN_RIGHT & " ")
                Case HorizontalAlignmentEnum.rtfAlignCenter
                    RtfList.Add(PARAGRAPH_ALIGN_CENTER & " ")
            End Select

            If .LeftIndent <> -1 Then
                RtfList.Add(PARAGRAPH_INDENT_LEFT & .LeftIndent)
            End If

            If .RightIndent <> -1 Then
                RtfList.Add(PARAGRAPH_INDENT_RIGHT & .RightIndent)
            End If

            If NestedLevel > 0 Then
                RtfList.Add(PARAGRAPH_IN_TABLE)
            End If

            ' \itap is always written, with 0 for body text outside tables.
            RtfList.Add(NESTED_LEVEL & NestedLevel & " ")
            Do
                TextLoop += 1
                TextCursor += 1
                LastPiece = Mid(.Text, TextLoop, 1)
                If LastPiece = vbLf Then
                    RtfList.Add(Mid(.Text, TextLoop - TextCursor + 1, TextCursor - 1) & PARAGRAPH_END & " ")
                    TextCursor = 0
                ElseIf LastPiece = "{" Then
                    RtfList.Add(Mid(.Text, TextLoop - TextCursor + 1, TextCursor - 1) & "\{")
                    TextCursor = 0
                ElseIf LastPiece = "}" Then
                    RtfList.Add(Mid(.Text, TextLoop - TextCursor + 1, TextCursor - 1) & "\}")
                    TextCursor = 0
                ElseIf LastPiece = "\" Then
                    RtfList.Add(Mid(.Text, TextLoop - TextCursor + 1, TextCursor - 1) & "\\")
                    TextCursor = 0
                End If
            Loop While TextLoop < Len(.Text)
            ' Whatever follows the last special character is flushed here; when the text ends on
            ' one, TextCursor is 0 and nothing is added.
            RtfList.Add(Mid(.Text, TextLoop - TextCursor + 1, TextCursor) & "")
        End With
    End Sub

    ''' <summary>
    ''' Depth 0 is treated as 1, the top level. At top level each row definition comes before its
    ''' cells, cells end with \cell and rows with \row. Inside a nested table the cells come first
    ''' and end with \nestcell, and the row definition follows inside {\*\nesttableprops ...
    ''' \nestrow}. A cell whose section is a table is written one level deeper, and the same section
    ''' is then written as text at the current depth. Empty cells still get their end marker, which
    ''' keeps the column count intact.
    ''' </summary>
    Private Sub WriteTable(ByRef Section As RtfSection, ByRef RtfList As List(Of String), Optional NestedLevel As Integer = 0)
        Dim RowIdx As Integer
        Dim ColIdx As Integer
        Dim Table As RtfTable

        If NestedLevel = 0 Then NestedLevel = 1
        Table = Section.Table
        With Table
            For RowIdx = 0 To .RowCount - 1
                If NestedLevel = 1 Then
                    Me.WriteRowDefinition(Table, RowIdx, RtfList, NestedLevel)
                End If

                For ColIdx = 0 To .ColumnCount - 1
                    With .Cell(RowIdx, ColIdx)
                        If .Section IsNot Nothing Then
                            Select Case .Section.SectionType
                                Case SectionTypeEnum.rtfSecTypeText
                                    Me.WriteText(.Section, RtfList, NestedLevel)
                                Case SectionTypeEnum.rtfSecTypeRawRTF
                                    RtfList.Add(.Section.Text)
                                Case SectionTypeEnum.rtfSecTypeTable
                                    Me.WriteTable(.Section, RtfList, NestedLevel + 1)
                                    Me.WriteText(.Section, RtfList, NestedLevel)
                            End Select
                        End If

                        If NestedLevel = 1 Then
                            RtfList.Add(CELL_END & " ")
                        Else
                            RtfList.Add(NESTED_CELL_END & " ")
                        End If
                    End With
                Next ColIdx

                If NestedLevel = 1 Then
                    RtfList.Add(ROW_END & " ")
                Else
                    ' Here's where we handle the row definition of the nested table:
                    RtfList.Add("{\*" & NESTED_START_DEFINITION & " ")
                    Me.WriteRowDefinition(Table, RowIdx, RtfList, NestedLevel)
                    RtfList.Add(NESTED_ROW_END & "} ")
                End If
            Next RowIdx
        End With

        ' \pard after the last row ends table mode for the paragraphs that follow.
        RtfList.Add(PARAGRAPH_RESET & " ")
    End Sub

    ''' <summary>
    ''' Writes \trowd\trgaph0 and the row height, then for each cell its vertical alignment,
    ''' borders, shading, fit flag and right edge. Borders: an unset top or left border takes the
    ''' neighbouring cell's bottom or right border, or single at the table edge. Bottom and right
    ''' borders are written only on the last row and column, and not when they are none. \cellx is
    ''' cumulative: widths 1000 and 2000 give \cellx1000 then \cellx3000.
    ''' </summary>
    Private Sub WriteRowDefinition(ByRef Table As RtfTable, RowIndex As Integer, ByRef RtfList As List(Of String), Optional NestedLevel As Integer = 0)
        Dim NewColWidth As Integer
        Dim AbsoluteCellWidth As Integer
        Dim AbsoluteRowWidth As Integer
        Dim CellAlignment As String
        Dim ColIdx As Integer

        RtfList.Add(ROW_START)
        RtfList.Add(ROW_HEIGHT & Table.RowHeight(RowIndex) & " ")

        AbsoluteRowWidth = 0
        For ColIdx = 0 To Table.ColumnCount - 1
            With Table.Cell(RowIndex, ColIdx)
                Select Case .Alignment
                    Case VerticalAlignmentEnum.rtfVAlignTop
                        CellAlignment = CELL_ALIGN_TOP
                    Case VerticalAlignmentEnum.rtfVAlignCenter
                        CellAlignment = CELL_ALIGN_CENTER
                    Case VerticalAlignmentEnum.rtfVAlignBottom
                        CellAlignment = CELL_ALIGN_BOTTOM
                    Case Else
                        CellAlignment = vbNullString
                End Select

                RtfList.Add(CellAlignment)

                If .TopBorder = BorderTypeEnum.rtfBorderNotSet Then
                    If RowIndex = 0 Then
                        RtfList.Add(CELL_BORDER_TOP & Me.GetBorderString(.TopBorder) & " ")
                    Else
                        ' The shared edge is taken from the cell above, so both cells describe
                        ' that line with the same border.
                        RtfList.Add(CELL_BORDER_TOP & Me.GetBorderString(Table.Cell(RowIndex - 1, ColIdx).BottomBorder) & " ")
                    End If
                Else
                    RtfList.Add(CELL_BORDER_TOP & Me.GetBorderString(.TopBorder) & " ")
                End If
                If .LeftBorder = BorderTypeEnum.rtfBorderNotSet Then
                    If ColIdx = 0 Then
                        RtfList.Add(CELL_BORDER_LEFT & Me.GetBorderString(.LeftBorder) & " ")
                    Else
                        RtfList.Add(CELL_BORDER_LEFT & Me.GetBorderString(Table.Cell(RowIndex, ColIdx - 1).RightBorder) & " ")
                    End If
                Else
                    RtfList.Add(CELL_BORDER_LEFT & Me.GetBorderString(.LeftBorder) & " ")
                End If

                If RowIndex = Table.RowCount - 1 AndAlso .BottomBorder <> BorderTypeEnum.rtfBorderNone Then
                    RtfList.Add(CELL_BORDER_BOTTOM & Me.GetBorderString(.BottomBorder) & " ")
                End If

                If ColIdx = Table.ColumnCount - 1 AndAlso .RightBorder <> BorderTypeEnum.rtfBorderNone Then
                    RtfList.Add(CELL_BORDER_RIGHT & Me.GetBorderString(.RightBorder) & " ")
                End If

                If .Shading > 0 Then
                    ' Shading is multiplied by 100 and rounded, so 0.25 is written as \clshdng25.
                    RtfList.Add(CELL_SHADING & System.Math.Round(.Shading * 100, 0))
                End If

                If .FitToCell Then RtfList.Add(CELL_FIT)

                ' Each column width goes through Math.AutoPositive with 800 before being added to
                ' the running edge.
                NewColWidth = Math.AutoPositive(Table.ColumnWidth(ColIdx), 800)

                ' Set the cell width
                AbsoluteCellWidth = AbsoluteRowWidth + NewColWidth
                RtfList.Add(CELL_WIDTH & AbsoluteCellWidth & " ")
                AbsoluteRowWidth = AbsoluteRowWidth + NewColWidth
            End With
        Next ColIdx
    End Sub

    ''' <summary>
    ''' Builds the style, \brdrw and thickness for one border, with "not set" drawn as single. Any
    ''' other value, such as rtfBorderNone, matches no case and returns Nothing, so the caller
    ''' writes the side keyword alone.
    ''' </summary>
    Private Function GetBorderString(BorderType As BorderTypeEnum) As String
        Select Case BorderType
            Case BorderTypeEnum.rtfBorderSingle
                Return BORDER_SINGLE & BORDER_WIDTH & BORDER_SINGLE_THICKNESS
            Case BorderTypeEnum.rtfBorderDouble
                Return BORDER_DOUBLE & BORDER_WIDTH & BORDER_DOUBLE_THICKNESS
            Case BorderTypeEnum.rtfBorderThick
                Return BORDER_THICK & BORDER_WIDTH & BORDER_THICK_THICKNESS
            Case BorderTypeEnum.rtfBorderNotSet
                Return BORDER_SINGLE & BORDER_WIDTH & BORDER_SINGLE_THICKNESS
        End Select
    End Function
#End Region

#Region " General RTF Navigation Functions "

    ''' <summary>
    ''' Returns the position where the body starts: first it searches at depth 2 for \fonttbl, then
    ''' it searches at depth 1, which skips to the point where the font table group closes. The
    ''' piece read there is then backed out by its length. For "{\rtf1{\fonttbl{\f0 Arial;}}\f0 Hi}"
    ''' it returns the position of the second "\f0". Without a font table it returns 1.
    ''' </summary>
    Private Function FindEndOfHeader(ByRef RichText As String) As Integer
        Dim HdrCursor As Integer
        Dim FontTableEnd As Integer
        Dim NestedLevel As Integer
        Dim Piece As String
        Dim PType As PieceTypeEnum

        HdrCursor = 1

        Do
            Me.GetNextRTFPiece(Piece, PType, RichText, HdrCursor, NestedLevel, 2)
        Loop Until Piece = FONTTABLE_START Or PType = PieceTypeEnum.rtfTypeEndOfDocument

        Me.GetNextRTFPiece(Piece, PType, RichText, HdrCursor, NestedLevel, 1)
        HdrCursor = HdrCursor - Len(Piece)

        If PType <> PieceTypeEnum.rtfTypeEndOfDocument Then
            FontTableEnd = HdrCursor
        Else
            FontTableEnd = 1
        End If

        Return FontTableEnd
    End Function

    ''' <summary>
    ''' Tokenizer that returns one piece per call as Piece and PieceType and moves Cursor and
    ''' NestedLevel by reference. The pieces are: a control word with its backslash, a text run that
    ''' follows a space or an escaped character, end of level, or end of document. Braces change the
    ''' depth and are never returned. A closing brace that brings the depth to 0 or below ends the
    ''' document.
    ''' </summary>
    Private Sub GetNextRTFPiece(ByRef Piece As String, ByRef PieceType As PieceTypeEnum, ByRef RichText As String, ByRef Cursor As Integer, ByRef NestedLevel As Integer, Optional ByVal SearchLevel As Integer = 0)
        Dim CharValue As String
        Dim LenDelim As Integer
        Dim NextBracket As Integer
        Dim NextSlash As Integer
        Dim Delimiter As String

        ' Search mode jumps from brace to brace without reading pieces until the depth equals
        ' SearchLevel, and reports end of document if it runs out of braces first.
        If SearchLevel > 0 And SearchLevel <> NestedLevel Then
            Do
                NextBracket = InStr(Cursor, RichText, "{", CompareMethod.Text)
                NextSlash = InStr(Cursor, RichText, "}", CompareMethod.Text)

                If NextBracket < NextSlash And NextBracket <> 0 Then
                    Cursor = NextBracket + 1
                    NestedLevel = NestedLevel + 1
                ElseIf NextSlash <> 0 Then
                    Cursor = NextSlash + 1
                    NestedLevel = NestedLevel - 1
                Else
                    Piece = vbNullString
                    PieceType = PieceTypeEnum.rtfTypeEndOfDocument
                    Exit Sub
                End If
            Loop Until NestedLevel = SearchLevel
        End If

        CharValue = Mid(RichText, Cursor, 1)
        Cursor = Cursor + 1

        If CharValue = "}" Then
            NestedLevel = NestedLevel - 1
            If NestedLevel <= 0 Then
                Piece = vbNullString
                PieceType = PieceTypeEnum.rtfTypeEndOfDocument
                Exit Sub
            End If
            ' In search mode a closing brace is reported as end of level instead of being read
            ' past.
            If SearchLevel > 0 Then
                Piece = vbNullString
                PieceType = PieceTypeEnum.rtfTypeEndOfLevel
                Exit Sub
            End If
            ' We have to continue through the current string if a "}" is encountered in normal search mode.
            ' No particular content will begin with a "}" in an RTF string, so this shouldn't be a problem.
            GetNextRTFPiece(Piece, PieceType, RichText, Cursor, NestedLevel)
        ElseIf CharValue = "{" Then
            NestedLevel = NestedLevel + 1
            GetNextRTFPiece(Piece, PieceType, RichText, Cursor, NestedLevel, SearchLevel)
        ElseIf CharValue = " " Then
            ' A space indicates we have reached the end of body text to the left.
            LenDelim = GetDelimiterAndPieceLength(RichText, Cursor, Delimiter)
            If LenDelim = 0 And (Delimiter = "\" Or Delimiter = "}" Or Delimiter = "{") Then
                GetNextRTFPiece(Piece, PieceType, RichText, Cursor, NestedLevel, SearchLevel)
            Else
                PieceType = PieceTypeEnum.rtfTypeText
                Piece = Mid(RichText, Cursor, LenDelim)
                Cursor = Cursor + LenDelim
            End If
        ElseIf CharValue = "\" Then
            ' A backslash indicates that a formatting code is called for.
            LenDelim = GetDelimiterAndPieceLength(RichText, Cursor, Delimiter, True)
            If LenDelim = 0 And (Delimiter = "\" Or Delimiter = "{" Or Delimiter = "}") Then
                ' A preceding backslash becomes only body text to the left UNLESS the next character is a
                ' bracket.  We assume, then, that all brackets serve structural purposes only.
                LenDelim = GetDelimiterAndPieceLength(RichText, Cursor + 1, Delimiter)
                LenDelim = LenDelim + 1
                PieceType = PieceTypeEnum.rtfTypeText
                Piece = Mid(RichText, Cursor, LenDelim)
                Cursor = Cursor + LenDelim
            Else
                PieceType = PieceTypeEnum.rtfTypeCode
                ' The piece starts one character back so that it includes the backslash: for
                ' "\fs24 " the result is "\fs24", and the cursor stops on the space.
                Piece = Mid(RichText, Cursor - 1, LenDelim + 1)
                Cursor = Cursor + LenDelim
            End If
        Else
            ' Any other character, such as text straight after a brace, is skipped up to the next
            ' delimiter without producing a piece.
            LenDelim = GetDelimiterAndPieceLength(RichText, Cursor, Delimiter, True)
            Cursor = Cursor + LenDelim
            GetNextRTFPiece(Piece, PieceType, RichText, Cursor, NestedLevel, SearchLevel)
        End If
    End Sub

    ''' <summary>
    ''' Counts characters from StartPosition up to the next backslash or brace, or the next space
    ''' when StopAtSpaces is set, and returns that count without the delimiter. Delimiter receives
    ''' the stopping character, or Nothing when the string ends first. Example: "abc def\" gives 7
    ''' normally and 3 with StopAtSpaces.
    ''' </summary>
    Private Function GetDelimiterAndPieceLength(ByRef RichText As String, StartPosition As Integer, ByRef Delimiter As String, Optional StopAtSpaces As Boolean = False) As Integer
        Dim CharPos As Integer
        Dim CharVal As Integer
        Dim DelimFound As Boolean
        Dim LenPiece As Integer

        CharPos = StartPosition

        Do While Not DelimFound And CharPos <= Len(RichText)
            CharVal = AscW(Mid(RichText, CharPos, 1))
            Select Case CharVal
                Case 32 '[space]
                    If Not StopAtSpaces Then
                        LenPiece += 1
                    Else
                        DelimFound = True
                    End If
                Case 92 '\
                    DelimFound = True
                Case 123 '{
                    DelimFound = True
                Case 125 '}
                    DelimFound = True
                Case Else
                    LenPiece += 1
            End Select
            CharPos = CharPos + 1
        Loop

        If DelimFound Then
            Delimiter = ChrW(CharVal)
        Else
            Delimiter = Nothing
        End If

        Return LenPiece
    End Function
#End Region

#Region " Writing RTF from scratch "

    ''' <summary>
    ''' Removes every CR and every LF and returns the result; the argument itself is not reassigned.
    ''' </summary>
    Private Function StripLineBreaks(ByRef RichText As String) As String
        StripLineBreaks = Replace(RichText, vbCr, vbNullString, , , vbTextCompare)
        StripLineBreaks = Replace(StripLineBreaks, vbLf, vbNullString, , , vbTextCompare)
    End Function

    ''' <summary>
    ''' The old piece ends just before Cursor, so StartPoint is where it begins. A replacement of
    ''' the same length overwrites it in place with the Mid statement. Otherwise the string is
    ''' rebuilt and Cursor is shifted by the length difference so that it still points just past the
    ''' new piece.
    ''' </summary>
    Private Sub ReplaceRTFPiece(ByRef RichText As String, ByRef Cursor As Integer, ByRef OldPiece As String, ByRef NewPiece As String)
        Dim StartPoint As Integer

        StartPoint = Cursor - Len(OldPiece)
        If Len(OldPiece) = Len(NewPiece) Then
            Mid(RichText, StartPoint, Len(OldPiece)) = NewPiece
        Else
            RichText = Left(RichText, StartPoint - 1) & NewPiece & Mid(RichText, Cursor)
            Cursor = Cursor + (Len(NewPiece) - Len(OldPiece))
        End If
    End Sub

    ''' <summary>
    ''' Each byte becomes two lowercase hex digits (255 gives "ff", 10 gives "0a"), and a line break
    ''' is added before every 60th byte after the first, so each line holds 120 characters.
    ''' </summary>
    Private Function ToBase16String(data As IList(Of Byte)) As String
        Dim sb As New StringBuilder
        For index As Integer = 0 To data.Count - 1
            If index Mod 60 = 0 AndAlso index <> 0 Then sb.AppendLine()
            sb.AppendFormat("{0:x2}", data(index))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' A 1x1 bitmap supplies a Graphics object whose DpiX and DpiY scale width and height
    ''' separately.
    ''' </summary>
    Private Function ToTwips(pixels As Size) As SizeF
        Using bmp As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(bmp)
                Return New SizeF(Me.ToTwips(pixels.Width, g.DpiX), Me.ToTwips(pixels.Height, g.DpiY))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Twips are 1440 per inch, so the result is pixels divided by DPI times 1440: 96 pixels at 96
    ''' DPI give 1440, and 150 pixels at 120 DPI give 1800.
    ''' </summary>
    Private Function ToTwips(pixels As Integer, dpi As Single) As Single
        Return (pixels / dpi * 1440.0)
    End Function
#End Region

End Class
End Namespace

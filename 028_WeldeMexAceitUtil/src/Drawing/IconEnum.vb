' Lists the named icons from ABC to ZoomOut without explicit values, so each member's number is
' its position counted from zero. Inserting or reordering members renumbers every later one, which
' matters wherever these numbers are stored or compared. Bracketed names such as [Error],
' [Function], [Loop], [Select] and [Sum] only escape VB keywords; the brackets are not part of the
' member name.
Namespace Drawing
  Public Enum IconEnum
    ABC
    AceitFile
    Alphabetize
    Automatic
    Categorize
    Bold
    BlackCheck
    BlueCheck
    CheckAll
    CheckBox
    CheckNone
    Clock
    Close
    Colors
    Copy
    Cut
    Delete
    Document
    Dollar
    Down
    DropArrow
    Edit
    EditOverlay
    [Error]
    Exclamation
    Favorite
    FavoriteOverlay
    Find
    Folder
    FontGrow
    FontShrink
    [Function]
    GrayLed
    GreenCheck
    GroupChecked
    Hand
    Help
    Information
    Italic
    Key
    LightningOverlay
    Left
    Lock
    LockOverlay
    [Loop]
    Magnifier
    Mail 'sealed envelope
    ManageOverlay
    No
    Open
    OpenFolder
    Options
    Paragraph
    ParentFolder
    Paste
    Percent
    Pin
    PlainText
    Plug
    Print
    Properties
    Question
    RedCheck
    Redo
    Rename
    Reset
    ReverseAlphabetize
    RichText
    Right
    Save
    SaveAs
    SaveOverlay
    [Select]
    SelectOverlay
    SettingsOverlay
    SparkleOverlay
    SpellCheck
    [Sum]
    Table
    TriangleExclamation
    Unlock
    Underline
    Undo
    Up
    Update
    UpdateOverlay
    User
    Users '2+ people icon
    Warning 'slightly different than an exclamation point inside of a circle
    Zip 'zipper
    ZoomIn
    ZoomOut
  End Enum
End Namespace

' Modal text-input dialog that works like the VB InputBox. The shared InputBox overloads all
' funnel into the seven-argument one, which creates a dialog, positions it, shows it through the
' shadowed ShowDialog and returns the typed text, or Nothing on cancel. The ShowDialog overloads
' funnel into the five-argument one, which sets the prompt, title, default text, length limit and
' password mask before showing the form. An instance can also be shown directly, with its text
' read afterwards through Input.
Namespace Forms
Public Class InputDialog
    Inherits Form

    Public Shared Function InputBox(ByVal prompt As String) As String
        Return InputBox(prompt, Nothing)
    End Function
    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String) As String
        Return InputBox(prompt, title, String.Empty)
    End Function
    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String) As String
        Return InputBox(prompt, title, defaultResponse, 0)
    End Function
    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal characterLimit As Integer) As String
        Return InputBox(prompt, title, defaultResponse, characterLimit, String.Empty)
    End Function
    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal characterLimit As Integer, ByVal passwordCharacter As String) As String
        ' Passing -1 for both coordinates means no position was given, so the dialog keeps its
        ' default start position.
        Return InputBox(prompt, title, defaultResponse, -1, -1, characterLimit, passwordCharacter)
    End Function

    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal position As Point) As String
        ' The Point overloads pass no length limit and, through the six-argument overload, no
        ' password character.
        Return InputBox(prompt, title, defaultResponse, position.X, position.Y, 0)
    End Function
    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal position As Point, ByVal characterLimit As Integer) As String
        Return InputBox(prompt, title, defaultResponse, position.X, position.Y, characterLimit, Nothing)
    End Function
    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal position As Point, ByVal characterLimit As Integer, ByVal passwordCharacter As String) As String
        Return InputBox(prompt, title, defaultResponse, position.X, position.Y, characterLimit, passwordCharacter)
    End Function

    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal xPosition As Integer, ByVal yPosition As Integer) As String
        Return InputBox(prompt, title, defaultResponse, xPosition, yPosition, 0)
    End Function
    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal xPosition As Integer, ByVal yPosition As Integer, ByVal characterLimit As Integer) As String
        Return InputBox(prompt, title, defaultResponse, xPosition, yPosition, characterLimit, Nothing)
    End Function
    ''' <summary>
    ''' Each coordinate is applied on its own, so giving only X, as in (200, -1), moves the dialog
    ''' to X 200 and keeps its default Y; giving either coordinate switches the dialog to a manual
    ''' start position.
    ''' </summary>
    Public Shared Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal xPosition As Integer, ByVal yPosition As Integer, ByVal characterLimit As Integer, ByVal passwordCharacter As String) As String

        ' The dialog is disposed when this block ends, after its text has been read for the return
        ' value.
        Using dialog As New InputDialog
        Dim defaultLocation As Point = dialog.Location
        If xPosition <> -1 Then
            defaultLocation.X = xPosition
        End If
        If yPosition <> -1 Then
            defaultLocation.Y = yPosition
        End If
        dialog.Location = defaultLocation
        ' Built here, so that a given coordinate can replace the start position it sets (centred on
        ' the parent); ShowDialog then reuses the controls.
        dialog.InitializeComponent()
        If xPosition <> -1 OrElse yPosition <> -1 Then
            dialog.StartPosition = FormStartPosition.Manual
        End If
        ' Any result other than Cancel returns the text, even an empty string. Cancel, which
        ' WinForms also reports when the window is closed from its title bar, returns Nothing, so
        ' callers can tell an empty answer from a cancelled one.
        If dialog.ShowDialog(prompt, title, defaultResponse, characterLimit, passwordCharacter) <> DialogResult.Cancel Then
            Return dialog.Input
        Else
            Return Nothing
        End If
        End Using

    End Function
    ''' <summary>
    ''' Reads the text box directly, so it works only after InputBox or ShowDialog has built the
    ''' controls.
    ''' </summary>
    Public ReadOnly Property Input() As String
        Get
            Return InputTextBox.Text
        End Get
    End Property
    ''' <summary>
    ''' Shadows hides every base ShowDialog when the form is used through this type, so callers go
    ''' through these overloads, each of which fills in one more default.
    ''' </summary>
    Public Shadows Function ShowDialog(ByVal prompt As String) As DialogResult
        Return ShowDialog(prompt, Nothing)
    End Function
    Public Shadows Function ShowDialog(ByVal prompt As String, ByVal title As String) As DialogResult
        Return ShowDialog(prompt, title, String.Empty)
    End Function
    Public Shadows Function ShowDialog(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String) As DialogResult
        Return ShowDialog(prompt, title, defaultResponse, 0)
    End Function
    Public Shadows Function ShowDialog(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal characterLimit As Integer) As DialogResult
        Return ShowDialog(prompt, title, defaultResponse, characterLimit, Nothing)
    End Function
    Public Shadows Function ShowDialog(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal characterLimit As Integer, ByVal passwordCharacter As String) As DialogResult

        ' Controls are built on the first ShowDialog (InputBox builds them before), marked by
        ' PromptLabel still being Nothing.
        ' Later calls reuse them, and every field below is reset each time.
        If PromptLabel Is Nothing Then
            InitializeComponent()
        End If

        PromptLabel.Text = prompt

        ' A missing or empty title falls back to the name of the running process.
        If title IsNot Nothing AndAlso title.Length > 0 Then
            Text = title
        Else
            Text = System.Diagnostics.Process.GetCurrentProcess.ProcessName
        End If

        If defaultResponse IsNot Nothing Then
            InputTextBox.Text = defaultResponse
        Else
            InputTextBox.Text = String.Empty
        End If

        ' A limit of zero or below sets MaxLength to 0, which a TextBox treats as no set limit.
        If characterLimit > 0 Then
            InputTextBox.MaxLength = characterLimit
        Else
            InputTextBox.MaxLength = 0
        End If

        ' Only a one-character string masks the input. Nothing, an empty string or a longer string
        ' such as "**" sets PasswordChar to character 0, which shows the text plainly.
        If (passwordCharacter IsNot Nothing) AndAlso (passwordCharacter.Length = 1) Then
            InputTextBox.PasswordChar = passwordCharacter.Chars(0)
        Else
            InputTextBox.PasswordChar = Nothing
        End If

        ' Calls the parameterless Form.ShowDialog, which blocks until OnOK or OnCancel sets
        ' DialogResult.
        Return MyBase.ShowDialog

    End Function
    Private Sub OnOK(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        ' Setting DialogResult on a modal form ends its modal loop, so ShowDialog returns OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub OnCancel(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
End Namespace

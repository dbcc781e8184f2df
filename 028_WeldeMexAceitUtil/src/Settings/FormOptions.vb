' Persists per-form window settings as XML attributes through the Xml.XmlDatabaseElement load and
' save calls. FormOptions.Bind finds or registers the options in Environment.Application.Options.
' Attach then pushes any stored location, size and window state onto the form and records the
' form's own values where none are stored. It also hooks move, resize and close events that keep
' the stored values current until the form closes. SaveData writes whatever the has-flags mark as
' known, plus extra name-value pairs kept from LoadData, and DummyOptions keeps an element's
' attributes and nested elements so they can be written back.
Option Compare Text
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

Namespace Settings

    ''' <summary>
    ''' Generic holder for an options element without a dedicated class: attributes go to
    ''' mOptionValues and each child element becomes a nested DummyOptions in mSubgroupList, whose
    ''' Category is the parent's Key.
    ''' </summary>
    Friend Class DummyOptions
        Inherits OptionsBase

        Private mCategory As String
        Private mGroup As String

        Private mOptionValues As New System.Collections.Specialized.NameValueCollection
        Private mSubgroupList As New ArrayList

        Friend Sub New(ByVal category As String, ByVal group As String)
            MyBase.New()

            mCategory = category
            mGroup = group
        End Sub

        Public Overrides ReadOnly Property Category() As String
            Get
                Return mCategory
            End Get
        End Property

        Public Overrides ReadOnly Property Group() As String
            Get
                Return mGroup
            End Get
        End Property

        Public ReadOnly Property Subgroups() As ArrayList
            Get
                Return mSubgroupList
            End Get
        End Property

        Public Overrides Sub LoadData(ByVal source As Xml.XmlDatabaseElement)
            If source Is Nothing Then Throw New ArgumentNullException("source")

            source.IsBuffered = True

            MyBase.LoadData(source)

            Try
                Dim attributes = source.Attributes
                Dim value As String

                ' NameValueCollection.Add appends to an existing key rather than replacing it, so
                ' loading the same source twice leaves a key whose value reads back as "v,v".
                For Each attribute In attributes
                    value = source.GetAttribute(attribute)
                    Me.mOptionValues.Add(attribute, value)
                Next

                ' Working copy of the known subgroups: each child element claims the first
                ' unclaimed subgroup with its name, so two children both named Grid map to two
                ' separate subgroups, and a second load reuses the subgroups made by the first.
                Dim groupList As New ArrayList(mSubgroupList)
                Dim group As DummyOptions
                Dim itemElement As Xml.XmlDatabaseElement

                For Each itemElement In source
                    group = FindSubgroup(groupList, itemElement.Name)
                    If group IsNot Nothing Then
                        groupList.Remove(group)
                    Else
                        ' E.g. a parent with Category "Forms" and Group "Main" has Key
                        ' "Forms.Main", so a child element Grid becomes a subgroup with Key
                        ' "Forms.Main.Grid".
                        group = New DummyOptions(Me.Key, itemElement.Name)
                        mSubgroupList.Add(group)
                    End If
                    group.LoadData(itemElement)
                Next
            Catch xmlException As System.Xml.XmlException
                ' XML parse errors are rethrown wrapped; any other failure is swallowed, leaving
                ' whatever attributes and subgroups were read before it.
                Throw New RethrownException(xmlException)
            Catch e As Exception

            End Try
        End Sub

        Public Overrides Sub SaveData(ByVal destination As Xml.XmlDatabaseElement, ByVal o As Object)
            If destination Is Nothing Then Throw New ArgumentNullException("destination")

            destination.IsBuffered = True

            MyBase.SaveData(destination, o)

            For i = 0 To mOptionValues.Count - 1
                ' mOptionValues(i) joins all values stored for the key with commas, so repeated
                ' Add calls are written as one comma-separated attribute.
                destination.WriteAttribute(mOptionValues.Keys(i), mOptionValues(i))
            Next

            For Each subgroup As DummyOptions In mSubgroupList
                ' Each subgroup is written as a child named by its Group, in the order the
                ' subgroups were first created.
                destination.WriteChild(subgroup.Group, subgroup, o)
            Next
        End Sub

        Private Function FindSubgroup(ByVal subgroupList As ArrayList, ByVal groupName As String) As DummyOptions
            For Each options As DummyOptions In subgroupList
                ' Under Option Compare Text this match ignores case, so an element named grid
                ' finds the subgroup Grid.
                If options.Group = groupName Then Return options
            Next

            Return Nothing
        End Function

    End Class

    Public Class FormOptions
        Inherits OptionsBase

        Private mFormId As String

        Private mLocation As Point
        Private mSize As Size
        Private mWindowState As FormWindowState

        '### Store previous form data that we want to remember
        Private mData As New Collections.NameValueCollection

        Private mHasLocation As Boolean
        Private mHasSize As Boolean
        Private mCanResize As Boolean
        Private mHasWindowState As Boolean

        ''' <summary>
        ''' Returns Nothing, leaving the form untracked, when no application options exist;
        ''' otherwise it looks up "Forms." plus the stripped id, which equals the Key a FormOptions
        ''' built from the same formId reports, and adds a new one when none is found.
        ''' </summary>
        Public Shared Function Bind(ByVal form As Form, ByVal formId As String) As FormOptions
            If form Is Nothing Then Throw New ArgumentNullException("form")

            If Environment.Application.Options IsNot Nothing Then
                ' TryCast yields Nothing when the key holds some other options type, so that case
                ' also creates and adds a new FormOptions.
                Dim options = TryCast(Environment.Application.Options(String.Format("Forms.{0}", Strings.Strip(formId, " "c))), FormOptions)
                If options Is Nothing Then
                    options = New FormOptions(formId)
                    Environment.Application.Options.Add(options)
                End If

                options.Attach(form)

                Return options
            Else
                Return Nothing
            End If
        End Function

        Public Sub New(ByVal formId As String)
            MyBase.New()
            mFormId = Strings.Strip(formId, " "c)
        End Sub

        Public Overrides ReadOnly Property Category() As String
            Get
                Return "Forms"
            End Get
        End Property

        Public Overrides ReadOnly Property Group() As String
            Get
                Return mFormId
            End Get
        End Property

        Public Property Location() As Point
            Get
                If mHasLocation Then
                    Return mLocation
                Else
                    Throw New InvalidOperationException("Location is not set.")
                End If
            End Get
            Set(ByVal value As Point)
                mLocation = value
                mHasLocation = True
            End Set
        End Property

        Public Property Size() As Size
            Get
                ' mCanResize is only set by Attach, so Size can neither be read nor assigned
                ' before the options are attached to a sizable form, even when LoadData has
                ' already read a size.
                If Not mCanResize Then Throw New InvalidOperationException("Form is not resizable.")
                If Not mHasSize Then Throw New InvalidOperationException("Size is not set.")
                Return mSize
            End Get
            Set(ByVal value As Size)
                If Not mCanResize Then Throw New InvalidOperationException("Form is not resizable.")
                mSize = value
                mHasSize = True
            End Set
        End Property

        Public Property WindowState() As FormWindowState
            Get
                If mHasWindowState Then
                    Return mWindowState
                Else
                    Throw New InvalidOperationException("WindowState is not set")
                End If
            End Get
            Set(ByVal value As FormWindowState)
                mWindowState = value
                mHasWindowState = True
            End Set
        End Property

        Public Property Data As Collections.NameValueCollection
            Get
                Return mData
            End Get
            Set(ByVal value As Collections.NameValueCollection)
                mData = value
            End Set
        End Property

        ''' <summary>
        ''' Stored values are applied to the form before the event handlers are added, so these
        ''' assignments are not recorded back as changes.
        ''' </summary>
        Public Sub Attach(ByVal form As Form)
            'ms_Location_Restore
            If mHasLocation Then
                ' Only the stored top-left corner is tested against the working area of the screen
                ' Screen.FromPoint picks for it; if it falls outside, the form keeps its current
                ' location and that becomes the stored one.
                Dim screenBounds = Screen.FromPoint(mLocation)
                If screenBounds.WorkingArea.Contains(mLocation) Then
                    form.Location = mLocation
                Else
                    mLocation = form.Location
                    mHasLocation = True
                End If
            Else
                mLocation = form.Location
                mHasLocation = True
            End If

            'ms_Size_Restore
            If form.FormBorderStyle = FormBorderStyle.Sizable OrElse _
               form.FormBorderStyle = FormBorderStyle.SizableToolWindow Then
                mCanResize = True
                If mHasSize Then
                    form.Size = mSize
                Else
                    mSize = form.Size
                    mHasSize = True
                End If
            Else
                mCanResize = False
                mHasSize = False
                mSize = Nothing
            End If

            'ms_WindowState_Restore

            If mHasWindowState Then
                form.WindowState = mWindowState
            Else
                mWindowState = form.WindowState
                mHasWindowState = True
            End If

            'ms_Options_Track
            If mCanResize Then AddHandler form.SizeChanged, AddressOf OnFormSizeChanged
            ' SizeChanged is hooked only for resizable forms, matching the Size property's
            ' mCanResize check; all three handlers are removed again in OnFormClosed.
            AddHandler form.LocationChanged, AddressOf OnFormLocationChanged
            AddHandler form.Closed, AddressOf OnFormClosed
        End Sub

        Public Overrides Sub LoadData(ByVal source As Xml.XmlDatabaseElement)
            If source Is Nothing Then Throw New ArgumentNullException("source")

            source.IsBuffered = True

            MyBase.LoadData(source)

            Try
                For Each attribute In source.Attributes
                    ' Attribute names match case-insensitively here because Select Case follows
                    ' Option Compare Text.
                    Select Case attribute
                        Case "WindowState"
                            Try
                                ' A value that fails to convert is ignored and leaves
                                ' mHasWindowState as it was.
                                mWindowState = CType(CInt(source.GetAttribute(attribute, FormWindowState.Normal, GetType(FormWindowState))), FormWindowState)
                                mHasWindowState = True
                            Catch e As Exception

                            End Try
                        Case "Location", "Size"
                            Try
                                Dim value As String = source.GetAttribute(attribute)
                                If value IsNot Nothing Then
                                    ' Both pairs are split on the comma and need exactly two
                                    ' parts; Size is stored Height first, matching SaveData, so
                                    ' "300,400" gives Height 300 and Width 400. If the second
                                    ' number fails to parse, X or Height is already changed but
                                    ' the has-flag stays as it was.
                                    Dim values = value.Split(","c)
                                    If values.Length = 2 AndAlso attribute = "Location" Then
                                        mLocation.X = Integer.Parse(values(0))
                                        mLocation.Y = Integer.Parse(values(1))
                                        mHasLocation = True
                                    ElseIf values.Length = 2 AndAlso attribute = "Size" Then
                                        mSize.Height = Integer.Parse(values(0))
                                        mSize.Width = Integer.Parse(values(1))
                                        mHasSize = True
                                    End If
                                End If
                            Catch e As Exception

                            End Try
                        Case Else
                            ' ### Dictionary data goes here
                            Try
                                ' Any attribute without a dedicated field is kept in mData so
                                ' SaveData writes it back.
                                mData(attribute) = source.GetAttribute(attribute)
                            Catch e As Exception
                                ' eat
                            End Try
                    End Select
                Next

                source.ReadToEnd()

            Catch xmlException As System.Xml.XmlException
                ' XML errors are rethrown wrapped; other failures end the attribute loop early,
                ' keeping what was read so far, and skip ReadToEnd.
                Throw New RethrownException(xmlException)
            Catch ex As Exception
                ' improperly formed attributes, just ignore...
            End Try
        End Sub

        Public Overrides Sub SaveData(ByVal destination As Xml.XmlDatabaseElement, ByVal o As Object)
            If destination Is Nothing Then Throw New ArgumentNullException("destination")

            destination.IsBuffered = True

            MyBase.SaveData(destination, o)

            ' WindowState is written as the enum member name, e.g. "Maximized", and Location as
            ' "X,Y".
            If mHasWindowState Then destination.WriteAttribute("WindowState", mWindowState.ToString())
            If mHasLocation Then destination.WriteAttribute("Location", mLocation.X.ToString & "," & mLocation.Y.ToString)
            ' Attach clears the size of a fixed-border form, so only a known size is written.
            If mHasSize Then destination.WriteAttribute("Size", mSize.Height.ToString & "," & mSize.Width.ToString)

            If mData IsNot Nothing AndAlso mData.Count > 0 Then
                Dim key As String
                For Each key In mData.Keys
                    ' mData keys are written as attributes beside the fixed ones, which is how
                    ' LoadData's Case Else picks them up again.
                    destination.WriteAttribute(key, mData(key))
                Next
            End If
        End Sub

        ''' <summary>
        ''' The state is recorded on every move, but the location only while Normal, so the stored
        ''' bounds are the restored ones. A minimized state is not recorded, so a form closed while
        ''' minimized keeps its last other state for the next Attach.
        ''' </summary>
        Private Sub OnFormLocationChanged(ByVal sender As Object, ByVal e As EventArgs)
            If TypeOf sender Is Form Then
                Dim form As Form = DirectCast(sender, Form)
                If form.WindowState <> FormWindowState.Minimized Then mWindowState = form.WindowState
                mHasWindowState = True

                If form.WindowState = FormWindowState.Normal Then
                    mLocation = form.Location
                    mHasLocation = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same rules as OnFormLocationChanged: only a Normal-state size is kept, so a maximized
        ''' size does not replace the restored one.
        ''' </summary>
        Private Sub OnFormSizeChanged(ByVal sender As Object, ByVal e As EventArgs)
            If TypeOf sender Is Form Then
                Dim form As Form = DirectCast(sender, Form)
                If form.WindowState <> FormWindowState.Minimized Then mWindowState = form.WindowState
                mHasWindowState = True

                If form.WindowState = FormWindowState.Normal Then
                    mSize = form.Size
                    mHasSize = True
                End If
            End If
        End Sub

        Private Sub OnFormClosed(ByVal sender As Object, ByVal e As EventArgs)
            If TypeOf sender Is Form Then
                Dim form As Form = DirectCast(sender, Form)
                ' Removing a handler that was never added, such as SizeChanged on a fixed-border
                ' form, does nothing, so all three can be removed unconditionally.
                RemoveHandler form.LocationChanged, AddressOf OnFormLocationChanged
                RemoveHandler form.SizeChanged, AddressOf OnFormSizeChanged
                RemoveHandler form.Closed, AddressOf OnFormClosed
            End If
        End Sub

    End Class

End Namespace

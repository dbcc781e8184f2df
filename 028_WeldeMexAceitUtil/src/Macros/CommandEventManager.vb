' Keeps a case-insensitive registry of named commands and their handlers, and separately stores
' button definitions under group ids. Run finds a command by name, wraps the arguments in
' CommandEventArgs and invokes the handler with the CommandEvent as sender. Run returns True
' unless the handler sets Cancel or throws UserCanceledException; any other exception reaches the
' caller. Unknown names give False from Run and Nothing from Find, but empty names throw.
' ExternalCommand pairs a registered event with a button and a close flag.
Option Compare Text

Imports System
Imports System.Collections
Imports System.Collections.Generic

Namespace Macros
  Public Class CommandEvent
    Private mName As String
    Private mHandler As CommandEventHandler

    Friend Sub New(ByVal name As String, ByVal handler As CommandEventHandler)
      ' Both values are required; the constructor is Friend, so outside code gets instances only
      ' through RegisterAction.
      If name Is Nothing Then
        Throw New ArgumentNullException("name")
      ElseIf handler Is Nothing Then
        Throw New ArgumentNullException("handler")
      End If

      mName = name
      mHandler = handler
    End Sub

    Public ReadOnly Property Name() As String
      Get
        Return mName
      End Get
    End Property

    Public ReadOnly Property Handler() As CommandEventHandler
      Get
        Return mHandler
      End Get
    End Property
  End Class

  Public Class CommandEventManager

    ''' <summary>
    ''' Commands match ignoring case, so "Save" and "SAVE" are the same; the button dictionary uses
    ''' the default comparer and stays case-sensitive.
    ''' </summary>
    Private mCommandMap As New Hashtable(StringComparer.CurrentCultureIgnoreCase)
    Private mCommandButtons As New Dictionary(Of String, CommandButton())

    ''' <summary>
    ''' Use this function to register a new command event.
    ''' </summary>
    ''' <param name="name">A unique name used to identify the command.</param>
    Public Function RegisterAction(ByVal name As String, _
        ByVal handler As CommandEventHandler) As CommandEvent

      If name Is Nothing OrElse name.Length = 0 Then
        Throw New ArgumentException("name must be specified")
      End If

      Dim ce As New CommandEvent(name, handler)
      ' Assigning through the indexer replaces any earlier command with the same name instead of
      ' failing.
      mCommandMap(name) = ce
      Return ce
    End Function

    Public Sub UnregisterAction(ByVal name As String)

      If name Is Nothing OrElse name.Length = 0 Then
        Throw New ArgumentException("name must be specified")
      End If

      ' Removing an unknown name does nothing.
      If mCommandMap.ContainsKey(name) Then
        mCommandMap.Remove(name)
      End If
    End Sub

    Public Function Find(ByVal name As String) As CommandEvent

      If name Is Nothing OrElse name.Length = 0 Then
        Throw New ArgumentException("name must be specified")
      End If

      If mCommandMap.ContainsKey(name) Then
        Return mCommandMap(name)
      Else
        Return Nothing
      End If
    End Function

    Public Function Run(ByVal name As String, ByVal arguments As Object()) As Boolean

      ' Find throws for an empty or Nothing name, so Run raises an exception for it instead of
      ' returning False.
      Dim ce As CommandEvent = Find(name)

      If ce IsNot Nothing Then
        Dim ev As CommandEventHandler = ce.Handler
        If ev IsNot Nothing Then
          Try
            Dim e As New CommandEventArgs(arguments)
            ev(ce, e)
            Return (Not e.Cancel)

          Catch ex As UserCanceledException
            ' Only this exception type is turned into False; any other failure in the handler is
            ' passed on to the caller.
            Return False

          End Try

        Else
          Return False
        End If
      Else
        Return False
      End If
    End Function

    Public Sub AddButtons(ByVal groupId As String, ByVal ParamArray definitions As CommandButton())
      ' Dictionary.Add throws if the group id is already present, and the array is stored as
      ' given.
      mCommandButtons.Add(groupId, definitions)
    End Sub

    Public Function GetButtons(ByVal groupId As String) As CommandButton()
      If mCommandButtons.ContainsKey(groupId) Then
        Return mCommandButtons(groupId)
      End If

      ' An unknown group gives an empty array, never Nothing.
      Return New CommandButton() {}
    End Function

    Public Overloads Function GetButton(ByVal groupId As String) As CommandButton
      Return GetButton(groupId, 0)
    End Function

    Public Overloads Function GetButton(ByVal groupId As String, ByVal index As Integer) As CommandButton
      ' Unlike GetButtons, the indexer throws KeyNotFoundException for an unknown group.
      Dim buttons() As CommandButton = mCommandButtons(groupId)

      If index >= 0 AndAlso buttons IsNot Nothing AndAlso index < buttons.Length Then
        Return buttons(index)
      End If

      Return Nothing
    End Function

  End Class

  ''' <summary>
  ''' Fixes its event, button and close flag at construction; the two-argument constructor sets the
  ''' flag to False.
  ''' </summary>
  Public Class ExternalCommand
    Private mEvent As CommandEvent
    Private mButton As CommandButton
    Private mCloseOnComplete As Boolean

    Public Sub New(ByVal [event] As CommandEvent, ByVal button As CommandButton)
      Me.New([event], button, False)
    End Sub

    Public Sub New(ByVal [event] As CommandEvent, ByVal button As CommandButton, _
        ByVal closeOnComplete As Boolean)

      mEvent = [event]
      mButton = button
      mCloseOnComplete = closeOnComplete
    End Sub

    Public ReadOnly Property [Event]() As CommandEvent
      Get
        Return mEvent
      End Get
    End Property

    Public ReadOnly Property Button() As CommandButton
      Get
        Return mButton
      End Get
    End Property

    Public ReadOnly Property CloseOnComplete() As Boolean
      Get
        Return mCloseOnComplete
      End Get
    End Property


  End Class



End Namespace

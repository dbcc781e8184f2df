Option Compare Text

#If TARGET = "exe" Or TARGET = "library" Then
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports TUC = WeldeMex.Aceit.Util.Cryptography

Namespace Xml
    ''' <summary>
    ''' Shared state and key checks for signatures. Subclasses supply the content, the consistency
    ''' check and single-key verification, while this class records the outcome of verification when
    ''' asked to overwrite.
    ''' </summary>
    Public MustInherit Class SignatureBase
        '--------------------------------------------------------------------------------
        ' constants
        Protected Const TagName As String = "Signature"

        '--------------------------------------------------------------------------------
        ' constructor
        Protected Sub New()
        End Sub

        '--------------------------------------------------------------------------------
        ' public methods and membervariables
        Public MustOverride ReadOnly Property SignedContent() As String

        Public Shared ReadOnly Property CanSignWith(ByVal key As TUC.ISigningKey) As Boolean
            Get
                Return key IsNot Nothing AndAlso key.CanSign
            End Get
        End Property

        ''' <summary>
        ''' Returns False for a key that does not implement ISigningKey, including Nothing, since
        ''' the function then ends without a Return.
        ''' </summary>
        Public Shared ReadOnly Property CanSignWith(ByVal key As TUC.KeyBase) As Boolean
            Get
                If TypeOf key Is TUC.ISigningKey Then
                    Return key IsNot Nothing AndAlso DirectCast(key, TUC.ISigningKey).CanSign
                End If
            End Get
        End Property

        '--------------------------------------------------------------------------------
        ' protected methods and membervariables
        Protected MustOverride ReadOnly Property IsConsistent() As Boolean

        Public MustOverride Function Verify(ByVal key As TUC.ISigningKey) As Boolean

        ''' <summary>
        ''' Searches only the given nodes, not their descendants, and returns the first matching
        ''' element or Nothing. Option Compare Text makes the name comparison case-insensitive. Name
        ''' is the qualified name, so a prefixed element such as ds:Signature does not match.
        ''' </summary>
        Protected Shared Function GetXmlElementByTag(ByVal xmlNodeList As XmlNodeList, ByVal tag As String) As XmlElement
            For Each xmlNode As XmlNode In xmlNodeList
                If TypeOf xmlNode Is XmlElement AndAlso xmlNode.Name = tag Then
                    Return DirectCast(xmlNode, XmlElement)
                End If
            Next
        End Function

        ''' <summary>
        ''' The stored flag starts True and is ANDed with IsConsistent, so setting it True never
        ''' hides content whose digest no longer matches.
        ''' </summary>
        Public Property IsValid() As Boolean
            Get
                Return Me.mIsValid AndAlso Me.IsConsistent
            End Get
            Set(ByVal value As Boolean)
                Me.mIsValid = value
            End Set
        End Property

        Public ReadOnly Property IsVerified() As Boolean
            Get
                Return Me.mIsVerified
            End Get
        End Property

        Public ReadOnly Property Key() As TUC.ISigningKey
            Get
                Return Me.mKey
            End Get
        End Property

        ''' <summary>
        ''' On success with overwrite, the key is remembered. On failure, state is reset only when
        ''' the content is consistent. A failure caused by altered content therefore leaves the
        ''' earlier state, though IsValid still reads False through IsConsistent.
        ''' </summary>
        Public Function Verify(ByVal key As TUC.ISigningKey, ByVal overwrite As Boolean) As Boolean
            If Me.Verify(key) Then
                If overwrite Then
                    Me.mIsValid = True
                    Me.mIsVerified = True
                    Me.mKey = key
                End If

                Return True
            ElseIf overwrite AndAlso Me.IsConsistent Then
                Me.mIsValid = False
                Me.mIsVerified = False
                Me.mKey = Nothing
            End If
        End Function

        Public Function Verify(ByVal keys As ICollection, ByVal overwrite As Boolean) As Boolean
            If Me.IsConsistent Then
                ' Keys are tried in collection order and the first that verifies wins. Each item
                ' is converted to ISigningKey, so an item of another type throws
                ' InvalidCastException.
                For Each key As TUC.ISigningKey In keys
                    If Me.Verify(key) Then
                        If overwrite Then
                            Me.mIsValid = True
                            Me.mIsVerified = True
                            Me.mKey = key
                        End If

                        Return True
                    End If
                Next

                ' Reached when no key matched, including with an empty collection; overwrite then
                ' clears the recorded result. Inconsistent content returns False without touching
                ' that result.
                If overwrite Then
                    Me.mIsValid = False
                    Me.mIsVerified = False
                    Me.mKey = Nothing
                End If
            End If
        End Function

        '--------------------------------------------------------------------------------
        ' private methods and membervariables
        Private mIsValid As Boolean = True
        Private mIsVerified As Boolean
        Private mKey As TUC.ISigningKey
    End Class
End Namespace
#End If

''' <summary>
''' Formats Date values as text from three shared pattern strings that any caller can replace: one
''' for a long date, one for a short date and one for the time of day. FormatLongTimeStamp joins the
''' long date and time patterns with a comma and can lower-case the result. FormatTimeStamp joins
''' the short date and time patterns with a space. Both return an empty string for exactly
''' Date.MinValue or Date.MaxValue. Because the patterns are Shared, a change affects every later
''' call in the process.
''' </summary>
Public Class Time
    '--------------------------------------------------------------------------------
    ' public methods and membervariables
    Public Shared Property LongDateFormat() As String
        Get
            Return mLongDateFormat
        End Get
        Set(ByVal value As String)
            mLongDateFormat = value
        End Set
    End Property

    Public Shared Property DateFormat() As String
        Get
            Return mDateFormat
        End Get
        Set(ByVal value As String)
            mDateFormat = value
        End Set
    End Property

    Public Shared Property TimeFormat() As String
        Get
            Return mTimeFormat
        End Get
        Set(ByVal value As String)
            mTimeFormat = value
        End Set
    End Property

    Public Shared Function FormatLongTimeStamp(ByVal value As Date) As String
        Return FormatLongTimeStamp(value, False)
    End Function

    Public Shared Function FormatLongTimeStamp(ByVal value As Date, ByVal lowerCase As Boolean) As String
        If Date.MinValue < value AndAlso value < Date.MaxValue Then
            Dim longTimeStamp As String
            longTimeStamp = value.ToString(String.Format("{0}, {1}", LongDateFormat, TimeFormat))
            If lowerCase Then
                ' ToLower follows the current culture's casing rules and lowers the day and month
                ' names and the AM/PM designator.
                longTimeStamp = longTimeStamp.ToLower
            End If
            Return longTimeStamp
        Else
            Return String.Empty
        End If
    End Function

    Public Shared Function FormatTimeStamp(ByVal value As Date) As String
        If Date.MinValue < value AndAlso value < Date.MaxValue Then
            Return value.ToString(String.Format("{0} {1}", DateFormat, TimeFormat))
        Else
            Return String.Empty
        End If
    End Function

    Private Shared mLongDateFormat As String = "dddd, dd MMMM yyyy"
    Private Shared mDateFormat As String = "dd MMM yyyy"
    Private Shared mTimeFormat As String = "h:mm tt"
End Class

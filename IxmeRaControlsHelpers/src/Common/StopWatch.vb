' Measures elapsed time as milliseconds since local midnight. Start and Stop record that count,
' and GetTime reports the interval in seconds as text. GetTime ends the interval at Stop if it was
' called, or otherwise at the current time.
Namespace Common
Public Class StopWatch

    Private _StartTime As Integer
    Private _StopTime As Integer

    Private Property StartTime() As Integer
        Get
            Return _StartTime
        End Get
        Set(ByVal Value As Integer)
            _StartTime = Value
        End Set
    End Property

    Private Property StopTime() As Integer
        Get
            Return _StopTime
        End Get
        Set(ByVal Value As Integer)
            _StopTime = Value
        End Set
    End Property
    Public Sub New()
        StartTime = 0
        StopTime = 0
    End Sub

    Public Sub Start()
        ' Milliseconds since midnight: 10:00:01.500 gives 10 × 3,600,000 + 0 + 1 × 1,000 + 500 =
        ' 36,001,500.
        StartTime = Now.Hour * 60 * 60 * 1000 + Now.Minute * 60 * 1000 + Now.Second * 1000 + Now.Millisecond
    End Sub

    Public Sub [Stop]()
        StopTime = Now.Hour * 60 * 60 * 1000 + Now.Minute * 60 * 1000 + Now.Second * 1000 + Now.Millisecond
    End Sub

    Public Sub Reset()
        ' Stores only the millisecond part (0–999), unlike Start. The stop time is cleared, so
        ' GetTime after a new Start measures up to now.
        StartTime = Now.Millisecond
        StopTime = 0
    End Sub

    Public Function GetTime() As String
        Dim FinalTime As Integer = Now.Hour * 60 * 60 * 1000 + Now.Minute * 60 * 1000 + Now.Second * 1000 + Now.Millisecond
        Dim seconds As Single
        ' A StopTime of zero means Stop has not run since New or Reset, so the interval is
        ' measured up to now.
        If StopTime = 0 Then
            ' VB's / gives a fractional result: 36,001,500 minus a start of 36,000,000 is 1.5,
            ' returned as "1.5".
            seconds = (FinalTime - StartTime) / 1000
        Else
            seconds = (StopTime - StartTime) / 1000
        End If
        Return seconds.ToString
    End Function


End Class
End Namespace

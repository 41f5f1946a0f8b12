Imports System.Web

Namespace Common
Public Class Null
    Public Shared ReadOnly Property NullShort() As Short
        Get
            Return -1
        End Get
    End Property
    Public Shared ReadOnly Property NullInteger() As Integer
        Get
            Return -1
        End Get
    End Property

    Public Shared ReadOnly Property NullSingle() As Single
        Get
            Return Single.MinValue
        End Get
    End Property
    Public Shared ReadOnly Property NullDouble() As Double
        Get
            Return Double.MinValue
        End Get
    End Property
    Public Shared ReadOnly Property NullDecimal() As Decimal
        Get
            Return Decimal.MinValue
        End Get
    End Property
    Public Shared ReadOnly Property NullDate() As Date
        Get
            Return Date.MinValue
        End Get
    End Property

    Public Shared ReadOnly Property NullString() As String
        Get
            Return ""
        End Get
    End Property

    Public Shared ReadOnly Property NullBoolean() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Shared ReadOnly Property NullGuid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    Public Shared Function IsNull(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return True
        End If

        Dim objType As Type = obj.GetType()
        If objType Is GetType(String) Then
            If obj.ToString = String.Empty Then Return True

            Return False
        End If

        Return False
    End Function


End Class
End Namespace

''' <summary>
''' Holds a mobile number and message text as two string properties that store and return values
''' unchanged, with no checks; both start as Nothing.
''' </summary>
Public Class SmsMessage

    Dim newMobileValue As String
    Dim newContentValue As String

    Public Property Mobile() As String
        Get
            Return Me.newMobileValue
        End Get
        Set(ByVal value As String)
            Me.newMobileValue = value
        End Set
    End Property

    Public Property Content() As String
        Get
            Return Me.newContentValue
        End Get
        Set(ByVal value As String)
            Me.newContentValue = value
        End Set
    End Property
End Class

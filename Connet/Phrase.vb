''' <summary>
''' A word of a sentence and every concept of the domain that has that word; a character that is
''' no word of the domain has none.
''' </summary>
Public Class Phrase
    Private _Phrase As String
    Private _Meaning As ArrayList
    Public Sub New(ByVal Str As String, ByVal Meaning As ArrayList)
        _Phrase = Str
        _Meaning = Meaning
    End Sub
    Public ReadOnly Property Phrase() As String
        Get
            Return _Phrase
        End Get
    End Property
    Public ReadOnly Property Meaning() As ArrayList
        Get
            Return _Meaning
        End Get
    End Property
End Class

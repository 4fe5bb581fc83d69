''' <summary>
''' A sentence: its Phrases, with its punctuation as plain strings between them.
''' </summary>
Public Class Sentence
    Private _Member As New ArrayList
    Public ReadOnly Property Member() As ArrayList
        Get
            Return _Member
        End Get
    End Property
End Class

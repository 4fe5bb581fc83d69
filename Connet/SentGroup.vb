''' <summary>
''' A group of sentences: Sentences or SentGroups.
''' </summary>
Public Class SentGroup
    Private _Member As New ArrayList
    Public ReadOnly Property Member() As ArrayList
        Get
            Return _Member
        End Get
    End Property
End Class

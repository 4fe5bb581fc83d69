''' <summary>
''' A paragraph of a Text: its SentGroups.
''' </summary>
Public Class Paragraph
    Private _Member As New ArrayList
    Public ReadOnly Property Member() As ArrayList
        Get
            Return _Member
        End Get
    End Property
End Class

''' <summary>
''' A text parsed against the words of a domain: a Paragraph for each line that is not empty, its
''' sentences in one SentGroup, and in each Sentence its phrases and, as plain strings, its
''' punctuation.
''' </summary>
Public Class Text
    Private Const Enders As String = "。！？!?；"
    Private _Domain As Domain
    Private _Member As New ArrayList
    Public Sub New(ByVal dm As Domain)
        _Domain = dm
    End Sub
    Public ReadOnly Property Member() As ArrayList
        Get
            Return _Member
        End Get
    End Property
    ''' <summary>
    ''' Phrases are found by forward maximum matching: at each place the longest word of the domain
    ''' that starts there, or else the one character, with no meaning.
    ''' </summary>
    Public Sub Parsing(ByVal Str As String)
        _Member.Clear()
        For Each Line As String In Str.Split(New Char() {vbCr, vbLf})
            If Line.Trim.Length = 0 Then Continue For
            Dim Para As New Paragraph
            Dim Group As New SentGroup
            Dim Snt As New Sentence
            Para.Member.Add(Group)
            _Member.Add(Para)
            Dim i As Integer = 0
            While i < Line.Length
                Dim c As Char = Line(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf Char.IsPunctuation(c) OrElse Char.IsSymbol(c) Then
                    Snt.Member.Add(c.ToString)
                    i += 1
                    If Enders.IndexOf(c) >= 0 Then
                        Group.Member.Add(Snt)
                        Snt = New Sentence
                    End If
                Else
                    Dim Run As Integer = i + 1
                    While Run < Line.Length AndAlso Not (Char.IsWhiteSpace(Line(Run)) OrElse Char.IsPunctuation(Line(Run)) OrElse Char.IsSymbol(Line(Run)))
                        Run += 1
                    End While
                    Dim Len As Integer = Run - i
                    Dim Found As ArrayList = _Domain.GetConcepts(Line.Substring(i, Len))
                    While Len > 1 AndAlso Found.Count = 0
                        Len -= 1
                        Found = _Domain.GetConcepts(Line.Substring(i, Len))
                    End While
                    Snt.Member.Add(New Phrase(Line.Substring(i, Len), Found))
                    i += Len
                End If
            End While
            If Snt.Member.Count > 0 Then Group.Member.Add(Snt)
        Next
    End Sub
End Class

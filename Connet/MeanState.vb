''' <summary>
''' A compound meaning of an action: who acts (Subject, may be Nothing), how (States), the Action
''' and what it acts on (ActObject, may be Nothing).
''' </summary>
Public Class MeanState
    Inherits Meaning
    Private _Action As Meaning
    Private _Subject As Meaning
    Private _ActObject As Meaning
    ''' <summary>
    ''' Holds the very list passed in, not a copy. Domain.Build passes a new range of the loaded
    ''' parts.
    ''' </summary>
    Private _States As ArrayList
    Public Sub New(ByVal dm As Domain, ByVal Action As Meaning, ByVal Subject As Meaning, ByVal ActObject As Meaning, ByVal States As ArrayList)
        MyBase.New(dm)
        _Action = Action
        _Subject = Subject
        _ActObject = ActObject
        _States = States
    End Sub
    Public ReadOnly Property Action() As Meaning
        Get
            Return _Action
        End Get
    End Property
    Public ReadOnly Property Subject() As Meaning
        Get
            Return _Subject
        End Get
    End Property
    Public ReadOnly Property ActObject() As Meaning
        Get
            Return _ActObject
        End Get
    End Property
    Public ReadOnly Property States() As ArrayList
        Get
            Return _States
        End Get
    End Property
    Friend Overrides Function Show(ByVal WithCode As Boolean) As String
        ' Subject comes first here, unlike in Parts. Without codes, subject 我, no states, action 吃
        ' and object 苹果 give "{我::吃:苹果}"; a Nothing part shows as empty.
        Return "{" + ShowPart(_Subject, WithCode) + ":" + ShowList(_States, WithCode) + ":" + ShowPart(_Action, WithCode) + ":" + ShowPart(_ActObject, WithCode) + "}"
    End Function
    Friend Overrides Function Parts() As ArrayList
        ' The stored order is Action, Subject, ActObject, then the states. Domain.Build reads
        ' P(0), P(1), P(2) and the rest in that order, so changing it breaks the loading of saved
        ' rows.
        Dim P As New ArrayList(New Object() {_Action, _Subject, _ActObject})
        P.AddRange(_States)
        Return P
    End Function
End Class

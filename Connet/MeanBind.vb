''' <summary>
''' A compound meaning: Bind qualifies Core, as 红 does 苹果.
''' </summary>
Public Class MeanBind
    Inherits Meaning
    ''' <summary>
    ''' Typed Object because Domain.Build passes a stored part as it is: Nothing, a plain value
    ''' string or a meaning.
    ''' </summary>
    Private _Bind As Object
    Private _Core As Meaning
    Public Sub New(ByVal dm As Domain, ByVal Bind As Object, ByVal Core As Meaning)
        MyBase.New(dm)
        _Bind = Bind
        _Core = Core
    End Sub
    Public ReadOnly Property Bind() As Object
        Get
            Return _Bind
        End Get
    End Property
    Public ReadOnly Property Core() As Meaning
        Get
            Return _Core
        End Get
    End Property
    Friend Overrides Function Show(ByVal WithCode As Boolean) As String
        Return "(" + ShowPart(_Bind, WithCode) + "+" + ShowPart(_Core, WithCode) + ")"
    End Function
    Friend Overrides Function Parts() As ArrayList
        ' Bind comes first, then Core, because Domain.Build reads P(0) as Bind and P(1) as Core.
        Return New ArrayList(New Object() {_Bind, _Core})
    End Function
End Class

''' <summary>
''' A compound meaning that joins its parameters by an operator.
''' </summary>
Public Class Logic
    Inherits Meaning
    Private _Operator As LogicType
    Private _Parameter As ArrayList
    Public Sub New(ByVal dm As Domain, ByVal Op As LogicType, ByVal Parameter As ArrayList)
        MyBase.New(dm)
        _Operator = Op
        _Parameter = Parameter
    End Sub
    Public ReadOnly Property [Operator]() As LogicType
        Get
            Return _Operator
        End Get
    End Property
    Public ReadOnly Property Parameter() As ArrayList
        Get
            Return _Parameter
        End Get
    End Property
    Friend Overrides Function Show(ByVal WithCode As Boolean) As String
        Return _Operator.ToString + "(" + ShowList(_Parameter, WithCode) + ")"
    End Function
    ''' <summary>
    ''' The operator's number first, then the parameters.
    ''' </summary>
    Friend Overrides Function Parts() As ArrayList
        Dim P As New ArrayList(New Object() {CInt(_Operator)})
        P.AddRange(_Parameter)
        Return P
    End Function
End Class

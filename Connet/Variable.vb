''' <summary>
''' The kind and name under which a meaning is stored, and by which Domain.GetObject finds it.
''' </summary>
Public Class Variable
    Public Enum ObjectType
        Concept
        MeanBind
        MeanState
        Logic
    End Enum
    Public Shared Function GetObjectType(ByVal Obj As Object) As ObjectType
        If TypeOf Obj Is Concept Then Return ObjectType.Concept
        If TypeOf Obj Is MeanBind Then Return ObjectType.MeanBind
        If TypeOf Obj Is MeanState Then Return ObjectType.MeanState
        Return ObjectType.Logic
    End Function
    ''' <summary>
    ''' A concept's code, or a compound's coded form.
    ''' </summary>
    Public Shared Function GetObjectName(ByVal Obj As Object) As String
        If TypeOf Obj Is Concept Then Return CType(Obj, Concept).Code
        Return Obj.ToString
    End Function
End Class

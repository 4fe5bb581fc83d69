''' <summary>
''' Declares an empty public class with no fields, members or behavior.
''' </summary>
Public Class Class1

End Class

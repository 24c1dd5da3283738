''' <summary>
''' Declares a public class whose body adds no fields, methods or behaviour.
''' </summary>
Public Class frmProcess

End Class

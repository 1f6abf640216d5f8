''' <summary>The suite's shared helpers; Precio creates one and calls none of them.</summary>
Public Class Funcion
End Class

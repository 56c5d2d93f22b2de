Namespace Funcion
    ' Funciones generales del programa: CierreCaja la crea y no llama a ninguno de sus miembros.
    Public Class Funcion
    End Class
End Namespace

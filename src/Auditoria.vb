Namespace SentAuditoria
    ' Auditoria del programa: CierreCaja la crea y no llama a ninguno de sus miembros.
    Public Class Auditoria
    End Class
End Namespace

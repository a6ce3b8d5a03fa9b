Imports LORVAVEX.PROCNASA.Classes

Namespace CONSOFT.WinForms.DORVOVIK.Forms
    ''' <summary>Positions (dbTABPUESS): find by key, create, modify.</summary>
    Public Class xPWC280010
        Inherits PuestoGrupoForm

        Public Sub New()
            MyBase.New("Puestos")
            ' Positions cannot be deleted from this screen: the button is hidden, and Eliminar
            ' reports nothing removed.
            btnEliminar.Visible = False
        End Sub

        Protected Overrides Function Buscar(ByVal clave As String) As CLS_HORARIO
            Return DORVOVIK_NET.CLS_POSITION.GetPuestoByClave(clave)
        End Function

        Protected Overrides Function Nuevo(ByVal clave As String) As CLS_HORARIO
            Return New DORVOVIK_NET.CLS_POSITION With {.Clave = clave}
        End Function

        Protected Overrides Function LeerPermisos(ByVal sistemaId As Integer, ByVal id As Integer) As CLS_PERMISOS
            Return CLS_PERMISOS.GetPermisosByPuestoAndSystem_(sistemaId, id)
        End Function

        Protected Overrides Function Eliminar() As Integer
            ' A result of 0 means no rows were removed, so Eliminar_Click shows no message and
            ' keeps the record on screen.
            Return 0
        End Function
    End Class
End Namespace

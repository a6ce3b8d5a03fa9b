Imports LORVAVEX.PROCNASA.Classes

Namespace CONSOFT.WinForms.DORVOVIK.Forms
    ''' <summary>Groups (dbGROUPS): find by key, create, modify, delete.</summary>
    Public Class xPWC290010
        Inherits PuestoGrupoForm

        Public Sub New()
            MyBase.New("Grupos")
        End Sub

        Protected Overrides Function Buscar(ByVal clave As String) As CLS_HORARIO
            ' Groups are looked up by code. Nothing makes the base start a new group with the
            ' typed key.
            Return DORVOVIK_NET.CLS_GROUP.GetGroupByCode(clave)
        End Function

        Protected Overrides Function Nuevo(ByVal clave As String) As CLS_HORARIO
            Return New DORVOVIK_NET.CLS_GROUP With {.Clave = clave}
        End Function

        Protected Overrides Function LeerPermisos(ByVal sistemaId As Integer, ByVal id As Integer) As CLS_PERMISOS
            Return CLS_PERMISOS.GetPermisosByGroupAndSystem_(sistemaId, id)
        End Function

        Protected Overrides Function Eliminar() As Integer
            ' Deletes by the record's key rather than its ID. A result above 0 makes the base
            ' clear the screen.
            Return CType(registro, CLS_GROUP).Delete(CType(registro, CLS_GROUP).Clave)
        End Function
    End Class
End Namespace

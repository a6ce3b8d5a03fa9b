Imports LORVAVEX.PROCNASA.Classes

Namespace DORVOVIK_NET
    ''' <summary>
    ''' A catalogue of keys and descriptions: the list, and a record to add ("Nuevo", then
    ''' "Guardar") or to modify (pick it, then "Guardar"). The systems and permissions screens.
    ''' </summary>
    Public MustInherit Class CatalogoForm
        Inherits Form

        ''' <summary>
        ''' Item i of the list matches row i of registros; Seleccionar and Guardar_Click index the
        ''' table by list position.
        ''' </summary>
        Protected Friend ReadOnly lstRegistros As New ListBox With {.Dock = DockStyle.Fill}
        Protected Friend ReadOnly txtClave As New TextBox
        Protected Friend ReadOnly txtDescripcion As New TextBox With {.Width = 250}
        Protected Friend ReadOnly btnNuevo As New Button With {.Text = "Nuevo"}
        Protected Friend ReadOnly btnGuardar As New Button With {.Text = "Guardar"}
        ''' <summary>
        ''' Empty strip at the top for a subclass's own controls; PC150010 puts its system picker
        ''' here.
        ''' </summary>
        Protected ReadOnly encabezado As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        ' Columns: ID, key, description.
        Private registros As DataTable

        Protected Sub New(ByVal titulo As String)
            Text = titulo
            Size = New Size(480, 420)
            Dim edicion As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
            edicion.Controls.AddRange(New Control() {New Label With {.Text = "Clave", .AutoSize = True}, txtClave,
                New Label With {.Text = "Descripcion", .AutoSize = True}, txtDescripcion, btnNuevo, btnGuardar})
            ' The Fill list is added first, so it takes the space left after the top and bottom
            ' strips dock.
            Controls.AddRange(New Control() {lstRegistros, encabezado, edicion})
            AddHandler lstRegistros.SelectedIndexChanged, AddressOf Seleccionar
            ' Clearing the selection empties both text boxes through Seleccionar and makes the
            ' next Guardar an add.
            AddHandler btnNuevo.Click, Sub() lstRegistros.ClearSelected()
            AddHandler btnGuardar.Click, AddressOf Guardar_Click
        End Sub

        ''' <summary>
        ''' The first three columns must be ID, key and description, in that order, because they are
        ''' read by position.
        ''' </summary>
        Protected MustOverride Function Leer() As DataTable
        Protected MustOverride Sub Agregar(ByVal clave As String, ByVal descripcion As String)
        Protected MustOverride Sub Modificar(ByVal id As Integer, ByVal clave As String, ByVal descripcion As String)

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            Recargar()
            MyBase.OnLoad(e)
        End Sub

        ''' <summary>
        ''' Rebuilding the list drops the selection, so the next save adds a record unless one is
        ''' picked.
        ''' </summary>
        Protected Sub Recargar()
            registros = Leer()
            lstRegistros.Items.Clear()
            For Each dr As DataRow In registros.Rows
                lstRegistros.Items.Add(dr(1).ToString & " - " & dr(2).ToString)
            Next
        End Sub

        Private Sub Seleccionar(ByVal sender As Object, ByVal e As EventArgs)
            Dim i As Integer = lstRegistros.SelectedIndex
            ' An index of -1 (nothing picked) clears the boxes.
            txtClave.Text = If(i < 0, "", registros.Rows(i)(1).ToString)
            txtDescripcion.Text = If(i < 0, "", registros.Rows(i)(2).ToString)
        End Sub

        Private Sub Guardar_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim clave As String = txtClave.Text.Trim
            ' A blank key saves nothing.
            If clave = "" Then Return
            ' No selection means add. A selection means modify the row at that position, using the
            ' ID in column 0.
            If lstRegistros.SelectedIndex < 0 Then
                Agregar(clave, txtDescripcion.Text.Trim)
            Else
                Modificar(CInt(registros.Rows(lstRegistros.SelectedIndex)(0)), clave, txtDescripcion.Text.Trim)
            End If
            ' Reloading shows the stored values after the save.
            Recargar()
        End Sub
    End Class

    ''' <summary>The catalogue of systems (dbSISTEMAS).</summary>
    Public Class PC160010
        Inherits CatalogoForm

        Public Sub New()
            MyBase.New("Sistemas")
        End Sub

        Protected Overrides Function Leer() As DataTable
            Return CLS_SISTEMA.GetAllSistemas_()
        End Function

        Protected Overrides Sub Agregar(ByVal clave As String, ByVal descripcion As String)
            CLS_SISTEMA.Insert_(clave, descripcion)
        End Sub

        Protected Overrides Sub Modificar(ByVal id As Integer, ByVal clave As String, ByVal descripcion As String)
            CLS_SISTEMA.Update_(id, clave, descripcion)
        End Sub
    End Class

    ''' <summary>The permissions of the system picked at the top (dbPERMISOS).</summary>
    Public Class PC150010
        Inherits CatalogoForm

        Protected Friend ReadOnly cboSistema As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 250}

        Public Sub New()
            MyBase.New("Permisos")
            encabezado.Controls.AddRange(New Control() {New Label With {.Text = "Sistema", .AutoSize = True}, cboSistema})
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            cboSistema.DisplayMember = "CVESIS99"
            cboSistema.ValueMember = "ID"
            cboSistema.DataSource = CLS_SISTEMA.GetAllSistemas_()
            ' The handler is added after binding, so binding the data source does not trigger a
            ' reload before the first one in the base OnLoad. Each later pick reloads the list for
            ' that system.
            AddHandler cboSistema.SelectedIndexChanged, Sub() Recargar()
            MyBase.OnLoad(e)
        End Sub

        Private ReadOnly Property SistemaId As Integer
            Get
                ' Returns 0 when no system is selected, for example when the systems table is
                ' empty.
                Return CInt(If(cboSistema.SelectedValue, 0))
            End Get
        End Property

        Protected Overrides Function Leer() As DataTable
            Return CLS_PERMISOS.GetPermisosBySystem_(SistemaId)
        End Function

        Protected Overrides Sub Agregar(ByVal clave As String, ByVal descripcion As String)
            CLS_PERMISOS.Insert_(SistemaId, clave, descripcion)
        End Sub

        Protected Overrides Sub Modificar(ByVal id As Integer, ByVal clave As String, ByVal descripcion As String)
            ' Updates by permission ID, so the system stays as stored, while Agregar uses the
            ' system picked at the top.
            CLS_PERMISOS.Update_(id, clave, descripcion)
        End Sub
    End Class
End Namespace

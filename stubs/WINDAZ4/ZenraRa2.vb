' Stands in for the maker's library WINDAZ4: the second version of the ZenraRa definitions (schema
' renrovan): groups, pre-processes, relations, screens with their six child lists, projects and menus.
Imports System.Globalization
Imports System.Reflection

Namespace ZenraRa2
    ''' <summary>An entity whose properties are the columns of its table, read from a DataRow or from the API's JSON.</summary>
    Public MustInherit Class Entidad(Of T As {Entidad(Of T), New})
        Public Sub New()
        End Sub

        Public Sub New(row As DataRow)
            Cargar(row)
        End Sub

        Private Sub Cargar(row As DataRow)
            For Each p In GetType(T).GetProperties()
                If row.Table.Columns.Contains(p.Name) AndAlso Not IsDBNull(row(p.Name)) Then
                    p.SetValue(Me, Convert.ChangeType(row(p.Name), If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType), CultureInfo.InvariantCulture))
                End If
            Next
        End Sub

        Public Shared Function ListaDesdeTabla(dt As DataTable) As List(Of T)
            Dim lista As New List(Of T)
            For Each row As DataRow In dt.Rows
                Dim item As New T()
                item.Cargar(row)
                lista.Add(item)
            Next
            Return lista
        End Function
    End Class

    Public Class Grupo
        Inherits Entidad(Of Grupo)
        Public Property Id As Short?
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Modificacion As DateTime
        Public Property Usuario As Integer?
    End Class

    Public Class PreProceso
        Inherits Entidad(Of PreProceso)
        Public Sub New()
        End Sub
        Public Sub New(row As DataRow)
            MyBase.New(row)
        End Sub
        Public Property Id As Integer?
        Public Property Nombre As String
        Public Property Sql As String
        Public Property Modificacion As DateTime
        Public Property Usuario As Integer?
    End Class

    Public Class Relacion
        Inherits Entidad(Of Relacion)
        Public Property Tipo As String
        Public Property IdOriginal As Integer
        Public Property IdNuevo As Integer
    End Class

    Public Class Pantalla
        Inherits Entidad(Of Pantalla)
        Public Sub New()
        End Sub
        Public Sub New(row As DataRow)
            MyBase.New(row)
        End Sub
        Public Property Id As Integer?
        Public Property GrupoId As Short?
        Public Property Nombre As String
        Public Property Descripcion As String
        Public Property Sql As String
        Public Property Orden As Integer?
        Public Property Habilitada As Boolean
        Public Property ListaBlanca As String
        Public Property ListaNegra As String
        Public Property Borrado As Boolean
        Public Property Instalacion As DateTime?
        Public Property Modificacion As DateTime
        Public Property Usuario As Integer?
    End Class

    ''' <summary>One row of a screen's child lists: fields, sub-screens, prints, buttons, charts and links.</summary>
    Public MustInherit Class ItemPantalla(Of T As {ItemPantalla(Of T), New})
        Inherits Entidad(Of T)
        Public Property PantallaId As Integer
        Public Property Id As Integer?
        Public Property Nombre As String
        Public Property Orden As Integer?
        Public Property Definicion As String
        Public Property Usuario As Integer?
    End Class

    Public Class Campo
        Inherits ItemPantalla(Of Campo)
    End Class

    Public Class SubPantalla
        Inherits ItemPantalla(Of SubPantalla)
    End Class

    Public Class Impresion
        Inherits ItemPantalla(Of Impresion)
    End Class

    Public Class Boton
        Inherits ItemPantalla(Of Boton)
    End Class

    Public Class Grafico
        Inherits ItemPantalla(Of Grafico)
    End Class

    Public Class Link
        Inherits ItemPantalla(Of Link)
    End Class

    Public Class Proyecto
        Inherits Entidad(Of Proyecto)
        Public Sub New()
        End Sub
        Public Sub New(row As DataRow)
            MyBase.New(row)
        End Sub
        Public Property Id As Integer
        Public Property Nombre As String
        Public Property Descripcion As String
        Public Property Modificacion As DateTime
        Public Property Usuario As Integer?
    End Class

    ''' <summary>A project's menu item; the Emp* columns are the client's own settings of it.</summary>
    Public Class ItemMenu
        Inherits Entidad(Of ItemMenu)
        Public Property ProyectoId As Integer
        Public Property Id As Integer
        Public Property Padre As Integer?
        Public Property Descripcion As String
        Public Property Orden As Integer?
        Public Property Accion As Integer?
        Public Property Parametro As Integer?
        Public Property AbreNuevaVentana As Boolean
        Public Property Habilitado As Boolean
        Public Property Visible As Boolean
        Public Property Modificacion As DateTime?
        Public Property Usuario As Integer?
        Public Property EmpDescripcion As String
        Public Property EmpPadre As Integer?
        Public Property EmpOrden As Integer?
        Public Property EmpAccion As Integer?
        Public Property EmpParametro As Integer?
        Public Property EmpAbreNuevaVentana As Boolean?
        Public Property EmpHabilitado As Boolean?
        Public Property EmpVisible As Boolean?
        Public Property EmpModificacion As DateTime?
        Public Property EmpUsuario As Integer?
    End Class

    ''' <summary>
    ''' The second version's definitions. Selects answer Nothing on failure, an _Insert answers Nothing
    ''' on failure and the entity otherwise, _Update and _Delete a Boolean; each sets MessageError.
    ''' </summary>
    Public Class ZenraRaLogica
        Inherits LogicaBase

        Private Const Hijas = "BaseCampos SubPantallas Impresiones Botones Graficos Links"

        Public Function Grupos_Select(Optional id As Short? = Nothing, Optional codigo As String = Nothing, Optional descripcion As String = Nothing,
                                      Optional usuario As Integer? = Nothing, Optional modificacion As DateTime? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.Grupos", "Id", tran, "Id", id, "Codigo", codigo, "Descripcion", descripcion, "Usuario", usuario, "Modificacion", modificacion)
        End Function

        Public Function Grupos_Insert(grupo As Grupo, Optional tran As SqlTransaction = Nothing) As Object
            Return Insertar("renrovan.Grupos", grupo, tran)
        End Function

        Public Function PreProcesos_Select(Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.PreProcesos", "Id", tran, "Id", id, "Nombre", nombre)
        End Function

        Public Function PreProcesos_Insert(preProceso As PreProceso, generaId As Boolean, Optional tran As SqlTransaction = Nothing) As Object
            If generaId Then preProceso.Id = SiguienteId("renrovan.PreProcesos", tran)
            Return Insertar("renrovan.PreProcesos", preProceso, tran)
        End Function

        Public Function PreProcesos_Update(preProceso As PreProceso, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Actualizar("renrovan.PreProcesos", preProceso, {"Id"}, tran)
        End Function

        Public Function Relaciones_Select(Optional tipo As String = Nothing, Optional idOriginal As Integer? = Nothing, Optional idNuevo As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.Relaciones", "Tipo, IdOriginal", tran, "Tipo", tipo, "IdOriginal", idOriginal, "IdNuevo", idNuevo)
        End Function

        Public Function Relaciones_Insert(tipo As String, idOriginal As Integer, idNuevo As Integer, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Insertar("renrovan.Relaciones", New Relacion With {.Tipo = tipo, .IdOriginal = idOriginal, .IdNuevo = idNuevo}, tran) IsNot Nothing
        End Function

        Public Function Pantallas_Select(Optional id As Integer? = Nothing, Optional grupoId As Short? = Nothing, Optional nombre As String = Nothing, Optional habilitada As Boolean? = Nothing,
                                         Optional usuario As Integer? = Nothing, Optional Borrado As Boolean? = Nothing, Optional orden As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.Pantallas", "Id", tran, "Id", id, "GrupoId", grupoId, "Nombre", nombre, "Habilitada", habilitada, "Usuario", usuario, "Borrado", Borrado, "Orden", orden)
        End Function

        Public Function Pantallas_Insert(pantalla As Pantalla, generaId As Boolean, Optional tran As SqlTransaction = Nothing) As Object
            If generaId Then pantalla.Id = SiguienteId("renrovan.Pantallas", tran)
            Return Insertar("renrovan.Pantallas", pantalla, tran)
        End Function

        Public Function Pantallas_Update(pantalla As Pantalla, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Actualizar("renrovan.Pantallas", pantalla, {"Id"}, tran)
        End Function

        Public Function BaseCampos_Select(pantallaId As Integer, Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional usuario As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.BaseCampos", "Orden, Id", tran, "PantallaId", pantallaId, "Id", id, "Nombre", nombre, "Usuario", usuario)
        End Function
        Public Function BaseCampos_Insert(campo As Campo, Optional tran As SqlTransaction = Nothing) As Object
            Return Insertar("renrovan.BaseCampos", campo, tran)
        End Function
        Public Function BaseCampos_Delete(pantallaId As Integer, id As Integer, usuario As Integer?, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Borrar("renrovan.BaseCampos", pantallaId, id, tran)
        End Function

        Public Function SubPantallas_Select(pantallaId As Integer, Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional usuario As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.SubPantallas", "Orden, Id", tran, "PantallaId", pantallaId, "Id", id, "Nombre", nombre, "Usuario", usuario)
        End Function
        Public Function SubPantallas_Insert(subPantalla As SubPantalla, Optional tran As SqlTransaction = Nothing) As Object
            Return Insertar("renrovan.SubPantallas", subPantalla, tran)
        End Function
        Public Function SubPantallas_Delete(pantallaId As Integer, id As Integer, usuario As Integer?, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Borrar("renrovan.SubPantallas", pantallaId, id, tran)
        End Function

        Public Function Impresiones_Select(pantallaId As Integer, Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.Impresiones", "Orden, Id", tran, "PantallaId", pantallaId, "Id", id, "Nombre", nombre)
        End Function
        Public Function Impresiones_Insert(impresion As Impresion, Optional tran As SqlTransaction = Nothing) As Object
            Return Insertar("renrovan.Impresiones", impresion, tran)
        End Function
        Public Function Impresiones_Delete(pantallaId As Integer, id As Integer, usuario As Integer?, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Borrar("renrovan.Impresiones", pantallaId, id, tran)
        End Function

        Public Function Botones_Select(pantallaId As Integer, Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.Botones", "Orden, Id", tran, "PantallaId", pantallaId, "Id", id, "Nombre", nombre)
        End Function
        Public Function Botones_Insert(boton As Boton, Optional tran As SqlTransaction = Nothing) As Object
            Return Insertar("renrovan.Botones", boton, tran)
        End Function
        Public Function Botones_Delete(pantallaId As Integer, id As Integer, usuario As Integer?, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Borrar("renrovan.Botones", pantallaId, id, tran)
        End Function

        Public Function Graficos_Select(pantallaId As Integer, Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.Graficos", "Orden, Id", tran, "PantallaId", pantallaId, "Id", id, "Nombre", nombre)
        End Function
        Public Function Graficos_Insert(grafico As Grafico, Optional tran As SqlTransaction = Nothing) As Object
            Return Insertar("renrovan.Graficos", grafico, tran)
        End Function
        Public Function Graficos_Delete(pantallaId As Integer, id As Integer, usuario As Integer?, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Borrar("renrovan.Graficos", pantallaId, id, tran)
        End Function

        Public Function Links_Select(pantallaId As Integer, Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.Links", "Orden, Id", tran, "PantallaId", pantallaId, "Id", id, "Nombre", nombre)
        End Function
        Public Function Links_Insert(link As Link, Optional tran As SqlTransaction = Nothing) As Object
            Return Insertar("renrovan.Links", link, tran)
        End Function
        Public Function Links_Delete(pantallaId As Integer, id As Integer, usuario As Integer?, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Borrar("renrovan.Links", pantallaId, id, tran)
        End Function

        Public Function Proyectos_Select(Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.Proyectos", "Id", tran, "Id", id, "Nombre", nombre)
        End Function

        Public Function Proyectos_Insert(proyecto As Proyecto, generaId As Boolean, Optional tran As SqlTransaction = Nothing) As Object
            If generaId Then proyecto.Id = SiguienteId("renrovan.Proyectos", tran)
            Return Insertar("renrovan.Proyectos", proyecto, tran)
        End Function

        Public Function Proyectos_Update(proyecto As Proyecto, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Actualizar("renrovan.Proyectos", proyecto, {"Id"}, tran)
        End Function

        Public Function Menu_Select(Optional proyectoId As Integer? = Nothing, Optional id As Integer? = Nothing, Optional padre As Integer? = Nothing, Optional descripcion As String = Nothing,
                                    Optional habilitado As Boolean? = Nothing, Optional visible As Boolean? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM renrovan.Menu", "ProyectoId, Id", tran, "ProyectoId", proyectoId, "Id", id, "Padre", padre, "Descripcion", descripcion, "Habilitado", habilitado, "Visible", visible)
        End Function

        Public Function Menu_Insert(item As ItemMenu, generaId As Boolean, Optional tran As SqlTransaction = Nothing) As Object
            If generaId Then item.Id = SiguienteId("renrovan.Menu", tran)
            Return Insertar("renrovan.Menu", item, tran)
        End Function

        ''' <summary>Updates a menu item; its client's Emp* settings only when actualizaEmp.</summary>
        Public Function Menu_Update(item As ItemMenu, actualizaEmp As Boolean, Optional tran As SqlTransaction = Nothing) As Boolean
            Return Actualizar("renrovan.Menu", item, {"ProyectoId", "Id"}, tran, Function(p) actualizaEmp OrElse Not p.Name.StartsWith("Emp"))
        End Function

        ''' <summary>The INSERT script of a group, for the backup file.</summary>
        Public Function ScriptInsert_GenerarGrupo(id As Short?) As String
            Return Script("[renrovan].[Grupos]", Grupos_Select(id))
        End Function

        ''' <summary>The INSERT script of a screen with its six child lists, for the backup file.</summary>
        Public Function ScriptInsert_GenerarPantalla(id As Integer) As String
            Dim texto = Script("[renrovan].[Pantallas]", Pantallas_Select(id))
            For Each hija In Hijas.Split(" "c)
                texto &= Script($"[renrovan].[{hija}]", Filtrar($"SELECT * FROM renrovan.{hija}", "Orden, Id", Nothing, "PantallaId", id))
            Next
            Return texto
        End Function

        ''' <summary>
        ''' Moves the company's own v1 consultas, ABMs and procesos (negative ids) that have no relation
        ''' yet into v2 screens of group 9999, their parameters as fields, and records each relation.
        ''' </summary>
        Public Function MigrarV2(tran As SqlTransaction) As Boolean
            Dim origenes = {({"C", "dbo.RENROVAN_CONSULTAS", "C_ID", "C_NOMBRE", "dbo.RENROVAN_CONSULTAS_PARAMETROS", "CP_CONSULTA", "CP"}),
                            ({"A", "dbo.RENROVAN_ABMS", "A_ID", "A_NOMBRE", "dbo.RENROVAN_ABMS_PARAMETROS", "AP_ABM", "AP"}),
                            ({"P", "dbo.RENROVAN_PROCESOS", "P_ID", "P_NOMBRE", "dbo.RENROVAN_PROCESOS_PARAMETROS", "PP_PROCESO", "PP"})}
            For Each o In origenes
                Dim pendientes = Consultar($"SELECT * FROM {o(1)} v WHERE v.""{o(2)}"" < 0 AND NOT EXISTS (SELECT 1 FROM renrovan.Relaciones r WHERE r.Tipo = @tipo AND r.IdOriginal = v.""{o(2)}"") ORDER BY v.""{o(2)}"" DESC",
                                           tran, "@tipo", o(0))
                If pendientes Is Nothing Then Return False
                For Each fila As DataRow In pendientes.Rows
                    Dim minimo = Consultar("SELECT MIN(Id) FROM renrovan.Pantallas", tran)
                    If minimo Is Nothing Then Return False
                    Dim nueva As New Pantalla With {.Id = Math.Min(0, If(IsDBNull(minimo.Rows(0)(0)), 0, CInt(minimo.Rows(0)(0)))) - 1, .GrupoId = 9999,
                        .Nombre = CStr(fila(o(3))), .Habilitada = True, .Instalacion = Now, .Modificacion = Now}
                    If Pantallas_Insert(nueva, False, tran) Is Nothing Then Return False
                    Dim parametros = Filtrar($"SELECT * FROM {o(4)}", "2", tran, $"""{o(5)}""", fila(o(2)))
                    If parametros Is Nothing Then Return False
                    For Each parametro As DataRow In parametros.Rows
                        Dim campo As New Campo With {.PantallaId = nueva.Id, .Id = CInt(parametro($"{o(6)}_ORDEN")), .Orden = .Id, .Nombre = CStr(parametro($"{o(6)}_NOMBRE"))}
                        If BaseCampos_Insert(campo, tran) Is Nothing Then Return False
                    Next
                    If Not Relaciones_Insert(o(0), CInt(fila(o(2))), nueva.Id, tran) Then Return False
                Next
            Next
            Return True
        End Function

        Private Function SiguienteId(tabla As String, tran As SqlTransaction) As Integer
            Return CInt(Consultar($"SELECT COALESCE(MAX(Id), 0) + 1 FROM {tabla}", tran).Rows(0)(0))
        End Function

        Private Function Insertar(tabla As String, entidad As Object, tran As SqlTransaction) As Object
            Dim props = entidad.GetType().GetProperties()
            Dim sql = $"INSERT INTO {tabla} ({String.Join(", ", props.Select(Function(p) p.Name))}) VALUES ({String.Join(", ", props.Select(Function(p) "@" & p.Name))})"
            Return If(Ejecutar(sql, tran, Valores(entidad, props)), entidad, Nothing)
        End Function

        Private Function Actualizar(tabla As String, entidad As Object, claves As String(), tran As SqlTransaction, Optional incluye As Func(Of PropertyInfo, Boolean) = Nothing) As Boolean
            Dim props = entidad.GetType().GetProperties().Where(Function(p) claves.Contains(p.Name) OrElse incluye Is Nothing OrElse incluye(p)).ToArray()
            Dim sql = $"UPDATE {tabla} SET {String.Join(", ", props.Where(Function(p) Not claves.Contains(p.Name)).Select(Function(p) p.Name & " = @" & p.Name))} " &
                      $"WHERE {String.Join(" AND ", claves.Select(Function(c) c & " = @" & c))}"
            Return Ejecutar(sql, tran, Valores(entidad, props))
        End Function

        Private Function Borrar(tabla As String, pantallaId As Integer, id As Integer, tran As SqlTransaction) As Boolean
            Return Ejecutar($"DELETE FROM {tabla} WHERE PantallaId = @pantallaId AND Id = @id", tran, "@pantallaId", pantallaId, "@id", id)
        End Function

        Private Shared Function Valores(entidad As Object, props As IEnumerable(Of PropertyInfo)) As Object()
            Return props.SelectMany(Function(p) {"@" & p.Name, If(p.GetValue(entidad), p.PropertyType)}).ToArray()
        End Function

        Private Function Script(tabla As String, dt As DataTable) As String
            If dt Is Nothing Then Throw New DataException(MessageError)
            If dt.Rows.Count = 0 Then Return String.Empty
            Dim filas = dt.Rows.Cast(Of DataRow).Select(Function(r) "(" & String.Join(",", r.ItemArray.Select(AddressOf Literal)) & ")")
            Return $"INSERT INTO {tabla}({String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))}){Environment.NewLine}VALUES {String.Join("," & Environment.NewLine, filas)}{Environment.NewLine}"
        End Function

        Private Shared Function Literal(valor As Object) As String
            If IsDBNull(valor) Then Return "NULL"
            If TypeOf valor Is String Then Return "N'" & CStr(valor).Replace("'", "''") & "'"
            If TypeOf valor Is Boolean Then Return If(CBool(valor), "1", "0")
            If TypeOf valor Is DateTime Then Return "N'" & CDate(valor).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
            Return Convert.ToString(valor, CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

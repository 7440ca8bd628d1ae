' Stands in for the maker's library WINDAZ4: data access on System.Data.SqlClient.

''' <summary>Opens the connection to a company database and reads tables through it.</summary>
Public Class AccesoDatos
    Public Property Conexion As SqlConnection

    Public Function Abrir(servidor As String, baseDatos As String, usuario As String, password As String, ByRef mensaje As String,
                          Optional autenticacionSql As Boolean = True, Optional timeout As Integer = 30, Optional integrada As Boolean = False) As Boolean
        Try
            Dim datos As New SqlConnectionStringBuilder With {.DataSource = servidor, .InitialCatalog = baseDatos, .ConnectTimeout = timeout,
                .IntegratedSecurity = integrada OrElse Not autenticacionSql}
            If Not datos.IntegratedSecurity Then datos.UserID = usuario : datos.Password = password
            Conexion = New SqlConnection(datos.ConnectionString)
            Conexion.Open()
            Return True
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
            mensaje = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Runs a query into a table named nombre; on failure answers Nothing and leaves the error in mensaje.</summary>
    Public Function Tabla(sql As String, nombre As String, tran As SqlTransaction, ByRef mensaje As String) As DataTable
        Try
            Dim dt As New DataTable(nombre)
            Using adaptador As New SqlDataAdapter(New SqlCommand(sql, Conexion, tran))
                adaptador.Fill(dt)
            End Using
            mensaje = String.Empty
            Return dt
        Catch ex As SqlException
            mensaje = ex.Message
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' Base of every logica class: runs parameterized SQL through the connection and transaction it is
''' given, and keeps the last error in MessageError.
''' </summary>
Public MustInherit Class LogicaBase
    Public Property Conexion As SqlConnection
    Public Property MessageError As String = String.Empty

    Public Sub InicializarC(oCon As SqlConnection)
        Conexion = oCon
    End Sub

    Public Function EmpezarTransaccion(Optional nivel As IsolationLevel = IsolationLevel.ReadCommitted) As SqlTransaction
        Return Conexion.BeginTransaction(nivel)
    End Function

    Public Sub ConfirmarTransaccion(tran As SqlTransaction)
        If tran?.Connection IsNot Nothing Then tran.Commit()
    End Sub

    Public Sub CancelarTransaccion(tran As SqlTransaction)
        If tran?.Connection IsNot Nothing Then tran.Rollback()
    End Sub

    ''' <summary>A command whose parameters are given as name, value pairs; a Type instead of a value is a typed NULL.</summary>
    Protected Function Comando(sql As String, tran As SqlTransaction, ParamArray parametros As Object()) As SqlCommand
        Dim cmd As New SqlCommand(sql, Conexion, tran)
        For i = 0 To parametros.Length - 1 Step 2
            Dim valor = parametros(i + 1)
            If TypeOf valor Is Type Then
                cmd.Parameters.Add(New SqlParameter(CStr(parametros(i)), TipoSql(CType(valor, Type))) With {.Value = DBNull.Value})
            ElseIf valor Is Nothing Then
                cmd.Parameters.Add(New SqlParameter(CStr(parametros(i)), SqlDbType.NVarChar) With {.Value = DBNull.Value})
            Else
                cmd.Parameters.Add(New SqlParameter(CStr(parametros(i)), TipoSql(valor.GetType())) With {.Value = valor})
            End If
        Next
        Return cmd
    End Function

    Protected Shared Function TipoSql(tipo As Type) As SqlDbType
        Select Case Type.GetTypeCode(If(Nullable.GetUnderlyingType(tipo), tipo))
            Case TypeCode.Int16 : Return SqlDbType.SmallInt
            Case TypeCode.Int32 : Return SqlDbType.Int
            Case TypeCode.Int64 : Return SqlDbType.BigInt
            Case TypeCode.Boolean : Return SqlDbType.Bit
            Case TypeCode.DateTime : Return SqlDbType.DateTime2
            Case TypeCode.Decimal : Return SqlDbType.Decimal
            Case TypeCode.Double : Return SqlDbType.Float
            Case Else : Return SqlDbType.NVarChar
        End Select
    End Function

    ''' <summary>Reads a query into a table; on failure answers Nothing and sets MessageError.</summary>
    Protected Function Consultar(sql As String, tran As SqlTransaction, ParamArray parametros As Object()) As DataTable
        MessageError = String.Empty
        Try
            Dim dt As New DataTable()
            Using adaptador As New SqlDataAdapter(Comando(sql, tran, parametros))
                adaptador.Fill(dt)
            End Using
            Return dt
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            MessageError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads sql ordered by orden, filtered by each (column, value) pair whose value is given; Nothing
    ''' and "" filter nothing.
    ''' </summary>
    Protected Function Filtrar(sql As String, orden As String, tran As SqlTransaction, ParamArray filtros As Object()) As DataTable
        Dim condiciones As New List(Of String)
        Dim parametros As New List(Of Object)
        For i = 0 To filtros.Length - 1 Step 2
            If filtros(i + 1) Is Nothing OrElse "".Equals(filtros(i + 1)) Then Continue For
            condiciones.Add($"{filtros(i)} = @f{i}")
            parametros.AddRange({"@f" & i, filtros(i + 1)})
        Next
        If condiciones.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", condiciones)
        Return Consultar(sql & " ORDER BY " & orden, tran, parametros.ToArray())
    End Function

    ''' <summary>The rows of a child table whose column padre is id, optionally filtered by name and order.</summary>
    Protected Function Hijos(tabla As String, padre As String, id As Integer, columnaNombre As String, nombre As String, tran As SqlTransaction, ParamArray orden As Object()) As DataTable
        Dim filtros As New List(Of Object) From {$"""{padre}""", id, $"""{columnaNombre}""", nombre}
        If orden.Length = 2 Then filtros.AddRange({$"""{orden(0)}""", orden(1)})
        Return Filtrar("SELECT * FROM " & tabla, "2", tran, filtros.ToArray())
    End Function

    ''' <summary>Runs a statement; answers whether it touched a row, and sets MessageError on failure.</summary>
    Protected Function Ejecutar(sql As String, tran As SqlTransaction, ParamArray parametros As Object()) As Boolean
        MessageError = String.Empty
        Try
            If Comando(sql, tran, parametros).ExecuteNonQuery() > 0 Then Return True
            MessageError = "No se encontró el registro"
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            MessageError = ex.Message
        End Try
        Return False
    End Function
End Class

''' <summary>The company's parameters (table RENROVAN_PARAMETROS).</summary>
Public Class ParametrosLogica
    Inherits LogicaBase

    Public Function Valor(codigo As String, tipo As String, tran As SqlTransaction) As String
        Dim dt = Consultar("SELECT ""PA_VALOR"" FROM dbo.RENROVAN_PARAMETROS WHERE ""PA_CODIGO"" = @codigo AND ""PA_TIPO"" = @tipo", tran, "@codigo", codigo, "@tipo", tipo)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return Nothing
        Return CStr(dt.Rows(0)(0))
    End Function
End Class

Namespace Usuarios
    ''' <summary>The ERP's users (table RENROVAN_USUARIOS).</summary>
    Public Class UsuarioLogica
        Inherits LogicaBase

        Public Function BuscarUsuarioPorNombre(nombre As String, tran As SqlTransaction) As DataTable
            Return Consultar("SELECT * FROM dbo.RENROVAN_USUARIOS WHERE UPPER(""U_NOMBRE"") = UPPER(@nombre)", tran, "@nombre", nombre)
        End Function
    End Class
End Namespace

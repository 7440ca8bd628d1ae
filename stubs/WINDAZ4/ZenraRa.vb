' Stands in for the maker's library WINDAZ4: the first version of the ZenraRa definitions (consultas,
' ABMs, procesos, proy projects and PRGs), as 001 backs them up and 004 brings PRGs into them.

Namespace ZenraRa
    ''' <summary>Consultas and their parameters, details, totals, prints and buttons.</summary>
    Public Class ConsultasLogica
        Inherits LogicaBase

        Public Function ConsultasTraer(Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional usuario As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT c.*, u.""U_NOMBRE"" AS ""C_USUARIO_DES"" FROM dbo.RENROVAN_CONSULTAS c LEFT JOIN dbo.RENROVAN_USUARIOS u ON u.""U_USUARIO"" = c.""C_USUARIO""",
                           "c.""C_ID""", tran, "c.""C_ID""", id, "c.""C_NOMBRE""", nombre, "c.""C_USUARIO""", usuario)
        End Function

        Public Function ParametrosTraerPorConsulta(id As Integer, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_CONSULTAS_PARAMETROS", "CP_CONSULTA", id, "CP_NOMBRE", nombre, tran)
        End Function

        Public Function DetallesTraerPorConsulta(id As Integer, Optional nombre As String = Nothing, Optional orden As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_CONSULTAS_DETALLE", "CD_CONSULTA", id, "CD_NOMBRE", nombre, tran, "CD_ORDEN", orden)
        End Function

        Public Function TotalesTraerPorConsulta(id As Integer, Optional nombre As String = Nothing, Optional orden As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_CONSULTAS_TOTALES", "CT_CONSULTA", id, "CT_NOMBRE", nombre, tran, "CT_ORDEN", orden)
        End Function

        Public Function ImpresionesTraerPorConsulta(id As Integer, Optional nombre As String = Nothing, Optional orden As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_CONSULTAS_IMPRESIONES", "CI_CONSULTA", id, "CI_NOMBRE", nombre, tran, "CI_ORDEN", orden)
        End Function

        Public Function BotonesTraerPorConsulta(id As Integer, Optional nombre As String = Nothing, Optional orden As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_CONSULTAS_BOTONES", "CB_CONSULTA", id, "CB_NOMBRE", nombre, tran, "CB_ORDEN", orden)
        End Function
    End Class

    ''' <summary>ABMs and their parameters, fields, buttons and prints.</summary>
    Public Class ABMsLogica
        Inherits LogicaBase

        Public Function ABMsTraer(Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional usuario As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT a.*, u.""U_NOMBRE"" AS ""A_USUARIO_DES"" FROM dbo.RENROVAN_ABMS a LEFT JOIN dbo.RENROVAN_USUARIOS u ON u.""U_USUARIO"" = a.""A_USUARIO""",
                           "a.""A_ID""", tran, "a.""A_ID""", id, "a.""A_NOMBRE""", nombre, "a.""A_USUARIO""", usuario)
        End Function

        Public Function ParametrosTraerPorABM(id As Integer, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_ABMS_PARAMETROS", "AP_ABM", id, "AP_NOMBRE", nombre, tran)
        End Function

        Public Function CamposTraerPorABM(id As Integer, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_ABMS_CAMPOS", "AC_ABM", id, "AC_NOMBRE", nombre, tran)
        End Function

        Public Function BotonesTraerPorABM(id As Integer, Optional nombre As String = Nothing, Optional orden As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_ABMS_BOTONES", "AB_ABM", id, "AB_NOMBRE", nombre, tran, "AB_ORDEN", orden)
        End Function

        Public Function ImpresionesTraerPorABM(id As Integer, Optional nombre As String = Nothing, Optional orden As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_ABMS_IMPRESIONES", "AI_ABM", id, "AI_NOMBRE", nombre, tran, "AI_ORDEN", orden)
        End Function
    End Class

    ''' <summary>Procesos and their parameters and buttons.</summary>
    Public Class ProcesosLogica
        Inherits LogicaBase

        Public Function ProcesosTraer(Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional usuario As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT p.*, u.""U_NOMBRE"" AS ""P_USUARIO_DES"" FROM dbo.RENROVAN_PROCESOS p LEFT JOIN dbo.RENROVAN_USUARIOS u ON u.""U_USUARIO"" = p.""P_USUARIO""",
                           "p.""P_ID""", tran, "p.""P_ID""", id, "p.""P_NOMBRE""", nombre, "p.""P_USUARIO""", usuario)
        End Function

        Public Function ParametrosTraerPorProceso(id As Integer, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_PROCESOS_PARAMETROS", "PP_PROCESO", id, "PP_NOMBRE", nombre, tran)
        End Function

        Public Function BotonesTraerPorProceso(id As Integer, Optional nombre As String = Nothing, Optional orden As Integer? = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("dbo.RENROVAN_PROCESOS_BOTONES", "PB_PROCESO", id, "PB_NOMBRE", nombre, tran, "PB_ORDEN", orden)
        End Function
    End Class

    ''' <summary>The first version's projects (schema proy) and their menus.</summary>
    Public Class ProyectosLogica
        Inherits LogicaBase

        Public Function ProyectosTraer(Optional id As Integer? = Nothing, Optional nombre As String = Nothing, Optional descripcion As String = Nothing,
                                       Optional sistema As String = Nothing, Optional proceso As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM proy.PROYECTOS", """P_PROYECTO""", tran, """P_PROYECTO""", id, """P_NOMBRE""", nombre, """P_DESCRIPCION""", descripcion,
                           """P_SISTEMA""", sistema, """P_PROCESO""", proceso)
        End Function

        Public Function MenuTraePorProyectoTabla(id As Integer, Optional nombre As String = Nothing, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Hijos("proy.MENU", "M_PROYECTO", id, "M_NOMBRE", nombre, tran)
        End Function
    End Class

    ''' <summary>A PRG of the ERP (table RENROVAN_PRGS).</summary>
    Public Class Prg
        Public Property RECNO As Integer
        Public Property P_SISTEMA As String
        Public Property P_PROCESO As String
        Public Property P_DESCRIPCION As String
        Public Property P_HABILITA As Boolean
        Public Property P_ID_EMP As Integer?
    End Class

    Public Class PRGsLogica
        Inherits LogicaBase

        Public Function PRGsTraerPorSistemaProceso(sistema As String, proceso As String, Optional tran As SqlTransaction = Nothing) As DataTable
            Return Filtrar("SELECT * FROM dbo.RENROVAN_PRGS", """RECNO""", tran, """P_SISTEMA""", sistema, """P_PROCESO""", proceso)
        End Function

        Public Function PRGsAgregar(prg As Prg, tran As SqlTransaction) As Boolean
            Return Ejecutar("INSERT INTO dbo.RENROVAN_PRGS (""P_SISTEMA"", ""P_PROCESO"", ""P_DESCRIPCION"", ""P_HABILITA"", ""P_ID_EMP"") VALUES (@sistema, @proceso, @descripcion, @habilita, @emp)",
                            tran, Valores(prg))
        End Function

        Public Function PRGsEditar(prg As Prg, tran As SqlTransaction) As Boolean
            Return Ejecutar("UPDATE dbo.RENROVAN_PRGS SET ""P_SISTEMA"" = @sistema, ""P_PROCESO"" = @proceso, ""P_DESCRIPCION"" = @descripcion, ""P_HABILITA"" = @habilita, ""P_ID_EMP"" = @emp WHERE ""RECNO"" = @recno",
                            tran, Valores(prg).Concat({"@recno", prg.RECNO}).ToArray())
        End Function

        Private Shared Function Valores(prg As Prg) As Object()
            Return {"@sistema", prg.P_SISTEMA, "@proceso", prg.P_PROCESO, "@descripcion", prg.P_DESCRIPCION, "@habilita", prg.P_HABILITA, "@emp", If(CObj(prg.P_ID_EMP), GetType(Integer))}
        End Function
    End Class
End Namespace

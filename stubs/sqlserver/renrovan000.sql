-- Schema of the company database RENROVAN000 in its plainest form, as the WINDAZ4 stand-in reads
-- and writes it. The first version's tables keep their upper-case column names (quoted); the second
-- version's (schema renrovan) are unquoted, as 001's own SQL reads them.
CREATE SCHEMA dbo;
CREATE SCHEMA proy;
CREATE SCHEMA renrovan;

CREATE TABLE dbo.renrovan_usuarios ("U_USUARIO" int PRIMARY KEY, "U_NOMBRE" varchar(50) NOT NULL);
CREATE TABLE dbo.renrovan_parametros ("PA_CODIGO" varchar(50), "PA_TIPO" char(1), "PA_VALOR" varchar(200), PRIMARY KEY ("PA_CODIGO", "PA_TIPO"));
CREATE TABLE dbo.renrovan_prgs ("RECNO" serial PRIMARY KEY, "P_SISTEMA" varchar(20) NOT NULL, "P_PROCESO" varchar(50) NOT NULL,
    "P_DESCRIPCION" varchar(200), "P_HABILITA" boolean NOT NULL DEFAULT false, "P_ID_EMP" int);

CREATE TABLE dbo.renrovan_consultas ("C_ID" int PRIMARY KEY, "C_NOMBRE" varchar(100) NOT NULL, "C_SQL" text, "C_USUARIO" int);
CREATE TABLE dbo.renrovan_abms ("A_ID" int PRIMARY KEY, "A_NOMBRE" varchar(100) NOT NULL, "A_TABLA" varchar(100), "A_USUARIO" int);
CREATE TABLE dbo.renrovan_procesos ("P_ID" int PRIMARY KEY, "P_NOMBRE" varchar(100) NOT NULL, "P_SQL" text, "P_USUARIO" int);
CREATE TABLE proy.proyectos ("P_PROYECTO" int PRIMARY KEY, "P_NOMBRE" varchar(100) NOT NULL, "P_DESCRIPCION" varchar(200),
    "P_SISTEMA" varchar(20), "P_PROCESO" varchar(50), "P_USUARIO" int);

-- Child lists of the first version: the parent's id, the order and a name.
DO $$
DECLARE hija text[];
BEGIN
    FOREACH hija SLICE 1 IN ARRAY ARRAY[
        ['dbo.renrovan_consultas_parametros', 'CP', 'CONSULTA'], ['dbo.renrovan_consultas_detalle', 'CD', 'CONSULTA'],
        ['dbo.renrovan_consultas_totales', 'CT', 'CONSULTA'], ['dbo.renrovan_consultas_impresiones', 'CI', 'CONSULTA'],
        ['dbo.renrovan_consultas_botones', 'CB', 'CONSULTA'], ['dbo.renrovan_abms_parametros', 'AP', 'ABM'],
        ['dbo.renrovan_abms_campos', 'AC', 'ABM'], ['dbo.renrovan_abms_botones', 'AB', 'ABM'], ['dbo.renrovan_abms_impresiones', 'AI', 'ABM'],
        ['dbo.renrovan_procesos_parametros', 'PP', 'PROCESO'], ['dbo.renrovan_procesos_botones', 'PB', 'PROCESO'], ['proy.menu', 'M', 'PROYECTO']]
    LOOP
        EXECUTE format('CREATE TABLE %s (%I int NOT NULL, %I int NOT NULL, %I varchar(100), PRIMARY KEY (%2$I, %3$I))',
            hija[1], hija[2] || '_' || hija[3], hija[2] || '_ORDEN', hija[2] || '_NOMBRE');
    END LOOP;
END $$;

CREATE TABLE renrovan.grupos (id smallint PRIMARY KEY, codigo varchar(20), descripcion varchar(100), modificacion timestamp, usuario int);
CREATE TABLE renrovan.preprocesos (id int PRIMARY KEY, nombre varchar(100), sql text, modificacion timestamp, usuario int);
CREATE TABLE renrovan.relaciones (tipo varchar(10), idoriginal int, idnuevo int, PRIMARY KEY (tipo, idoriginal));
CREATE TABLE renrovan.pantallas (id int PRIMARY KEY, grupoid smallint, nombre varchar(100), descripcion varchar(200), sql text, orden int,
    habilitada boolean NOT NULL DEFAULT true, listablanca varchar(200), listanegra varchar(200), borrado boolean NOT NULL DEFAULT false,
    instalacion timestamp, modificacion timestamp, usuario int);
CREATE TABLE renrovan.basecampos (pantallaid int REFERENCES renrovan.pantallas, id int, nombre varchar(100), orden int, definicion text, usuario int, PRIMARY KEY (pantallaid, id));
CREATE TABLE renrovan.subpantallas (LIKE renrovan.basecampos INCLUDING ALL);
CREATE TABLE renrovan.impresiones (LIKE renrovan.basecampos INCLUDING ALL);
CREATE TABLE renrovan.botones (LIKE renrovan.basecampos INCLUDING ALL);
CREATE TABLE renrovan.graficos (LIKE renrovan.basecampos INCLUDING ALL);
CREATE TABLE renrovan.links (LIKE renrovan.basecampos INCLUDING ALL);
CREATE TABLE renrovan.proyectos (id int PRIMARY KEY, nombre varchar(100), descripcion varchar(200), modificacion timestamp, usuario int);
CREATE TABLE renrovan.menu (proyectoid int REFERENCES renrovan.proyectos, id int, padre int, descripcion varchar(100), orden int, accion int, parametro int,
    abrenuevaventana boolean NOT NULL DEFAULT false, habilitado boolean NOT NULL DEFAULT true, visible boolean NOT NULL DEFAULT true,
    modificacion timestamp, usuario int, empdescripcion varchar(100), emppadre int, emporden int, empaccion int, empparametro int,
    empabrenuevaventana boolean, emphabilitado boolean, empvisible boolean, empmodificacion timestamp, empusuario int,
    PRIMARY KEY (proyectoid, id));

-- The updater's log (NLog target logDB).
CREATE TABLE dbo.log (id serial PRIMARY KEY, fecha timestamp NOT NULL DEFAULT now(), nivel varchar(10), logger varchar(100), mensaje text);

-- Test data of RENROVAN000: each table emptied, then the company's own definitions (negative ids)
-- beside RENROVAN's (positive ids).
DO $$ DECLARE t record; BEGIN
  FOR t IN SELECT schemaname, tablename FROM pg_tables WHERE schemaname IN ('dbo', 'proy', 'renrovan') LOOP
    EXECUTE format('TRUNCATE %I.%I RESTART IDENTITY CASCADE', t.schemaname, t.tablename);
  END LOOP;
END $$;
INSERT INTO dbo.renrovan_usuarios VALUES (7, 'RENROVAN'), (8, 'ana');
INSERT INTO dbo.renrovan_consultas VALUES (-1, 'Ventas ''propias''', 'SELECT 1', 8), (1, 'Oficial', NULL, 7);
INSERT INTO dbo.renrovan_consultas_parametros VALUES (-1, 1, 'desde'), (-1, 2, 'hasta'), (1, 1, 'oficial');
INSERT INTO dbo.renrovan_consultas_botones VALUES (-1, 1, 'imprimir');
INSERT INTO dbo.renrovan_abms VALUES (-2, 'Clientes', 'clientes', 8), (2, 'Oficial', NULL, 7);
INSERT INTO dbo.renrovan_abms_campos VALUES (-2, 1, 'cuit');
INSERT INTO dbo.renrovan_procesos VALUES (-3, 'Cierre', NULL, 8);
INSERT INTO dbo.renrovan_procesos_parametros VALUES (-3, 1, 'mes');
INSERT INTO proy.proyectos VALUES (-4, 'Propio', NULL, NULL, NULL, 8), (4, 'Oficial', NULL, NULL, NULL, 7);
INSERT INTO proy.menu VALUES (-4, 1, 'Ventas');
INSERT INTO renrovan.grupos VALUES (30, 'VENTAS', 'Ventas', '2024-01-01', 7);
INSERT INTO renrovan.preprocesos VALUES (-5, 'Pre propio', 'SELECT 2', '2024-01-01', 8), (5, 'Pre oficial', NULL, '2024-01-01', 7);
INSERT INTO renrovan.pantallas (id, grupoid, nombre, habilitada, borrado, modificacion) VALUES
  (-6, 30, 'Pantalla propia', true, false, '2024-02-03 04:05:06'), (-8, 9999, 'Otra propia', false, false, '2024-01-01'), (6, 30, 'Oficial', true, false, '2024-01-01');
INSERT INTO renrovan.basecampos VALUES (-6, 1, 'campo', 1, NULL, 8);
INSERT INTO renrovan.links VALUES (-6, 1, 'enlace', 1, 'http://x', 8);
INSERT INTO renrovan.proyectos VALUES (-7, 'Proy2 propio', NULL, '2024-01-01', 8), (7, 'Proy2 oficial', NULL, '2024-01-01', 7);
INSERT INTO renrovan.menu (proyectoid, id, descripcion) VALUES (-7, 1, 'Item'), (7, 1, 'Oficial');

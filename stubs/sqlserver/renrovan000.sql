CREATE TABLE prueba (id int PRIMARY KEY, nombre varchar(50), alta timestamp, monto numeric(12,2), activo boolean);

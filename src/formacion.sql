-- Schema of the formacion database: the tables and columns that the program's SQL names.
CREATE TABLE IF NOT EXISTS empleados (
  cod_empleado INT PRIMARY KEY,
  email VARCHAR(255),
  is_activo_doraemon INT,
  dni_num VARCHAR(20),
  dni_sf VARCHAR(20),
  nombre_completo VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS usuarios_sistema (
  id_usuario INT AUTO_INCREMENT PRIMARY KEY,
  username VARCHAR(255),
  password VARBINARY(255)
);
CREATE TABLE IF NOT EXISTS delegaciones (
  id_delegacion INT PRIMARY KEY,
  delegacion VARCHAR(255),
  cod_delegacion VARCHAR(20),
  id_empresa INT
);
CREATE TABLE IF NOT EXISTS clientes (
  id_cliente INT PRIMARY KEY,
  cliente VARCHAR(255),
  siglas VARCHAR(20)
);
CREATE TABLE IF NOT EXISTS periodos_validez (
  id_periodo_validez INT PRIMARY KEY,
  int_dias INT
);
CREATE TABLE IF NOT EXISTS cursos (
  id_curso INT PRIMARY KEY,
  curso VARCHAR(255),
  siglas VARCHAR(20),
  id_tipo_curso INT,
  id_delegacion INT,
  id_cliente INT,
  id_periodo_validez INT
);
CREATE TABLE IF NOT EXISTS uploads (
  id_upload INT AUTO_INCREMENT PRIMARY KEY,
  nombre_fichero VARCHAR(255),
  extension VARCHAR(10),
  id_estado INT,
  id_empleado_upload INT,
  id_tipo_fichero INT,
  fh_upload DATETIME
);
CREATE TABLE IF NOT EXISTS empleados_uploads_cursos (
  id_curso_empleado INT AUTO_INCREMENT PRIMARY KEY,
  id_empleado INT,
  id_curso INT,
  f_realizacion DATE,
  id_upload INT,
  id_empleado_mod INT,
  fh_ult_mod DATETIME,
  id_empleado_creacion INT,
  fh_creacion DATETIME
);
CREATE TABLE IF NOT EXISTS permissions (
  id INT PRIMARY KEY,
  slug VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS permission_user (
  permission_id INT,
  user_id INT
);
CREATE TABLE IF NOT EXISTS permission_role (
  permission_id INT,
  role_id INT
);
CREATE TABLE IF NOT EXISTS role_user (
  role_id INT,
  user_id INT
);

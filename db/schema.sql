-- Schema of the tables that the classes of src/ read and write, with exactly the columns their SQL
-- names. Load it into the library's database; it also creates the database geocoder, whose table
-- geocoder.geocoder caches addresses for ClsGeoCoder.
-- No ENUM, SET or TINYINT(1) (the classes write "" as a default and read flags with CInt), and no
-- foreign keys (the classes write 0 for an unset id).

CREATE TABLE localidad (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100)
);

CREATE TABLE entidad (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nya VARCHAR(40),
  mail VARCHAR(40),
  domicilio VARCHAR(120),
  fecha_nac DATE,
  documento INT,
  tipo_doc VARCHAR(5),
  sexo VARCHAR(10),
  observacion VARCHAR(250),
  activo INT,
  localidad_id INT
);

CREATE TABLE cliente (
  id INT AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT,
  cuit VARCHAR(13),
  contacto VARCHAR(120),
  fechaalta DATE,
  tipofactura VARCHAR(1)
);

CREATE TABLE contacto (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80),
  mail VARCHAR(100),
  telefono VARCHAR(80),
  entidad_id INT
);

CREATE TABLE conductor (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(30),
  domicilio VARCHAR(100),
  fecha_asignacion_vehiculo DATE,
  vencimiento_licencia DATE
);

CREATE TABLE usuario (
  id INT AUTO_INCREMENT PRIMARY KEY,
  usuario VARCHAR(20),
  clave VARCHAR(50),
  cliente_id INT
);

CREATE TABLE usuario_vehiculo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  vehiculo_id INT,
  usuario_id INT
);

CREATE TABLE sf_guard_user (
  id BIGINT AUTO_INCREMENT PRIMARY KEY,
  first_name VARCHAR(255),
  last_name VARCHAR(255),
  email_address VARCHAR(255),
  username VARCHAR(128),
  algorithm VARCHAR(128),
  salt VARCHAR(128),
  password VARCHAR(128),
  is_active SMALLINT,
  is_super_admin SMALLINT,
  last_login DATETIME,
  cliente_id INT,
  created_at DATETIME,
  updated_at DATETIME
);

CREATE TABLE sf_guard_group (
  id BIGINT AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(255),
  description TEXT,
  created_at DATETIME,
  updated_at DATETIME
);

CREATE TABLE sf_guard_permission (
  id BIGINT AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(255),
  description TEXT,
  created_at DATETIME,
  updated_at DATETIME
);

CREATE TABLE sf_guard_group_permission (
  group_id BIGINT NOT NULL,
  permission_id BIGINT NOT NULL,
  created_at DATETIME,
  updated_at DATETIME,
  PRIMARY KEY (group_id, permission_id)
);

CREATE TABLE sf_guard_user_group (
  user_id BIGINT NOT NULL,
  group_id BIGINT NOT NULL,
  created_at DATETIME,
  updated_at DATETIME,
  PRIMARY KEY (user_id, group_id)
);

CREATE TABLE sf_guard_user_permission (
  user_id BIGINT NOT NULL,
  permission_id BIGINT NOT NULL,
  created_at DATETIME,
  updated_at DATETIME,
  PRIMARY KEY (user_id, permission_id)
);

CREATE TABLE sf_guard_remember_key (
  id BIGINT AUTO_INCREMENT PRIMARY KEY,
  user_id BIGINT,
  remember_key VARCHAR(32),
  ip_address VARCHAR(50),
  created_at DATETIME,
  updated_at DATETIME
);

CREATE TABLE sf_guard_forgot_password (
  id BIGINT AUTO_INCREMENT PRIMARY KEY,
  user_id BIGINT,
  unique_key VARCHAR(255),
  expires_at DATETIME,
  created_at DATETIME,
  updated_at DATETIME
);

CREATE TABLE token (
  id BIGINT AUTO_INCREMENT PRIMARY KEY,
  token_guid VARCHAR(36),
  user_id BIGINT,
  result VARCHAR(50),
  ip_address VARCHAR(50),
  created_at DATETIME,
  updated_at DATETIME,
  date_thru DATETIME
);

CREATE TABLE vehiculo_tipo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80),
  imagen VARCHAR(80)
);

CREATE TABLE vehiculo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  marca VARCHAR(80),
  chapa VARCHAR(20),
  tipo_vehiculo VARCHAR(10),
  color VARCHAR(60),
  combustible VARCHAR(60),
  cliente_id INT,
  vehiculo_tipo_id INT,
  odometro INT,
  conductor_id INT,
  codigo VARCHAR(20)
);

CREATE TABLE icono (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60),
  grados INT,
  tamano VARCHAR(7)
);

CREATE TABLE vehiculo_icono (
  icono_id INT NOT NULL,
  vehiculo_id INT NOT NULL,
  PRIMARY KEY (icono_id, vehiculo_id)
);

CREATE TABLE equipo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(80),
  marca VARCHAR(60),
  modelo VARCHAR(60),
  tipo VARCHAR(14)
);

CREATE TABLE equipo_vehiculo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fechaalta DATE,
  fechabaja DATE,
  serie VARCHAR(30),
  intervalo INT,
  consumo INT,
  vehiculo_id INT,
  equipo_id INT
);

CREATE TABLE chip (
  id INT AUTO_INCREMENT PRIMARY KEY,
  imei VARCHAR(30),
  empresa VARCHAR(10),
  numero VARCHAR(20),
  servicio VARCHAR(250),
  costo_fijo DECIMAL(7,2),
  costo_variable DECIMAL(7,2),
  equipo_vehiculo_id INT
);

CREATE TABLE equipo_comandos (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fechahora VARCHAR(30),
  comandos TEXT,
  procesado DATETIME,
  equipo_id INT
);

CREATE TABLE historial (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME,
  equipo_vehiculo_id INT,
  punto POINT,
  velocidad DECIMAL(6,2),
  curso DECIMAL(5,2),
  gpio VARCHAR(4),
  senal VARCHAR(1),
  distancia VARCHAR(20),
  ubicacion VARCHAR(150),
  ignicion INT,
  caracteristica_id INT
);

CREATE TABLE ultimo_punto (
  equipo_vehiculo_id INT NOT NULL PRIMARY KEY,
  fechahora DATETIME,
  punto POINT,
  velocidad DECIMAL(6,2),
  curso DECIMAL(5,2),
  gpio VARCHAR(4),
  senal VARCHAR(1),
  distancia BIGINT,
  ubicacion VARCHAR(150),
  ignicion INT,
  caracteristica_id INT,
  fechahora_real DATETIME
);

CREATE TABLE zona (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100),
  descripcion VARCHAR(200),
  color VARCHAR(10),
  entidad_id INT
);

CREATE TABLE limite (
  id INT AUTO_INCREMENT PRIMARY KEY,
  punto POINT,
  zona_id INT
);

CREATE TABLE punto_interes_categoria (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80),
  tipo VARCHAR(20)
);

CREATE TABLE punto_interes (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80),
  radio INT,
  punto POINT,
  direccion VARCHAR(120),
  telefono VARCHAR(60),
  mail VARCHAR(60),
  observaciones VARCHAR(200),
  zona_id INT,
  deleted_at DATETIME,
  codigo VARCHAR(25),
  punto_interes_categoria_id INT
);

CREATE TABLE hoja_ruta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fecha DATE,
  vehiculo_id INT
);

CREATE TABLE hoja_ruta_punto_interes (
  punto_interes_id INT NOT NULL,
  hoja_ruta_id INT NOT NULL,
  visitado DATETIME,
  orden INT,
  tiempo_visita INT,
  hora DATETIME,
  PRIMARY KEY (punto_interes_id, hoja_ruta_id)
);

CREATE TABLE agenda_ruta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  lunes INT,
  martes INT,
  miercoles INT,
  jueves INT,
  viernes INT,
  sabado INT,
  domingo INT,
  turno VARCHAR(20),
  hora_generacion INT,
  inicio DATE,
  fin DATE,
  vehiculo_id INT
);

CREATE TABLE agenda_punto (
  agenda_ruta_id INT NOT NULL,
  punto_interes_id INT NOT NULL,
  orden INT,
  PRIMARY KEY (agenda_ruta_id, punto_interes_id)
);

CREATE TABLE caracteristica (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(150),
  evento_d INT,
  evento_h INT
);

CREATE TABLE alarma (
  id INT AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(60),
  mensaje VARCHAR(250),
  activo INT,
  equipo_vehiculo_id INT,
  nro_evento INT,
  procesado DATETIME,
  valor DECIMAL(7,2),
  caracteristica_id INT
);

CREATE TABLE alarma_caracteristica (
  id INT AUTO_INCREMENT PRIMARY KEY,
  alarma_id INT,
  caracteristica_id INT,
  valor DECIMAL(7,2),
  opcion VARCHAR(60)
);

CREATE TABLE alarma_detenido (
  id INT AUTO_INCREMENT PRIMARY KEY,
  timer_encendido INT,
  timer_apagado INT,
  tiempo_encendido INT,
  tiempo_apagado INT,
  dias_laboral VARCHAR(60),
  alarma_id INT,
  tiempo_cliente_no_hoja_ruta INT,
  tiempo_cliente_si_hoja_ruta INT
);

CREATE TABLE alarma_detenido_horario (
  id INT AUTO_INCREMENT PRIMARY KEY,
  hora_desde TIME,
  hora_hasta TIME,
  alarma_detenido_id INT
);

CREATE TABLE alarma_zona (
  id INT AUTO_INCREMENT PRIMARY KEY,
  numero INT,
  nombre VARCHAR(120),
  dias_laboral VARCHAR(60),
  alarma_id INT
);

CREATE TABLE alarma_zona_punto (
  id INT AUTO_INCREMENT PRIMARY KEY,
  punto POINT,
  alarma_zona_id INT
);

CREATE TABLE alerta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  mail INT,
  telefono INT,
  contacto_id INT,
  alarma_id INT
);

CREATE TABLE geofence (
  id INT AUTO_INCREMENT PRIMARY KEY,
  punto POINT,
  radio INT,
  alarma_id INT
);

CREATE TABLE alarma_historial (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME,
  punto POINT,
  velocidad DECIMAL(6,2),
  curso INT,
  procesado DATETIME,
  ubicacion VARCHAR(150),
  distancia BIGINT UNSIGNED,
  alarma_id INT
);

CREATE TABLE servicio (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(150)
);

CREATE TABLE servicio_tipovehiculo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  vehiculo_tipo_id INT,
  servicio_id INT,
  odometrocambio VARCHAR(20),
  mesescambio INT
);

CREATE TABLE mantenimiento (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fecha DATE,
  odometro_servicio INT,
  observacion VARCHAR(250),
  importe DECIMAL(9,2),
  vehiculo_id INT
);

CREATE TABLE mantenimiento_servicio (
  id INT AUTO_INCREMENT PRIMARY KEY,
  proximo_servicio_f DATE,
  proximo_servicio_o INT,
  aviso_fecha DATE,
  aviso_odometro INT,
  mantenimiento_vehiculo_id INT,
  servicio_id INT,
  observacion VARCHAR(250),
  precio DECIMAL(9,2)
);

CREATE TABLE mantenimiento_aviso (
  id INT AUTO_INCREMENT PRIMARY KEY,
  contacto_id INT,
  mantenimiento_servicio_id INT,
  cantidad_avisos_hechos INT
);

CREATE DATABASE IF NOT EXISTS geocoder;

CREATE TABLE geocoder.geocoder (
  punto POINT NOT NULL,
  ubicacion VARCHAR(100),
  PRIMARY KEY (punto(25))
);

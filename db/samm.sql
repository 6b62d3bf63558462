-- The schema that the jobs read: a table for each class of the data layer and of the logic
-- layer, with the columns that the code filters, selects or loads, and the two procedures
-- that name an exported file. Loaded by stubs/basedatos.sh.
CREATE TABLE rep_reporte (
  id INT PRIMARY KEY,
  reporte VARCHAR(100) NOT NULL DEFAULT '',
  reporte_codigo VARCHAR(100) NOT NULL DEFAULT '',
  esFormato BOOLEAN NOT NULL DEFAULT 0
);
CREATE TABLE rep_campoReporte (
  id INT PRIMARY KEY,
  id_reporte INT NOT NULL,
  campoReporte VARCHAR(100) NOT NULL,
  tabla VARCHAR(100) NOT NULL DEFAULT '',
  parametroTotal BOOLEAN NOT NULL DEFAULT 0
);
CREATE TABLE rep_opcionReporte (
  id INT PRIMARY KEY,
  id_reporte INT NOT NULL,
  opcionReporte VARCHAR(100) NOT NULL,
  opcionReporte_codigo VARCHAR(100) NOT NULL,
  defecto BOOLEAN NOT NULL DEFAULT 0
);
CREATE TABLE rep_origenDato (
  id INT PRIMARY KEY,
  id_reporte INT NOT NULL,
  origenDato VARCHAR(100) NOT NULL,
  origenDato_codigo VARCHAR(100) NULL,
  duracion INT NOT NULL DEFAULT 30
);
-- rep_reporte_reporte holds the title of the report of id_reporte.
CREATE TABLE rep_indicador (
  id INT PRIMARY KEY,
  id_reporte INT NOT NULL,
  rep_reporte_reporte VARCHAR(100) NOT NULL DEFAULT '',
  indicador_codigo VARCHAR(20) NULL,
  descripcion VARCHAR(200) NOT NULL DEFAULT '',
  cabecera VARCHAR(200) NOT NULL DEFAULT '',
  seccion1 VARCHAR(200) NOT NULL DEFAULT '', seccion2 VARCHAR(200) NOT NULL DEFAULT '',
  seccion3 VARCHAR(200) NOT NULL DEFAULT '', seccion4 VARCHAR(200) NOT NULL DEFAULT '',
  seccion5 VARCHAR(200) NOT NULL DEFAULT '', seccion6 VARCHAR(200) NOT NULL DEFAULT '',
  seccion7 VARCHAR(200) NOT NULL DEFAULT '', seccion8 VARCHAR(200) NOT NULL DEFAULT ''
);
CREATE TABLE doc_documento (
  id INT PRIMARY KEY,
  prefijo VARCHAR(10) NOT NULL,
  documento_numero INT NOT NULL
);
CREATE TABLE doc_itemDocumento (
  id INT PRIMARY KEY,
  id_documento INT NOT NULL,
  id_itemDocumento_superior INT NOT NULL DEFAULT 0,
  id_catalogo INT NOT NULL DEFAULT 0,
  id_tipoCatalogo INT NOT NULL,
  id_subtipoCatalogo INT NOT NULL DEFAULT 0,
  itemDocumento VARCHAR(200) NOT NULL,
  detalle VARCHAR(200) NOT NULL DEFAULT '',
  cantidadPlaneado DOUBLE NOT NULL DEFAULT 0, valorUnitarioPlaneado DOUBLE NOT NULL DEFAULT 0,
  subtotalPlaneado DOUBLE NOT NULL DEFAULT 0, ivaPlaneado DOUBLE NOT NULL DEFAULT 0,
  totalPlaneado DOUBLE NOT NULL DEFAULT 0,
  cantidadEjecutado DOUBLE NOT NULL DEFAULT 0, valorUnitarioEjecutado DOUBLE NOT NULL DEFAULT 0,
  subtotalEjecutado DOUBLE NOT NULL DEFAULT 0, ivaEjecutado DOUBLE NOT NULL DEFAULT 0,
  totalEjecutado DOUBLE NOT NULL DEFAULT 0, costoEjecutado DOUBLE NOT NULL DEFAULT 0
);
-- The tempario (a catalogue) that an item stands for, and that tempario's subtipo.
CREATE TABLE doc_documento_catalogo_tempario (
  id INT PRIMARY KEY,
  id_documento INT NOT NULL,
  id_itemDocumento INT NOT NULL,
  [id_catalogo.tempario] INT NOT NULL,
  cat_catalogo_tempario_id_subtipocatalogo INT NOT NULL
);
CREATE TABLE doc_documentoAtributo (
  id INT PRIMARY KEY,
  id_documento INT NOT NULL,
  cat_atributo_atributo_codigo VARCHAR(50) NOT NULL,
  equ_opcionAtributo_opcionAtributo_codigo VARCHAR(50) NOT NULL
);
CREATE TABLE doc_condicion (
  id INT PRIMARY KEY,
  condicion VARCHAR(100) NOT NULL
);
CREATE TABLE cat_catalogo (
  id INT PRIMARY KEY,
  catalogo VARCHAR(100) NOT NULL,
  codigoInventario VARCHAR(50) NOT NULL DEFAULT ''
);
CREATE TABLE cat_subtipoCatalogo (
  id INT PRIMARY KEY,
  subtipoCatalogo VARCHAR(100) NOT NULL,
  id_tipoCatalogo INT NOT NULL
);
-- A catalogue inside a tempario, with the subtipos of the tempario and of the catalogue.
CREATE TABLE cat_detalleTempario (
  id INT PRIMARY KEY,
  id_catalogo INT NOT NULL,
  [id_catalogo.tempario] INT NOT NULL,
  cantidadEstandar INT NOT NULL DEFAULT 0,
  cat_catalogo_tempario_id_subtipocatalogo INT NOT NULL,
  cat_catalogo_id_subtipoCatalogo INT NOT NULL
);
CREATE TABLE app_parametroGeneral (
  id INT PRIMARY KEY,
  parametro VARCHAR(50) NOT NULL,
  grupo VARCHAR(50) NOT NULL,
  valor VARCHAR(200) NOT NULL DEFAULT ''
);
CREATE TABLE seg_permiso (
  id INT PRIMARY KEY,
  id_perfil INT NOT NULL,
  tabla VARCHAR(100) NOT NULL,
  accion VARCHAR(50) NOT NULL
);

DELIMITER //
-- The exported file of a document: prefijo-documento_numero.
CREATE PROCEDURE _nombreArchivoExportar(id_documento INT)
BEGIN
  SELECT CONCAT(d.prefijo, '-', d.documento_numero) AS nombrePDF FROM doc_documento d WHERE d.id = id_documento;
END //
-- The exported file of a report's record: the title with its spaces as "_", then "_" and the id.
CREATE PROCEDURE _nombreReporteArchivoExportar(id_reporte INT, id INT)
BEGIN
  SELECT CONCAT(REPLACE(r.reporte, ' ', '_'), '_', id) AS nombrePDF FROM rep_reporte r WHERE r.id = id_reporte;
END //
DELIMITER ;

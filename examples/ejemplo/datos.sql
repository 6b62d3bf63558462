-- The example's data, loaded by stubs/basedatos.sh after db/samm.sql: a few reports of each
-- type, their procedures and the tables those read.
CREATE TABLE equ_equipo (
  id INT PRIMARY KEY,
  equipo VARCHAR(100) NOT NULL,
  sucursal VARCHAR(100) NOT NULL
);
CREATE TABLE equ_movimiento (
  id INT PRIMARY KEY,
  id_equipo INT NOT NULL,
  fecha DATE NOT NULL,
  ubicacion VARCHAR(100) NOT NULL
);
CREATE TABLE ot_ordenTrabajo (
  id INT PRIMARY KEY,
  id_equipo INT NOT NULL,
  prefijo VARCHAR(10) NOT NULL,
  documento_numero INT NOT NULL,
  fecha DATETIME NOT NULL,
  duracion DOUBLE NOT NULL,
  tipoServicio VARCHAR(50) NOT NULL,
  tercero VARCHAR(100) NOT NULL,
  estado VARCHAR(20) NOT NULL,
  costo DOUBLE NOT NULL
);
CREATE TABLE ot_variableMedicion (
  id INT PRIMARY KEY,
  id_ordenTrabajo INT NOT NULL,
  variable VARCHAR(100) NOT NULL,
  valor DOUBLE NOT NULL
);
CREATE TABLE ot_checkList (
  id INT PRIMARY KEY,
  id_ordenTrabajo INT NOT NULL,
  item VARCHAR(100) NOT NULL,
  cumple BOOLEAN NOT NULL
);
CREATE TABLE doc_documentoCondicion (
  id INT PRIMARY KEY,
  id_documento INT NOT NULL,
  id_condicion INT NOT NULL,
  opcionCondicion VARCHAR(100) NOT NULL
);

INSERT INTO equ_equipo VALUES (1, 'Compresor 1', 'Quito'), (2, 'Generador 2', 'Quito'), (3, 'Bomba 3', 'Guayaquil');
INSERT INTO equ_movimiento VALUES (1, 2, '2026-02-01', 'Bodega'), (2, 1, '2026-03-01', 'Planta'),
  (3, 1, '2026-01-15', 'Bodega'), (4, 2, '2026-01-10', 'Taller');
INSERT INTO ot_ordenTrabajo VALUES
  (1, 1, 'OT', 101, '2026-03-02 08:00', 1.5, 'Preventivo', 'Tecnicos SA', 'cerrada', 1500000),
  (2, 2, 'OT', 102, '2026-03-02 10:00', 2, 'Correctivo', 'Tecnicos SA', 'abierta', 2500000),
  (3, 3, 'OT', 103, '2026-03-05 09:00', 1, 'Preventivo', 'Servicios XY', 'abierta', 1200000),
  (4, 1, 'OT', 104, '2026-04-10 14:00', 3, 'Correctivo', 'Servicios XY', 'cerrada', 3000000),
  (5, 2, 'OT', 105, '2026-04-20 07:30', 0.5, 'Inspeccion', 'Tecnicos SA', 'cerrada', 412345),
  (6, 3, 'OT', 106, '2026-04-22 16:00', 4, 'Emergencia', 'Servicios XY', 'abierta', 5000000),
  (7, 1, 'OT', 107, '2026-03-02 13:00', 1, 'Preventivo', 'Tecnicos SA', 'cerrada', 800000);
INSERT INTO ot_variableMedicion VALUES (1, 1, 'Presion', 8.5), (2, 1, 'Temperatura', 71), (3, 1, 'Vibracion', 2.1), (4, 1, 'Horometro', 5012);
INSERT INTO ot_checkList VALUES (1, 1, 'Filtro limpio', 1), (2, 1, 'Sin fugas', 1), (3, 1, 'Correas tensas', 0);

-- Reports: 1 factor, 2 tarea, 3 to 5 formato, 6 to 10 indicador.
INSERT INTO rep_reporte VALUES
  (1, 'Factores de Mantenimiento', 'factor_mantenimiento', 0),
  (2, 'Tareas Pendientes', 'tarea', 0),
  (3, 'Cotizacion', 'cotizacion', 1),
  (4, 'Orden de Trabajo', 'orden_trabajo', 1),
  (5, 'Programacion Anual', 'programacion_anual', 1),
  (6, 'Costos por Equipo', 'ind_costosEquipo', 0),
  (7, 'Ordenes por Tipo', 'ind_ordenesTipo', 0),
  (8, 'Horas por Mes', 'ind_horasMes', 0),
  (9, 'Fallas por Equipo', 'ind_fallasEquipo', 0),
  (10, 'Indicador sin Consulta', '', 0);
INSERT INTO rep_campoReporte VALUES
  (1, 1, 'sucursal', 'equ_equipo', 0),
  (2, 2, 'dias', '', 0),
  (3, 3, 'id', 'doc_documento', 0),
  (4, 4, 'id', 'ot_ordenTrabajo', 1),
  (5, 4, 'id_equipo', 'equ_equipo', 0),
  (6, 5, 'id', '', 0),
  (7, 5, 'anio', '', 0),
  (8, 6, 'anio', '', 0), (9, 7, 'anio', '', 0), (10, 8, 'anio', '', 0), (11, 9, 'anio', '', 0);
INSERT INTO rep_opcionReporte VALUES
  (1, 3, 'si', 'mostrarIva', 1), (2, 3, 'detallado', 'formato', 0), (3, 3, 'no', 'mostrarLogo', 1);
INSERT INTO rep_origenDato VALUES
  (1, 1, 'rep_factorEquipos', NULL, 30),
  (2, 1, 'rep_factorServicios', NULL, 30),
  (3, 2, 'rep_tareasPendientes', NULL, 30),
  (4, 2, 'rep_tareasVencidas', NULL, 30),
  (5, 3, 'rep_cotizacionItems', 'f_dtt_adecuarItemsCotizacionLanvemex', 30),
  (6, 3, 'rep_cotizacionCondiciones', 'f_dtt_condicionesCotizacion', 30),
  (7, 3, 'rep_cotizacionRentabilidad', 'f_dtt_calcularRentabilidad', 30),
  (8, 4, 'rep_otCabecera', 'f_dtt_otEnBlanco', 30),
  (9, 4, 'rep_otVariables', 's_dividirOrigenDato(3)', 30),
  (10, 4, 'rep_otCheckList', 's_dividirOrigenDato(2)', 30),
  (11, 5, 'rep_programacionAnual', 'f_dtt_crearTablaProgramacionAnual', 30),
  (12, 5, 'rep_programacionSemanas', 'f_dtt_programacionSemanal2', 30),
  (13, 5, 'rep_movimientosEquipo', 'f_dtt_movimientoEquipo', 30),
  (14, 5, 'rep_ordenesAnio', NULL, 30);
INSERT INTO rep_indicador (id, id_reporte, rep_reporte_reporte, indicador_codigo, descripcion, cabecera) VALUES
  (1, 6, 'Costos por Equipo', '1_$', 'Costo de las ordenes por equipo', 'Costos'),
  (2, 7, 'Ordenes por Tipo', '2_%', 'Ordenes por tipo de servicio', 'Ordenes'),
  (3, 8, 'Horas por Mes', '3_h', 'Horas de trabajo por mes', 'Horas'),
  (4, 9, 'Fallas por Equipo', '1_u', 'Ordenes correctivas por equipo', 'Fallas'),
  (5, 10, 'Indicador sin Consulta', '1_u', 'Sin consulta', 'Sin consulta');

-- A quotation: a kit (subtipo 6) with one equipment and its activities, an additional
-- equipment (subtipo 12), a service and a spare part, at a mark-up of 15 %.
INSERT INTO doc_documento VALUES (1, 'COT', 2041);
INSERT INTO cat_subtipoCatalogo VALUES (1, 'Repuestos', 1), (2, 'Servicios', 1), (4, 'Actividades de Kit', 2),
  (6, 'Kits', 3), (12, 'Equipos Adicionales', 3);
INSERT INTO cat_catalogo VALUES (10, 'Kit Preventivo 5000h', 'KIT-5000'), (11, 'Equipo Adicional Bomba', 'EQA-01'),
  (20, 'Filtro de aceite', 'REP-020'), (21, 'Cambio de aceite', 'SER-021'), (22, 'Revision general', 'ACT-022'),
  (23, 'Aceite 15W40', 'REP-023');
INSERT INTO cat_detalleTempario VALUES (1, 20, 11, 1, 12, 1), (2, 22, 11, 2, 12, 4), (3, 20, 10, 2, 6, 1), (4, 21, 10, 1, 6, 2);
INSERT INTO doc_itemDocumento (id, id_documento, id_itemDocumento_superior, id_catalogo, id_tipoCatalogo, id_subtipoCatalogo,
  itemDocumento, cantidadPlaneado, valorUnitarioPlaneado, subtotalPlaneado, ivaPlaneado, totalPlaneado,
  cantidadEjecutado, valorUnitarioEjecutado, subtotalEjecutado, ivaEjecutado, totalEjecutado, costoEjecutado) VALUES
  (101, 1, 0, 0, 3, 0, 'Kit Preventivo 5000h', 2, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0),
  (102, 1, 101, 0, 3, 0, 'Compresor 1', 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0),
  (103, 1, 102, 20, 1, 1, 'Filtro de aceite', 2, 50, 100, 12, 112, 2, 50, 100, 12, 112, 60),
  (104, 1, 102, 21, 1, 2, 'Cambio de aceite', 1, 200, 200, 24, 224, 1, 200, 200, 24, 224, 120),
  (105, 1, 102, 22, 2, 4, 'Revision general', 3, 0, 0, 0, 0, 3, 0, 0, 0, 0, 0),
  (201, 1, 0, 0, 3, 0, 'Bomba de respaldo', 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0),
  (202, 1, 201, 0, 3, 0, 'Bomba 3', 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0),
  (203, 1, 202, 23, 1, 1, 'Aceite 15W40', 4, 25, 100, 12, 112, 0, 0, 0, 0, 0, 0),
  (204, 1, 202, 22, 2, 4, 'Revision general', 5, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0),
  (301, 1, 0, 21, 1, 2, 'Cambio de aceite', 1, 80, 80, 9.6, 89.6, 1, 80, 80, 9.6, 89.6, 50),
  (302, 1, 0, 20, 1, 1, 'Filtro de aceite', 3, 50, 150, 18, 168, 3, 50, 150, 18, 168, 90);
INSERT INTO doc_documento_catalogo_tempario VALUES (1, 1, 101, 10, 6), (2, 1, 201, 11, 12);
INSERT INTO doc_documentoAtributo VALUES (1, 1, 'MEquipos', 'F_15');
INSERT INTO doc_condicion VALUES (1, 'Forma de pago'), (2, 'Tiempo de entrega'), (3, 'Garantia');
INSERT INTO doc_documentoCondicion VALUES (1, 1, 1, 'Contado'), (2, 1, 3, '12 meses');

INSERT INTO app_parametroGeneral VALUES (1, 'decimalesFloat', 'general', '1');
INSERT INTO seg_permiso VALUES (1, 1, 'doc_documento', 'exportar'), (2, 1, 'ot_ordenTrabajo', 'consultar'),
  (3, 2, 'ot_ordenTrabajo', 'exportar');

DELIMITER //
CREATE PROCEDURE rep_factorEquipos(sucursal VARCHAR(100), id_usuario INT)
BEGIN
  SELECT e.equipo, COUNT(o.id) AS ordenes, SUM(o.duracion) AS horas FROM equ_equipo e
    JOIN ot_ordenTrabajo o ON o.id_equipo = e.id WHERE e.sucursal = sucursal GROUP BY e.equipo ORDER BY e.equipo;
END //
CREATE PROCEDURE rep_factorServicios(sucursal VARCHAR(100))
BEGIN
  SELECT o.tipoServicio, COUNT(*) AS ordenes, SUM(o.costo) AS costo FROM ot_ordenTrabajo o
    JOIN equ_equipo e ON e.id = o.id_equipo WHERE e.sucursal = sucursal GROUP BY o.tipoServicio ORDER BY o.tipoServicio;
END //
CREATE PROCEDURE rep_tareasPendientes(id_usuario INT)
BEGIN
  SELECT o.id, e.equipo, o.fecha, o.tipoServicio, id_usuario AS usuario FROM ot_ordenTrabajo o
    JOIN equ_equipo e ON e.id = o.id_equipo WHERE o.estado = 'abierta' ORDER BY o.id;
END //
-- Open orders older than dias days; dias must not be negative.
CREATE PROCEDURE rep_tareasVencidas(dias INT)
BEGIN
  IF dias < 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'dias no puede ser negativo';
  END IF;
  SELECT o.id, DATEDIFF(CURDATE(), o.fecha) AS diasAbierta FROM ot_ordenTrabajo o
    WHERE o.estado = 'abierta' AND DATEDIFF(CURDATE(), o.fecha) > dias ORDER BY o.id;
END //
CREATE PROCEDURE rep_cotizacionItems(id INT)
BEGIN
  SELECT i.id, i.id_documento, i.id_itemDocumento_superior, i.id_catalogo, i.id_tipoCatalogo,
    i.id_subtipoCatalogo AS id_subtipocatalogo, 0 AS num, i.itemDocumento, i.detalle,
    COALESCE(c.codigoInventario, '') AS catalogo_codigo, i.cantidadPlaneado, i.valorUnitarioPlaneado,
    i.subtotalPlaneado, i.ivaPlaneado, i.totalPlaneado, i.cantidadEjecutado, i.valorUnitarioEjecutado,
    i.subtotalEjecutado, i.ivaEjecutado, i.totalEjecutado
    FROM doc_itemDocumento i LEFT JOIN cat_catalogo c ON c.id = i.id_catalogo WHERE i.id_documento = id ORDER BY i.id;
END //
CREATE PROCEDURE rep_cotizacionCondiciones(id INT)
BEGIN
  SELECT c.condicion AS doc_condicion_condicion, dc.opcionCondicion FROM doc_documentoCondicion dc
    JOIN doc_condicion c ON c.id = dc.id_condicion WHERE dc.id_documento = id;
END //
-- Executed amounts and costs: activities are services (subtipo 2), spare parts subtipo 1.
CREATE PROCEDURE rep_cotizacionRentabilidad(id INT)
BEGIN
  SELECT d.prefijo, d.documento_numero,
    SUM(IF(i.id_subtipoCatalogo = 2, i.subtotalEjecutado, 0)) AS cantidadEjecutadoActividades,
    SUM(IF(i.id_subtipoCatalogo = 2, i.costoEjecutado, 0)) AS costoEjecutadoActividades,
    SUM(IF(i.id_subtipoCatalogo = 1, i.subtotalEjecutado, 0)) AS cantidadEjecutadoRepuestos,
    SUM(IF(i.id_subtipoCatalogo = 1, i.costoEjecutado, 0)) AS costoEjecutadoRepuestos,
    SUM(IF(i.id_subtipoCatalogo NOT IN (1, 2), i.subtotalEjecutado, 0)) AS cantidadEjecutadoOtros,
    SUM(IF(i.id_subtipoCatalogo NOT IN (1, 2), i.costoEjecutado, 0)) AS costoEjecutadoOtros
    FROM doc_documento d JOIN doc_itemDocumento i ON i.id_documento = d.id WHERE d.id = id
    GROUP BY d.prefijo, d.documento_numero;
END //
CREATE PROCEDURE rep_otCabecera(id INT)
BEGIN
  SELECT o.id AS id_, o.prefijo, o.documento_numero, e.equipo, o.fecha, o.tipoServicio, o.tercero
    FROM ot_ordenTrabajo o JOIN equ_equipo e ON e.id = o.id_equipo WHERE o.id = id;
END //
CREATE PROCEDURE rep_otVariables(id INT)
BEGIN
  SELECT v.variable, v.valor FROM ot_variableMedicion v WHERE v.id_ordenTrabajo = id ORDER BY v.id;
END //
CREATE PROCEDURE rep_otCheckList(id INT)
BEGIN
  SELECT c.item, c.cumple FROM ot_checkList c WHERE c.id_ordenTrabajo = id ORDER BY c.id;
END //
CREATE PROCEDURE rep_programacionAnual(anio INT)
BEGIN
  SELECT e.sucursal, e.equipo, CONCAT(MONTH(o.fecha), '-', YEAR(o.fecha)) AS mes, o.fecha AS fecha_ff
    FROM ot_ordenTrabajo o JOIN equ_equipo e ON e.id = o.id_equipo WHERE YEAR(o.fecha) = anio ORDER BY o.fecha;
END //
CREATE PROCEDURE rep_programacionSemanas(anio INT)
BEGIN
  SELECT YEAR(o.fecha) AS ano, WEEK(o.fecha, 3) AS semana, COUNT(*) AS ordenes FROM ot_ordenTrabajo o
    WHERE YEAR(o.fecha) = anio GROUP BY YEAR(o.fecha), WEEK(o.fecha, 3) ORDER BY semana;
END //
CREATE PROCEDURE rep_movimientosEquipo(anio INT)
BEGIN
  SELECT e.equipo, m.fecha, m.ubicacion FROM equ_movimiento m JOIN equ_equipo e ON e.id = m.id_equipo
    WHERE YEAR(m.fecha) = anio ORDER BY m.id;
END //
CREATE PROCEDURE rep_ordenesAnio(anio INT)
BEGIN
  SELECT o.documento_numero, o.tipoServicio FROM ot_ordenTrabajo o WHERE YEAR(o.fecha) = anio ORDER BY o.id;
END //
-- Indicator counts: per period, per series (largest first) and, for some, the total.
CREATE PROCEDURE ind_costosEquipo(anio INT)
BEGIN
  SELECT e.equipo AS serie1, DATE_FORMAT(o.fecha, '%Y-%m') AS periodo, SUM(o.costo) AS valor FROM ot_ordenTrabajo o
    JOIN equ_equipo e ON e.id = o.id_equipo WHERE YEAR(o.fecha) = anio GROUP BY e.equipo, periodo ORDER BY periodo, e.equipo;
  SELECT e.equipo AS serie1, SUM(o.costo) AS valor FROM ot_ordenTrabajo o JOIN equ_equipo e ON e.id = o.id_equipo
    WHERE YEAR(o.fecha) = anio GROUP BY e.equipo ORDER BY valor DESC;
  SELECT SUM(o.costo) AS total FROM ot_ordenTrabajo o WHERE YEAR(o.fecha) = anio;
END //
CREATE PROCEDURE ind_ordenesTipo(anio INT)
BEGIN
  SELECT o.tipoServicio AS serie1, DATE_FORMAT(o.fecha, '%Y-%m') AS periodo, COUNT(*) AS valor FROM ot_ordenTrabajo o
    WHERE YEAR(o.fecha) = anio GROUP BY o.tipoServicio, periodo ORDER BY periodo, o.tipoServicio;
  SELECT o.tipoServicio AS serie1, COUNT(*) AS valor FROM ot_ordenTrabajo o
    WHERE YEAR(o.fecha) = anio GROUP BY o.tipoServicio ORDER BY valor DESC, o.tipoServicio;
END //
CREATE PROCEDURE ind_horasMes(anio INT)
BEGIN
  SELECT 'Horas' AS serie1, DATE_FORMAT(o.fecha, '%Y-%m') AS periodo, SUM(o.duracion) AS valor FROM ot_ordenTrabajo o
    WHERE YEAR(o.fecha) = anio GROUP BY periodo ORDER BY periodo;
  SELECT 'Horas' AS serie1, SUM(o.duracion) AS valor FROM ot_ordenTrabajo o WHERE YEAR(o.fecha) = anio;
END //
CREATE PROCEDURE ind_fallasEquipo(anio INT)
BEGIN
  SELECT e.equipo AS serie1, DATE_FORMAT(o.fecha, '%Y-%m') AS periodo, COUNT(*) AS valor FROM ot_ordenTrabajo o
    JOIN equ_equipo e ON e.id = o.id_equipo WHERE YEAR(o.fecha) = anio AND o.tipoServicio IN ('Correctivo', 'Emergencia')
    GROUP BY e.equipo, periodo ORDER BY periodo, e.equipo;
  SELECT e.equipo AS serie1, COUNT(*) AS valor FROM ot_ordenTrabajo o JOIN equ_equipo e ON e.id = o.id_equipo
    WHERE YEAR(o.fecha) = anio AND o.tipoServicio IN ('Correctivo', 'Emergencia') GROUP BY e.equipo ORDER BY valor DESC, e.equipo;
END //
DELIMITER ;

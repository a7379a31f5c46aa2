-- Tables and procedures that CValidaInscripcionTaller reads: only the columns that its queries
-- and the two procedures read or filter on. T-SQL, in batches split on GO lines.
CREATE TABLE materias (
    clave_materia numeric(6, 0) NOT NULL PRIMARY KEY,
    nombre varchar(80) NOT NULL,
    clave_area smallint NOT NULL,
    clave_departamento smallint NOT NULL,
    nivel smallint NOT NULL
)
GO
-- Level of each subject in each career's curriculum.
CREATE TABLE materiasxplanestudio (
    clave_carrera char(3) NOT NULL,
    clave_materia numeric(6, 0) NOT NULL,
    nivel smallint NOT NULL
)
GO
CREATE TABLE profesores (
    rpe_profesor int NOT NULL PRIMARY KEY,
    nombre varchar(40) NOT NULL,
    apellido_paterno varchar(40) NOT NULL,
    apellido_materno varchar(40) NOT NULL
)
GO
CREATE TABLE kardex (
    clave_unica numeric(8, 0) NOT NULL,
    cve_carrera char(3) NOT NULL,
    cve_plan_estudios smallint NOT NULL,
    clave_materia numeric(6, 0) NOT NULL,
    clave_ciclo_escolar char(9) NOT NULL,
    periodo char(2) NOT NULL,
    rpe_profesor int NULL,
    activo smallint NOT NULL
)
GO
-- inscribe_en_mapa: 1 yes, 0 no.
CREATE TABLE InscripcionTalleresxMapaxCarrera (
    clave_carrera char(3) NOT NULL,
    clave_ciclo_escolar char(9) NOT NULL,
    periodo char(2) NOT NULL,
    inscribe_en_mapa smallint NULL
)
GO
CREATE TABLE CupoActivoxNivelxCarrera (
    clave_carrera char(3) NOT NULL,
    nivel_materia smallint NOT NULL,
    cupo_total_activo smallint NOT NULL
)
GO
CREATE TABLE AlumnosInscripciones (
    clave_unica numeric(8, 0) NOT NULL,
    clave_ciclo_escolar char(9) NOT NULL,
    periodo char(2) NOT NULL,
    clave_materia numeric(6, 0) NOT NULL
)
GO
-- clave_tipo_autorizacion 1: may take a workshop a third time.
CREATE TABLE AutorizacionesMaterias (
    clave_unica numeric(8, 0) NOT NULL,
    clave_ciclo_escolar char(9) NOT NULL,
    periodo char(2) NOT NULL,
    clave_materia numeric(6, 0) NOT NULL,
    clave_tipo_autorizacion smallint NOT NULL
)
GO
-- The career's workshops (area 3, department 4) with their level in that career.
CREATE PROCEDURE Regresa_Solo_Talleres @carrera char(3) AS
SELECT mp.clave_materia, mp.nivel
FROM materiasxplanestudio mp JOIN materias m ON m.clave_materia = mp.clave_materia
WHERE mp.clave_carrera = @carrera AND m.clave_area = 3 AND m.clave_departamento = 4
ORDER BY mp.nivel, mp.clave_materia
GO
-- The student's authorizations for the cycle and period, then a row per authorized subject.
CREATE PROCEDURE Consulta_Autorizaciones_Materias2 @clave int, @ciclo char(9), @periodo char(2) AS
SELECT * FROM AutorizacionesMaterias
WHERE clave_unica = @clave AND clave_ciclo_escolar = @ciclo AND periodo = @periodo;
SELECT clave_materia, clave_tipo_autorizacion FROM AutorizacionesMaterias
WHERE clave_unica = @clave AND clave_ciclo_escolar = @ciclo AND periodo = @periodo;
GO

-- Data for the example and the tests. Careers 003 and 010 (curriculum plan 2020), cycle
-- 2025-2026: period 01 has map setting 1 in both, period 03 has 0 in 010, period 02 has none.
-- Workshops 1301 (level 1, quota total) and 1302 (level 2, quota intermediate); 2001 is not one.
-- Students: 5001 plain, 5002 with a third-time authorization for 1301 and enrolled in 2001,
-- 5003 of career 003, who took workshop 1301 with teacher 101.
INSERT INTO materias VALUES (1301, 'Taller de Danza', 3, 4, 0), (1302, 'Taller de Teatro', 3, 4, 0),
    (2001, 'Cálculo I', 1, 1, 1);
INSERT INTO materiasxplanestudio VALUES ('003', 1301, 1), ('003', 1302, 2), ('010', 1301, 1),
    ('010', 1302, 2), ('010', 2001, 1);
INSERT INTO CupoActivoxNivelxCarrera VALUES ('003', 1, 1), ('003', 2, 0), ('010', 1, 1), ('010', 2, 0);
INSERT INTO InscripcionTalleresxMapaxCarrera VALUES ('003', '2025-2026', '01', 1),
    ('010', '2025-2026', '01', 1), ('010', '2025-2026', '03', 0);
INSERT INTO profesores VALUES (101, 'Ana', 'López', 'Ruiz'), (102, 'Luis', 'Pérez', 'Gómez');
INSERT INTO kardex VALUES (5003, '003', 2020, 1301, '2024-2025', '01', 101, 1);
INSERT INTO AlumnosInscripciones VALUES (5002, '2025-2026', '01', 2001), (5002, '2025-2026', '01', 1301);
INSERT INTO AutorizacionesMaterias VALUES (5002, '2025-2026', '01', 1301, 1);
GO

-- Reference data of department maintenance (011): a company with a few departments, the lists,
-- settings, one restricted user (2) and the department grid's columns.
INSERT IGNORE INTO DEPARTMENTS (DEP_ID, NAME, DEP_TYPE) VALUES (1, 'Demo AS', 'C');
INSERT IGNORE INTO DEPARTMENTS (DEP_ID, NAME, PARENT_DEP_ID, DEP_TYPE, END_DATE, FIRMA_NR, AVDELING, KLOKKE_AVD, AVD_TYPE, KORT_BESKRIVELSE, AVD_GRUPPE1, FARGE) VALUES
 (10, 'Production', NULL, 'D', NULL, 1, 10, 10, 1, 'PRD', 1, 255),
 (11, 'Assembly', 10, 'D', NULL, 1, 11, 11, 1, 'ASM', 1, NULL),
 (12, 'Packing', 10, 'D', NULL, 1, 12, 12, 1, 'PCK', 1, NULL),
 (20, 'Sales', NULL, 'D', NULL, 1, 20, 20, 2, 'SAL', 2, 65280),
 (21, 'Sales North', 20, 'D', NULL, 1, 21, 21, 2, 'SLN', 2, NULL),
 (30, 'Old store', NULL, 'D', '2020-01-01', 1, 30, 30, 2, 'OLD', 2, NULL);
INSERT IGNORE INTO MUNICIPALITIES (MUNICIPAL_ID, MUNICIPAL_NAME) VALUES (301, 'Oslo'), (4601, 'Bergen');
INSERT IGNORE INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME, COUNTRY_CODE, START_DATE) VALUES (1001, 11, 'Hansen', 'Kari', 'NO', '2020-01-01');
INSERT IGNORE INTO AVD_GRUPPER VALUES (1, 'Shop floor'), (2, 'Office');
INSERT IGNORE INTO AVD_TYPER VALUES (1, 'Department'), (2, 'Cost centre');
INSERT IGNORE INTO FARGER VALUES (255, 'Red'), (65280, 'Green'), (16711680, 'Blue');
INSERT IGNORE INTO AVD_BRUKERE VALUES (2, 1, 0);
INSERT IGNORE INTO BRUKER_AVDELING VALUES (2, 20), (2, 21);
INSERT IGNORE INTO INNSTILLINGER (INNSTILLING_ID, BRUKER_ID, VERDI) VALUES (405, 0, '200-299'), (406, 0, 'Shown on the clock');
INSERT IGNORE INTO GRID_SETTINGS (TABLE_NAME, COLUMN_NO, DATAFIELD, CAPTION, DATATYPE, VISIBLE, WIDTH, ALIGNMENT) VALUES
 ('AVDELING', 1, 'AVD_NR', 'ID', 0, 1, 50, 1), ('AVDELING', 2, 'AVDELING', 'Number', 0, 1, 60, 1),
 ('AVDELING', 3, 'TEKST', 'Name', 0, 1, 150, 0), ('AVDELING', 4, 'KORT_BESKRIVELSE', 'Short name', 0, 1, 70, 0),
 ('AVDELING', 5, 'KLOKKE_AVD', 'Clock code', 0, 1, 70, 1), ('AVDELING', 6, 'OVER_AVD', 'Parent', 0, 1, 130, 0),
 ('AVDELING', 7, 'AVD_TYPE', 'Type', 0, 1, 90, 0), ('AVDELING', 8, 'KOMMUNE', 'Municipality', 0, 1, 90, 0),
 ('AVDELING', 9, 'EKSPORT_AVD', 'Export department', 0, 1, 70, 1), ('AVDELING', 10, 'AKTIV', 'Active', 1, 1, 50, 2),
 ('AVDELING', 11, 'AVD_GRUPPE1', 'Group 1', 0, 1, 80, 0), ('AVDELING', 12, 'AVD_GRUPPE2', 'Group 2', 0, 1, 80, 0),
 ('AVDELING', 13, 'AVD_GRUPPE3', 'Group 3', 0, 0, 80, 0), ('AVDELING', 14, 'AVD_GRUPPE4', 'Group 4', 0, 0, 80, 0),
 ('AVDELING', 15, 'SLUTT_DATO', 'End date', 0, 1, 80, 0);

-- Clock terminals of the CMS service (017), at the terminal stand-in (stubs/Terminal) on this machine:
-- KLOKKER (type 3 = the CMS's terminals, AppSettings' AllTerminalsQuery) and TERMINALS (the SysX list).
INSERT IGNORE INTO KLOKKER (KLOKKE_ID, KLOKKE_NAVN, KLOKKE_TYPE, COM_PARAMETERE) VALUES (41, 'Entrance', 3, '127.0.0.1:1241'), (42, 'Canteen', 3, '127.0.0.1:1242');
INSERT IGNORE INTO TERMINALS (ID, NAME, ADDRESS, TYPE) VALUES (41, 'Entrance', '127.0.0.1:1241', 3), (42, 'Canteen', '127.0.0.1:1242', 3);

-- The CMS service as the CMS client (019) finds it: KLOKKER type 9, read by the AllTerminals entry of
-- "XML files\query_list.xml"; the service listens on 127.0.0.1 at the ListenerPort of configs.xml.
INSERT IGNORE INTO KLOKKER (KLOKKE_ID, KLOKKE_NAVN, KLOKKE_TYPE, COM_PARAMETERE) VALUES (9, 'CMS', 9, '127.0.0.1:1237');

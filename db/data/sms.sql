-- Reference data of the SMS feature: the contact type that holds mobile numbers.
INSERT INTO CONTACT_TYPES (NAME, INT_NAME) SELECT 'Mobile phone', 'MOBILE' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM CONTACT_TYPES WHERE INT_NAME = 'MOBILE');

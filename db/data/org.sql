-- Reference data of the business layer: the schema version that 025 declares (AssemblyDBVersion) and
-- the predefined budget types that the code looks up by ID (PredefinedBudgetTypes 1, 2, 3).
INSERT INTO DB_VERSION (VERSION) SELECT '1.23.3' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM DB_VERSION);
INSERT IGNORE INTO BUDGET_TYPES (TYPE_ID, NAME, IS_PREDEFINED) VALUES (1, 'Turnover', 1), (2, 'Work cost', 1), (3, 'Bonus', 1);

-- The accounting ("Dream") tables part 011 reads and writes, in schema dream (the connection's
-- TableOwner parameter), with a small sample company 01. The parameter row with key 0 holds the
-- database version: 300 is the layout before version 3.05 (M_KEYS, D_KEYVALUES, D_NOMKEYS,
-- D_ACCTKEYS). X_KEY and X_KEYFORMULA are the index-maintenance tables that Index Maintenance's
-- "Enable" would create with SQL Server statements; they are created here.
CREATE SCHEMA dream;

CREATE TABLE dream.M_PARAMNUMS (PARAMKEY integer PRIMARY KEY, PARAMVALUE integer);
INSERT INTO dream.M_PARAMNUMS VALUES (0, 300);

CREATE TABLE dream.M_KEYS (KEYNAME varchar(12) PRIMARY KEY, KEYLEDGER char(1), LEDGER varchar(4), KEYSTATE char(1), KEYVALUE char(1), TITLE varchar(40));
INSERT INTO dream.M_KEYS VALUES
  ('REGION', 'N', NULL, 'A', 'C', 'Sales region'),
  ('CLIENTS', 'C', 'SL', 'A', 'C', 'Client group'),
  ('COSTCTR', 'N', NULL, 'A', 'C', 'Cost centre'),
  ('OLDKEY', 'N', NULL, 'A', 'O', 'Closed index');

CREATE TABLE dream.M_NOMINAL (COMPANYCODE varchar(4), NOMINAL varchar(12), TITLE varchar(40), PRIMARY KEY (COMPANYCODE, NOMINAL));
INSERT INTO dream.M_NOMINAL VALUES
  ('01', '4000', 'Sales North'), ('01', '4010', 'Sales South'), ('01', '4020', 'Sales Export'),
  ('01', '5000', 'Cost of sales North'), ('01', '5010', 'Cost of sales South'), ('02', '4000', 'Sales (company 02)');

CREATE TABLE dream.M_ACCOUNT (LEDGER varchar(4), ACCOUNT varchar(12), TITLE varchar(40), PRIMARY KEY (LEDGER, ACCOUNT));
INSERT INTO dream.M_ACCOUNT VALUES ('SL', 'ALP001', 'Alpha Ltd'), ('SL', 'BET001', 'Beta plc'), ('SL', 'GAM001', 'Gamma Inc');

CREATE TABLE dream.D_KEYVALUES (KEYNAME varchar(12), KEYVALUE varchar(12), TITLE varchar(40));
INSERT INTO dream.D_KEYVALUES VALUES ('REGION', 'NORTH', 'North'), ('REGION', 'SOUTH', 'South'), ('CLIENTS', 'KEY', 'Key clients');

CREATE TABLE dream.D_NOMKEYS (COMPANYCODE varchar(4), NOMINAL varchar(12), KEYNAME varchar(12), KEYVALUE varchar(12));
INSERT INTO dream.D_NOMKEYS VALUES ('01', '5000', 'REGION', 'NORTH');

CREATE TABLE dream.D_ACCTKEYS (LEDGER varchar(4), ACCOUNT varchar(12), KEYNAME varchar(12), KEYVALUE varchar(12));

CREATE TABLE dream.M_BUDGET (BUDGETCODE varchar(12) PRIMARY KEY, TITLE varchar(40), ACCESS char(1));
INSERT INTO dream.M_BUDGET VALUES ('B1', 'Budget 2021', 'A'), ('F1', 'Forecast 2021', 'A');

CREATE TABLE dream.M_PERIOD (YEARCODE varchar(4), PERIOD varchar(4), PRIMARY KEY (YEARCODE, PERIOD));
INSERT INTO dream.M_PERIOD VALUES ('21', '1'), ('21', '2'), ('21', '3');

CREATE TABLE dream.X_KEY (KEYNAME varchar(12) NOT NULL PRIMARY KEY, KEYLEDGER char(1), S7KEYLEDGER char(1), KEYSTATE char(1), KEYONETOONE char(1));
CREATE TABLE dream.X_KEYFORMULA (KEYNAME varchar(12) NOT NULL, KEYVALUE varchar(12) NOT NULL, FORMULANO integer NOT NULL,
  FORMULAACTION varchar(1), COMPARESTRING varchar(50), PRIMARY KEY (KEYNAME, KEYVALUE, FORMULANO));

-- Stand-in for the SuiteAnalytics Connect data source (NetSuite.com schema) that the budget upload
-- reads customer and job ids from over ODBC. Loaded into PostgreSQL, schema suiteanalytics, reached
-- through Debian's psqlODBC driver (odbc-postgresql) with
--   Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=insight;Uid=insight;Pwd=insight;ConnSettings=SET search_path TO suiteanalytics
DROP SCHEMA IF EXISTS suiteanalytics CASCADE;
CREATE SCHEMA suiteanalytics;
CREATE TABLE suiteanalytics.customers (
    customer_id integer PRIMARY KEY,
    full_name   varchar(200) NOT NULL,
    category_0  varchar(20)  NOT NULL,
    isinactive  varchar(3)   NOT NULL
);
INSERT INTO suiteanalytics.customers VALUES
    (501, 'Acme Ltd', 'CUSTOMER', 'No'),
    (502, 'Acme Ltd : Website', 'JOB', 'No'),
    (503, 'Old Customer', 'CUSTOMER', 'Yes');

-- Sample data of the local database that the shipped configuration connects to.
CREATE TABLE customers (customer_id integer PRIMARY KEY, name varchar(100) NOT NULL, region varchar(50), balance numeric(12,2));
INSERT INTO customers VALUES (1, 'Alpha Ltd', 'North', 1200.50), (2, 'Beta plc', 'South', 0), (3, 'Gamma Inc', 'North', 310.00), (4, 'Delta LLC', 'East', 87.25);

-- The login and tables of the throwaway PostgreSQL cluster that run.sh starts.
CREATE ROLE odbcsql LOGIN PASSWORD 'odbcsql-secret';
CREATE DATABASE odbcsql OWNER odbcsql;
\connect odbcsql odbcsql
CREATE TABLE orders (id integer PRIMARY KEY, item varchar(20), qty integer);
INSERT INTO orders VALUES (1, 'りんご', 3), (2, 'ペン,赤', 5);
CREATE VIEW big_orders AS SELECT * FROM orders WHERE qty > 4;

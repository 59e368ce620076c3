CREATE TABLE products (code text, name text, price integer)
INSERT INTO products VALUES ('A1', 'tea', 120)

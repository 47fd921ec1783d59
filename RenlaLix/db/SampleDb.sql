-- The sample database that DataProviders/SampleDb.config reads: mysql -uroot < SampleDb.sql
CREATE DATABASE IF NOT EXISTS renlalix;
CREATE USER IF NOT EXISTS 'renlalix'@'localhost' IDENTIFIED BY 'renlalix';
GRANT ALL ON renlalix.* TO 'renlalix'@'localhost';
USE renlalix;
DROP TABLE IF EXISTS ORDER_LINE;
CREATE TABLE ORDER_LINE (
  ORDER_ID INT NOT NULL,
  LINE_NO INT NOT NULL,
  PRODUCT VARCHAR(40) NOT NULL,
  QUANTITY INT NOT NULL,
  UNIT_PRICE DECIMAL(10,2) NOT NULL,
  PRIMARY KEY (ORDER_ID, LINE_NO)
);
INSERT INTO ORDER_LINE VALUES (1, 1, 'Apples', 10, 1.50), (1, 2, 'Pears', 5, 2.25), (2, 1, 'Plums', 7, 3.00);

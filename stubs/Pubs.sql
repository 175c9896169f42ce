CREATE TABLE titles (title_id varchar(6), title varchar(80), type char(12), price money, advance money);
INSERT INTO titles VALUES ('BU1032', 'Ledgers Without Tears', 'business', 19.99, 5000), ('PC1035', 'Small Servers', 'popular_comp', 22.95, 7000);

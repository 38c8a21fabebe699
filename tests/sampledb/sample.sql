-- Sample tables for the data-source jobs (query builder join and order, typed query).
-- Read by start.sh into the "sample" database of PostgreSQL and of MariaDB.
drop table if exists orders;
drop table if exists customers;

create table customers (
  id integer primary key,
  name varchar(50) not null,
  city varchar(50)
);

create table orders (
  id integer primary key,
  customer_id integer not null,
  item varchar(50) not null,
  qty integer not null,
  price numeric(10,2) not null,
  order_date date not null
);

insert into customers (id, name, city) values
  (1, '山田商店', '東京'),
  (2, '鈴木工業', '大阪'),
  (3, '佐藤食品', '札幌');

insert into orders (id, customer_id, item, qty, price, order_date) values
  (101, 2, 'ボルト', 100, 12.50, '2024-04-01'),
  (102, 1, 'りんご', 20, 150.00, '2024-04-02'),
  (103, 3, '牛乳', 12, 230.00, '2024-04-03'),
  (104, 1, 'みかん', 30, 80.00, '2024-04-05'),
  (105, 2, 'ナット', 250, 8.00, '2024-04-08');
